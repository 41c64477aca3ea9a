Namespace Global.ZalvaRen.Cimera.Common.Utilities

    Public Class FileOperations

        ''' <summary>
        ''' Clears only the ReadOnly attribute and keeps every other attribute. If the file is
        ''' missing, GetAttributes throws.
        ''' </summary>
        Public Shared Sub TurnOffReadOnly(ByVal rstrFilePath As String)
            IO.File.SetAttributes(rstrFilePath, IO.File.GetAttributes(rstrFilePath) And Not IO.FileAttributes.ReadOnly)
        End Sub

    End Class

End Namespace

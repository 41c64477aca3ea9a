Namespace Global.ZalvaRen.Cimera.Common

    ''' <summary>
    ''' One recorded message. The last letter of its ID is its severity, which gives its return
    ''' code: I = 0, W = 4, anything else 8.
    ''' </summary>
    Public Class CimeraError

        Public ReadOnly Property MessageID As String
        Public ReadOnly Property Text As String

        Public Sub New(ByVal rstrMessageID As String, ByVal rstrText As String)
            MessageID = rstrMessageID
            Text = rstrText
        End Sub

        Public Function RC() As Integer
            Select Case Right(MessageID, 1)
                Case "I" : Return 0
                Case "W" : Return 4
                Case Else : Return 8
            End Select
        End Function

    End Class

    ''' <summary>
    ''' The messages recorded during a call, in the order they were added.
    ''' </summary>
    Public Class ErrorInfo

        Public ReadOnly Property Errors As New List(Of CimeraError)

        Public Function AddError(ByVal rzError As CimeraError) As Integer
            Errors.Add(rzError)
            Return rzError.RC()
        End Function

        ''' <summary>
        ''' The highest return code recorded, 0 when nothing is.
        ''' </summary>
        Public Function RC() As Integer
            If Errors.Count = 0 Then Return 0
            Return Errors.Max(Function(lzError) lzError.RC())
        End Function

    End Class

End Namespace

Namespace Global.ZalvaRen.Cimera.Common

    ''' <summary>
    ''' A list of object IDs, also built from a comma-separated string.
    ''' </summary>
    Public Class KeyList
        Inherits List(Of String)

        Public Sub New()
        End Sub

        Public Sub New(ByVal rstrKeysCSV As String)
            AddRange(rstrKeysCSV.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        End Sub

        Public Overloads Sub Add(ByVal rzKeyList As KeyList)
            AddRange(rzKeyList)
        End Sub

        Public Sub RemoveIfPresent(ByVal rstrKey As String)
            Remove(rstrKey)
        End Sub

        ''' <summary>
        ''' A count past the end gives the keys that are there.
        ''' </summary>
        Public Shadows Function GetRange(ByVal rintIndex As Integer, ByVal rintCount As Integer) As KeyList
            Dim lzRange As New KeyList
            lzRange.AddRange(MyBase.GetRange(rintIndex, Math.Min(rintCount, Count - rintIndex)))
            Return lzRange
        End Function

    End Class

    ''' <summary>
    ''' Items kept by a string key. Keys are not case-sensitive.
    ''' </summary>
    Public MustInherit Class KeyedCollectionBase

        Private mzItems As New Collection

        Protected Sub AddItem(ByVal rzItem As Object, ByVal rstrKey As String)
            mzItems.Add(rzItem, rstrKey)
        End Sub

        Protected Sub AddReplaceItem(ByVal rzItem As Object, ByVal rstrKey As String)
            If Exists(rstrKey) Then mzItems.Remove(rstrKey)
            AddItem(rzItem, rstrKey)
        End Sub

        ''' <summary>
        ''' The index counts from 1.
        ''' </summary>
        Protected Function GetItem(ByVal rintIndex As Integer) As Object
            Return mzItems(rintIndex)
        End Function

        Protected Function GetItem(ByVal rstrKey As String) As Object
            Return mzItems(rstrKey)
        End Function

        Public Function Exists(ByVal rstrKey As String) As Boolean
            Return mzItems.Contains(rstrKey)
        End Function

    End Class

End Namespace

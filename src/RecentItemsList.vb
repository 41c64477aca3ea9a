Imports ZalvaRen.Cimera.Common

''' <summary>
''' Manage a list of 100 recently viewed items, so that we can offer them to the user
''' if they don't to work with Favourites and would prefer to work by looking at
''' recent history.
''' </summary>
Public Class RecentItemsList

    Private mzRecentItemsList As KeyList

    Public Sub New()
        Initialise()
    End Sub

    Private Sub Initialise()

        mzRecentItemsList = New KeyList()

    End Sub

    Public Sub Add(ByRef rzObjectIDs As KeyList)

        For Each lstrID As String In rzObjectIDs
            Add(lstrID)
        Next

    End Sub

    ''' <summary>
    ''' Empty IDs and IDs not starting with "CI" are ignored. An existing ID moves to the front, so
    ''' there are no duplicates and the newest entry is at index 0. The list is capped at 100 by
    ''' dropping from the end.
    ''' </summary>
    Public Sub Add(ByRef rstrObjectID As String)
        If rstrObjectID = "" Then Exit Sub
        If Not rstrObjectID.StartsWith("CI") Then Exit Sub

        mzRecentItemsList.RemoveIfPresent(rstrObjectID)
        mzRecentItemsList.Insert(0, rstrObjectID)

        While mzRecentItemsList.Count > 100
            mzRecentItemsList.RemoveAt(100)
        End While

    End Sub

    Public Function Count() As Integer
        Return mzRecentItemsList.Count
    End Function

    Public Sub EmptyRecentItemsList()

        ' This replaces the list object, so lists handed out earlier by GetRecentItems keep their
        ' old contents.
        mzRecentItemsList = New KeyList()

    End Sub

    ''' <summary>
    ''' Enter Recent Items List from a CSV string. This would typically come from a UserSettings variable.
    ''' </summary>
    Public Sub SetRecentItems(ByVal rstrRecentItemsCSV As String)

        SetRecentItems(New KeyList(rstrRecentItemsCSV))

    End Sub

    ''' <summary>
    ''' Unlike Add, this applies neither the "CI" filter nor the 100-item cap.
    ''' </summary>
    Public Sub SetRecentItems(ByVal rzRecentItems As KeyList)

        mzRecentItemsList = New KeyList()
        mzRecentItemsList.Add(rzRecentItems)

    End Sub

    ''' <summary>
    ''' Returns the held list itself, so changes the caller makes affect this list.
    ''' </summary>
    Public Function GetRecentItems() As KeyList
        Return mzRecentItemsList
    End Function

    Public Function GetRecentItems(ByVal rintCount As Integer) As KeyList

        Return mzRecentItemsList.GetRange(0, rintCount)

    End Function

End Class

Imports ZalvaRen.Cimera.Common

Public Class RecentItemsListTests

    <Fact>
    Public Sub AddKeepsTheNewestHundredCimeraIDsWithoutDuplicates()
        Dim lzList As New RecentItemsList
        ' The empty string and "XX1" are not kept. The CSV adds each ID as the newest, and
        ' re-adding CI1 moves it to the front without a duplicate.
        lzList.Add("")
        lzList.Add("XX1")
        lzList.Add(New KeyList("CI1,CI2,CI3"))
        lzList.Add("CI1")
        Assert.Equal({"CI1", "CI3", "CI2"}, lzList.GetRecentItems())

        ' Adding 100 more IDs to the three already held pushes out the oldest, leaving 100, with
        ' CI103 first and CI4 last.
        For lintCount As Integer = 4 To 103
            lzList.Add("CI" & lintCount)
        Next
        Assert.Equal(100, lzList.Count())
        Assert.Equal("CI103", lzList.GetRecentItems()(0))
        Assert.Equal("CI4", lzList.GetRecentItems()(99))
    End Sub

    <Fact>
    Public Sub SetRecentItemsFromCSVAndGetTheFirstFew()
        Dim lzList As New RecentItemsList
        lzList.SetRecentItems("CI1,CI2,CI3")
        ' The CSV order is kept, and a count larger than the list returns every item.
        Assert.Equal({"CI1", "CI2"}, lzList.GetRecentItems(2))
        Assert.Equal({"CI1", "CI2", "CI3"}, lzList.GetRecentItems(10))
    End Sub

End Class

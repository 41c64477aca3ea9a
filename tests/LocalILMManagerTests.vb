Imports ZalvaRen.Cimera.Common

Public Class LocalILMManagerTests

    ''' <summary>
    ''' Each test gets its own temporary folder, because xUnit creates a new instance of the test
    ''' class for every test, so library files from one test never show up in another.
    ''' </summary>
    Private mstrDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Private mstrLibrary As String = Directory.CreateDirectory(Path.Combine(mstrDir, "ItemLibrary")).FullName
    Private mzSession As New Session(New CimeraDb("DB", mstrLibrary))
    Private mzILM As New LocalILMManager(mzSession)
    Private mzErr As New ErrorInfo

    <Fact>
    Public Sub CreateUploadsOnceUntilTheFileChanges()
        Dim lstrFile As String = Path.Combine(mstrDir, "A file name that is long and longer.txt")
        File.WriteAllText(lstrFile, "one")
        Dim lstrFirstName As String = "", lstrSameName As String = "", lstrChangedName As String = ""

        ' Return code 0 means success. The stored name is a 36-character GUID, a space, and the
        ' shortened source file name with its extension kept.
        Assert.Equal(0, mzILM.CreateItemLibraryMember(lstrFile, lstrFirstName, mzErr))
        Assert.Matches("^[0-9a-f-]{36} A file name that is long\.txt$", lstrFirstName)
        Assert.Equal("one", File.ReadAllText(Path.Combine(mstrLibrary, lstrFirstName)))
        ' Uploading content that has not changed gives back the same stored name, and the library
        ' still holds a single file.
        Assert.Equal(0, mzILM.CreateItemLibraryMember(lstrFile, lstrSameName, mzErr))
        Assert.Equal(lstrFirstName, lstrSameName)
        Assert.Single(Directory.GetFiles(mstrLibrary))

        ' Once the content changes, the same source path produces a new member name that holds the
        ' new text.
        File.WriteAllText(lstrFile, "two!")
        Assert.Equal(0, mzILM.CreateItemLibraryMember(lstrFile, lstrChangedName, mzErr))
        Assert.NotEqual(lstrFirstName, lstrChangedName)
        Assert.Equal("two!", File.ReadAllText(Path.Combine(mstrLibrary, lstrChangedName)))
    End Sub

    <Fact>
    Public Sub GetDownloadsIntoTheCacheOnceThenCopiesOut()
        Dim lstrName As String = Guid.NewGuid().ToString() & " Member.txt"
        File.WriteAllText(Path.Combine(mstrLibrary, lstrName), "one")
        Dim lstrTarget As String = Path.Combine(mstrDir, "Target.txt")
        File.WriteAllText(lstrTarget, "old")

        ' The member ID is "ILM-" followed by the stored file name. The first get downloads the
        ' member and overwrites the existing target file.
        Assert.Equal(0, mzILM.GetItemLibraryMember("Member.txt", "ILM-" & lstrName, lstrTarget, mzErr))
        Assert.Equal("one", File.ReadAllText(lstrTarget))

        File.WriteAllText(Path.Combine(mstrLibrary, lstrName), "two")
        Dim lstrCachePath As String = ""
        ' The library file has changed, but passing an empty target returns the cache path, which
        ' still holds "one". This shows that the cached copy is reused rather than downloaded
        ' again.
        Assert.Equal(0, mzILM.GetItemLibraryMember("Member.txt", "ILM-" & lstrName, lstrCachePath, mzErr))
        Assert.Equal(lstrName, Path.GetFileName(lstrCachePath))
        Assert.Equal("one", File.ReadAllText(lstrCachePath))

        ' An ID without the "ILM-" prefix returns 8 and records CIU001E. It is the only error, so
        ' none of the earlier calls logged one.
        Assert.Equal(8, mzILM.GetItemLibraryMember("Member.txt", "ILM", lstrTarget, mzErr))
        Assert.Equal("CIU001E", mzErr.Errors.Single().MessageID)
    End Sub

    <Fact>
    Public Sub CallsThatNeedTheServerFailWhileItIsUnreachable()
        Dim lstrFile As String = Path.Combine(mstrDir, "Member.txt")
        File.WriteAllText(lstrFile, "one")
        Dim lstrName As String = ""
        ' While the session is marked unreachable, both calls return 8 and each adds one CIU041E,
        ' in the order the calls were made.
        mzSession.Unreachable = True

        Assert.Equal(8, mzILM.CreateItemLibraryMember(lstrFile, lstrName, mzErr))
        Assert.Equal(8, mzILM.GetItemLibraryMember("Member.txt", "ILM-" & Guid.NewGuid().ToString(), lstrName, mzErr))
        Assert.Equal({"CIU041E", "CIU041E"}, mzErr.Errors.Select(Function(lzError) lzError.MessageID))
    End Sub

End Class

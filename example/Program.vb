Imports ZalvaRen.Cimera.Common

''' <summary>
''' The library's example: a local cache, the item library and the recent items list, against
''' the server stand-in. Run it from its output folder, where the blank LocalCache.mdb lies.
''' </summary>
Module Program

    ''' <summary>
    ''' Prints the return code and every message the step recorded, then clears the list. All steps
    ''' share one ErrorInfo, so without the clear each report would repeat the messages of the steps
    ''' before it.
    ''' </summary>
    Private Sub Report(ByVal rstrStep As String, ByVal rintRC As Integer, ByVal rzErr As ErrorInfo)
        Console.WriteLine(rstrStep & " returned " & rintRC)
        For Each lzError As CimeraError In rzErr.Errors
            Console.WriteLine("  " & lzError.MessageID & " " & lzError.Text)
        Next
        rzErr.Errors.Clear()
    End Sub

    ''' <summary>
    ''' Prints the level the cache holds, then each object by its class name, ID and name.
    ''' </summary>
    Private Sub ShowCache(ByVal rzCache As LocalCache)
        Console.WriteLine("  level " & rzCache.CacheLevel & ":")
        For Each lzCacheObject As CacheObject In rzCache.CacheObjects
            Console.WriteLine("  " & lzCacheObject.GetType().Name & " " & lzCacheObject.ObjectID & " " & lzCacheObject.Name)
        Next
    End Sub

    Sub Main(ByVal rstrArgs() As String)
        ' The first argument names the working folder. Without one, a new folder under the temp
        ' path, named by a fresh GUID, keeps each run apart from earlier ones.
        Dim lstrDir As String = If(rstrArgs.Length > 0, rstrArgs(0), IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()))
        Dim lstrLibrary As String = IO.Path.Combine(lstrDir, "ItemLibrary")
        ' Creates the working folder and the ItemLibrary folder inside it. The CimeraDb below
        ' takes ItemLibrary as the folder of its item library.
        IO.Directory.CreateDirectory(lstrLibrary)
        Console.WriteLine("Folder: " & lstrDir)

        Dim lzCimeraDb As New CimeraDb("DEMO", lstrLibrary)
        Dim lzSession As New Session(lzCimeraDb)
        ' The server's level for DEMO starts at 1, and each Publish raises it by one: B1 is stored
        ' at 2, T1 at 3 and U1 at 4.
        lzSession.Publish("DEMO", New Bucket("B1", "Drawings"))
        lzSession.Publish("DEMO", New ItemType("T1", "Part"))
        lzSession.Publish("DEMO", New User("U1", "Ann"))
        Dim lzErr As New ErrorInfo

        ' The cache works in the working folder. The tests expect its first Start to fetch every
        ' object and store them in LocalCache.mdb there.
        Dim lzCache As New LocalCachePersistent(lzSession, lzCimeraDb, lstrDir)
        Report("LocalCachePersistent.Start", lzCache.Start(lzErr), lzErr)
        ShowCache(lzCache)

        ' These three changes raise the level from 4 to 7: B1 is changed at 5, R1 is added at 6
        ' and U1 is withdrawn at 7.
        lzSession.Publish("DEMO", New Bucket("B1", "Drawings and sketches"))
        lzSession.Publish("DEMO", New Role("R1", "Reviewer"))
        lzSession.Withdraw("DEMO", "U1")
        ' The handlers are attached only after Start, so what they print comes from the update
        ' below.
        AddHandler lzCache.CacheObjectAdded, Sub(lzCacheObject) Console.WriteLine("  added " & lzCacheObject.ObjectID)
        AddHandler lzCache.CacheObjectChanged, Sub(lzCacheObject) Console.WriteLine("  changed " & lzCacheObject.ObjectID)
        AddHandler lzCache.CacheObjectRemoved, Sub(lstrObjectID) Console.WriteLine("  removed " & lstrObjectID)
        ' 7 is the server's current level after the three changes above.
        Report("CheckForCacheUpdates(7)", lzCache.CheckForCacheUpdates(7, lzErr), lzErr)
        ShowCache(lzCache)

        ' A second cache over the same folder now has to start while every Session call fails with
        ' CIU041E. A test expects such a start to restore the objects from the file.
        lzSession.Unreachable = True
        Dim lzRestarted As New LocalCachePersistent(lzSession, lzCimeraDb, lstrDir)
        Report("Start again, server unreachable", lzRestarted.Start(lzErr), lzErr)
        ShowCache(lzRestarted)
        ' Reachable again, so the item library calls below can use the session.
        lzSession.Unreachable = False

        Dim lstrFile As String = IO.Path.Combine(lstrDir, "Bracket drawing.txt")
        IO.File.WriteAllText(lstrFile, "Bracket, 40 mm")
        Dim lzILM As New LocalILMManager(lzSession)
        ' CreateItemLibraryMember fills this through its ByRef argument, and the next line prints
        ' it.
        Dim lstrItemLibraryFileName As String = ""
        Report("CreateItemLibraryMember", lzILM.CreateItemLibraryMember(lstrFile, lstrItemLibraryFileName, lzErr), lzErr)
        Console.WriteLine("  name given: " & lstrItemLibraryFileName)
        Dim lstrTarget As String = IO.Path.Combine(lstrDir, "Bracket copy.txt")
        ' The member is asked for under the name it was given with ILM- in front, to be written to
        ' lstrTarget. That file is read back on the next line.
        Report("GetItemLibraryMember", lzILM.GetItemLibraryMember("Bracket drawing.txt", "ILM-" & lstrItemLibraryFileName, lstrTarget, lzErr), lzErr)
        Console.WriteLine("  got back: " & lstrTarget & ": " & IO.File.ReadAllText(lstrTarget))

        ' The list starts from a comma-separated string of IDs. The line below prints the whole
        ' list and then only its first two entries.
        Dim lzRecent As New RecentItemsList
        lzRecent.SetRecentItems("CI3,CI2")
        lzRecent.Add("CI1")
        lzRecent.Add("X9")
        Console.WriteLine("RecentItemsList: " & String.Join(",", lzRecent.GetRecentItems()) & "; first 2: " & String.Join(",", lzRecent.GetRecentItems(2)))
    End Sub

End Module

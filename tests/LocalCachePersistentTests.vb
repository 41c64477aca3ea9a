Imports ZalvaRen.Cimera.Common

''' <summary>
''' xUnit makes a new instance for each test, so each test gets its own folder, its own session and
''' its own ErrorInfo.
''' </summary>
Public Class LocalCachePersistentTests

    ''' <summary>
    ''' The folder is not created here. The cache file LocalCache.mdb ends up in it, and CimeraDb
    ''' uses it as the item library too.
    ''' </summary>
    Private mstrDir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
    Private mzCimeraDb As New CimeraDb("DB", mstrDir)
    Private mzSession As New Session(mzCimeraDb)
    ''' <summary>
    ''' Shared by every call in a test, so messages pile up in order until a test clears them.
    ''' </summary>
    Private mzErr As New ErrorInfo

    ''' <summary>
    ''' Starting from level 1, the two publishes bring DB to level 3. That is the level every first
    ''' Start expects.
    ''' </summary>
    Public Sub New()
        mzSession.Publish("DB", New Bucket("B1", "Drawings"))
        mzSession.Publish("DB", New ItemType("T1", "Part"))
    End Sub

    ''' <summary>
    ''' Each call makes a new cache object over the same folder, so a later one sees whatever an
    ''' earlier one stored in the file.
    ''' </summary>
    Private Function NewCache() As LocalCachePersistent
        Return New LocalCachePersistent(mzSession, mzCimeraDb, mstrDir)
    End Function

    Private Function Started() As LocalCachePersistent
        Dim lzCache As LocalCachePersistent = NewCache()
        Assert.Equal(0, lzCache.Start(mzErr))
        Return lzCache
    End Function

    ''' <summary>
    ''' Joins the IDs in the order they were recorded, so an expected string checks both which
    ''' messages appear and their sequence.
    ''' </summary>
    Private Function MessageIDs() As String
        Return String.Join(",", mzErr.Errors.Select(Function(lzError) lzError.MessageID))
    End Function

    ''' <summary>
    ''' Sorted, so the result does not depend on the order in which the cache hands out its values.
    ''' </summary>
    Private Shared Function Held(ByVal rzCache As LocalCache) As String
        Return String.Join(",", rzCache.CacheObjects.Select(Function(lzObject) lzObject.ObjectID & "=" & lzObject.Name).OrderBy(Function(lstrObject) lstrObject))
    End Function

    ''' <summary>
    ''' Runs SQL on the cache file, the values as parameters, and gives each row's columns joined by |.
    ''' </summary>
    Private Function Rows(ByVal rstrCommand As String, ParamArray rzValues() As Object) As List(Of String)
        Dim lzRows As New List(Of String)
        ' The file is opened with JetConnection, the same way the cache opens it. Parameters are
        ' bound by position to each ?.
        Using lzConnection As IDbConnection = JetConnection.Open("data source=" & IO.Path.Combine(mstrDir, "LocalCache.mdb"))
            Dim lzCommand As IDbCommand = lzConnection.CreateCommand()
            lzCommand.CommandText = rstrCommand
            For Each lzValue As Object In rzValues
                Dim lzParameter As IDbDataParameter = lzCommand.CreateParameter()
                lzParameter.Value = lzValue
                lzCommand.Parameters.Add(lzParameter)
            Next
            Using lrdrRows As IDataReader = lzCommand.ExecuteReader()
                Do While lrdrRows.Read()
                    lzRows.Add(String.Join("|", Enumerable.Range(0, lrdrRows.FieldCount).Select(Function(lintColumn) lrdrRows(lintColumn))))
                Loop
            End Using
        End Using
        Return lzRows
    End Function

    <Fact>
    Public Sub StartOnAnEmptyFolderFetchesAndStoresTheWholeCache()
        Dim lzCache As LocalCachePersistent = Started()
        Assert.Equal("B1=Drawings,T1=Part", Held(lzCache))
        Assert.Equal(3, lzCache.CacheLevel)
        ' The expected rows hold one LCA row per object, keyed by database ID and object ID.
        Assert.Equal({"DB|B1", "DB|T1"}, Rows("SELECT LCADBID, LCAObjID FROM LCA ORDER BY LCAObjID"))
        ' The expected LCC holds one row per database, with its level.
        Assert.Equal({"DB|3"}, Rows("SELECT * FROM LCC"))
    End Sub

    <Fact>
    Public Sub StartAgainRestoresFromTheFileWithoutTheServer()
        Started()
        ' The second Start must succeed with no server at all.
        mzSession.Unreachable = True
        Dim lzCache As LocalCachePersistent = Started()
        Assert.Equal("B1=Drawings,T1=Part", Held(lzCache))
        Assert.Equal(3, lzCache.CacheLevel)
    End Sub

    <Fact>
    Public Sub AnUnreadableRowEmptiesTheDatabaseAndAnUnreadableFileIsDeleted()
        Started()
        ' The element name Widget is no cache object class, so the B1 row can no longer be
        ' restored.
        Rows("UPDATE LCA SET LCASerializedObject = ? WHERE LCAObjID = ?", "<Widget ObjectID=""B1"" Name=""Drawings"" />", "B1")
        ' B2 comes in at level 4. It appears in Held below only if the emptied cache is fetched
        ' again from the server.
        mzSession.Publish("DB", New Bucket("B2", "Sketches"))
        Dim lzCache As LocalCachePersistent = Started()
        ' Expected sequence: the restore fails (CIU256E), a warning, then the DB rows are emptied
        ' (CIU249I).
        Assert.Equal("CIU256E,CIU253W,CIU249I", MessageIDs())
        Assert.Equal("B1=Drawings,B2=Sketches,T1=Part", Held(lzCache))

        mzErr.Errors.Clear()
        ' The file is no longer a database. The expected sequence below is: opening fails, a
        ' warning, emptying fails with CDB001E and CIU252E, opening fails again, and CIU254W
        ' announces the delete.
        IO.File.WriteAllText(IO.Path.Combine(mstrDir, "LocalCache.mdb"), "not a database")
        lzCache = Started()
        Assert.Equal("CDB001E,CIU253W,CDB001E,CIU252E,CDB001E,CIU254W", MessageIDs())
        Assert.Equal("B1=Drawings,B2=Sketches,T1=Part", Held(lzCache))
        ' After the fresh start, the new file holds the server's level 4.
        Assert.Equal({"DB|4"}, Rows("SELECT * FROM LCC"))
    End Sub

    <Fact>
    Public Sub StartFailsWithoutTheTemplateOrTheServer()
        ' The current directory is saved here and restored in Finally, so a failing assertion
        ' still leaves later tests in the right directory.
        Dim lstrCurrentDirectory As String = Environment.CurrentDirectory
        IO.Directory.CreateDirectory(mstrDir)
        ' The empty folder holds no blank LocalCache.mdb, so every copy of the template is
        ' expected to fail with CIU251E.
        Environment.CurrentDirectory = mstrDir
        Try
            Assert.Equal(8, NewCache().Start(mzErr))
        Finally
            Environment.CurrentDirectory = lstrCurrentDirectory
        End Try
        ' Each of the three tries copies the blank file and fails. The emptying between the first
        ' two is still reported, with CIU249I.
        Assert.Equal("CIU251E,CIU253W,CIU249I,CIU251E,CIU254W,CIU251E", MessageIDs())

        mzErr.Errors.Clear()
        ' The current directory is back, and now the server fails instead. Only CIU041E is
        ' expected, with code 8.
        mzSession.Unreachable = True
        Assert.Equal(8, NewCache().Start(mzErr))
        Assert.Equal("CIU041E", MessageIDs())
    End Sub

    <Fact>
    Public Sub CheckForCacheUpdatesAppliesTheChangesAndTellsListenersAfterTheCommit()
        Dim lzCache As LocalCachePersistent = Started()
        ' Three changes raise the level from 3 to 6: B1 is changed at 4, R1 is added at 5 and T1
        ' is withdrawn at 6.
        mzSession.Publish("DB", New Bucket("B1", "Sketches"))
        mzSession.Publish("DB", New Role("R1", "Reviewer"))
        mzSession.Withdraw("DB", "T1")
        Dim lzEvents As New List(Of String)
        ' Each handler reads the stored level at the moment it runs, so the expected "at 6" shows
        ' listeners are told only after the new level is stored.
        AddHandler lzCache.CacheObjectAdded, Sub(lzObject) lzEvents.Add("added " & lzObject.ObjectID & " at " & Rows("SELECT LCCCacheLevel FROM LCC")(0))
        AddHandler lzCache.CacheObjectChanged, Sub(lzObject) lzEvents.Add("changed " & lzObject.ObjectID & " at " & Rows("SELECT LCCCacheLevel FROM LCC")(0))
        AddHandler lzCache.CacheObjectRemoved, Sub(lstrObjectID) lzEvents.Add("removed " & lstrObjectID & " at " & Rows("SELECT LCCCacheLevel FROM LCC")(0))

        Assert.Equal(0, lzCache.CheckForCacheUpdates(6, mzErr))
        Assert.Equal({"changed B1 at 6", "added R1 at 6", "removed T1 at 6"}, lzEvents)
        Assert.Equal("B1=Sketches,R1=Reviewer", Held(lzCache))
        Assert.Equal(6, lzCache.CacheLevel)
        ' The stored column holds the element form of SerializeObject, with each object's class
        ' name as the element name.
        Assert.Equal({"B1|<Bucket ObjectID=""B1"" Name=""Sketches"" />", "R1|<Role ObjectID=""R1"" Name=""Reviewer"" />"},
                     Rows("SELECT LCAObjID, LCASerializedObject FROM LCA ORDER BY LCAObjID"))
        Assert.Equal({"DB|6"}, Rows("SELECT * FROM LCC"))
    End Sub

    <Fact>
    Public Sub AnEqualLevelDoesNothingAndALowerOneReloadsTheWholeCache()
        Dim lzCache As LocalCachePersistent = Started()
        mzSession.Unreachable = True
        ' With the server failing, a return of 0 for the equal level 3 shows that no server call
        ' is made.
        Assert.Equal(0, lzCache.CheckForCacheUpdates(3, mzErr))
        mzSession.Unreachable = False
        mzSession.Publish("DB", New Group("G1", "Design"))
        ' Level 2 is below the held level 3, so the whole cache is expected to be fetched again,
        ' which brings in G1 and level 4.
        Assert.Equal(0, lzCache.CheckForCacheUpdates(2, mzErr))
        Assert.Equal("B1=Drawings,G1=Design,T1=Part", Held(lzCache))
        Assert.Equal(4, lzCache.CacheLevel)
    End Sub

    <Fact>
    Public Sub AFailedReloadOrUpdateLeavesTheCacheAsTheFileHoldsIt()
        Dim lzCache As LocalCachePersistent = Started()
        ' The trigger aborts only the insert of G1, which makes the store fail partway through
        ' while the B1 and T1 rows stay.
        Rows("CREATE TRIGGER Fail BEFORE INSERT ON LCA WHEN NEW.LCAObjID = 'G1' BEGIN SELECT RAISE(ABORT, 'disk full'); END")
        mzSession.Publish("DB", New Group("G1", "Design"))
        ' Level 2 is below 3, so this is a full reload. It fails, and the objects and level 3 are
        ' expected to stay as the file holds them.
        Assert.Equal(8, lzCache.CheckForCacheUpdates(2, mzErr))
        Assert.Equal("B1=Drawings,T1=Part", Held(lzCache))
        Assert.Equal(3, lzCache.CacheLevel)

        ' B1 is changed at level 5, after G1 at 4.
        mzSession.Publish("DB", New Bucket("B1", "Sketches"))
        ' This update contains G1 too, because the held level is still 3, so the trigger makes it
        ' fail as well.
        Assert.Equal(8, lzCache.CheckForCacheUpdates(5, mzErr))
        Assert.Equal("B1=Drawings,T1=Part", Held(lzCache))
        Assert.Equal("CDB001E,CIU127E,CDB001E,CIU255E", MessageIDs())

        Rows("DROP TRIGGER Fail")
        ' With the trigger gone, the same update stores both G1 and the new B1, at level 5.
        Assert.Equal(0, lzCache.CheckForCacheUpdates(5, mzErr))
        Assert.Equal("B1=Sketches,G1=Design,T1=Part", Held(lzCache))
        Assert.Equal({"DB|5"}, Rows("SELECT * FROM LCC"))
    End Sub

    <Fact>
    Public Sub EmptyRemovesOnlyThisDatabasesRows()
        ' Emptying is expected to return 0 and record CIU249I even before any cache file has been
        ' started.
        Assert.Equal(0, LocalCachePersistent.Empty("DB", mstrDir, mzErr))
        Started()
        ' DB2 has its own level on the server, starting at 1, so this publish brings it to 2.
        mzSession.Publish("DB2", New Status("S1", "Released"))
        Assert.Equal(0, New LocalCachePersistent(mzSession, New CimeraDb("DB2", mstrDir), mstrDir).Start(mzErr))

        Assert.Equal(0, LocalCachePersistent.Empty("DB", mstrDir, mzErr))
        Assert.Equal("CIU249I,CIU249I", MessageIDs())
        ' Only DB's rows are gone. The rows of DB2 and its level remain.
        Assert.Equal({"DB2|S1"}, Rows("SELECT LCADBID, LCAObjID FROM LCA"))
        Assert.Equal({"DB2|2"}, Rows("SELECT * FROM LCC"))
        ' Starting DB again stores its level 3 next to DB2's level.
        Started()
        Assert.Equal({"DB|3", "DB2|2"}, Rows("SELECT * FROM LCC ORDER BY LCCDBID"))
    End Sub

End Class

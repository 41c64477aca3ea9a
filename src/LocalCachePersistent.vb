' Keeps a copy of the base cache's objects in an Access file so they survive between runs, and
' fills it from the session when the file holds nothing usable. Start connects to the file through
' StartLocalCache, which copies in a blank file if needed and loads rows into memory. It falls
' back to a full download through RequestEntireCache when the stored level is zero. Start must run
' before CheckForCacheUpdates, because only StartLocalCache creates the accessor that every other
' instance query uses. Both update paths write through one transaction and call RollbackLocalCache
' on failure, so the file and the in-memory collection move together.
Imports ZalvaRen.Cimera.Common

Public Class LocalCachePersistent
    Inherits LocalCache

    ''' <summary>
    ''' Set only by StartLocalCache, and replaced on each call to it, so every instance query runs
    ''' against the file opened by the latest start.
    ''' </summary>
    Private mzCacheDBAccessor As DBAccessor
    Private mstrLocalCacheDir As String
    ''' <summary>
    ''' The full path is always the cache directory, a backslash and this name; the blank template
    ''' of the same name is read from the current working directory.
    ''' </summary>
    Private Const mcstrLocalCache As String = "LocalCache.mdb"

    ''' <summary>
    ''' Touches no file; the cache directory is only used once Start runs.
    ''' </summary>
    Public Sub New(ByVal rzSession As Session, ByVal rzCimeraDb As CimeraDb, ByVal rstrLocalCacheDir As String)
        MyBase.New(rzSession, rzCimeraDb)
        mstrLocalCacheDir = rstrLocalCacheDir
    End Sub

    ''' <summary>
    ''' Recovers in stages after a start return code above 4. It first empties this database's rows
    ''' and retries, then deletes the whole file and retries, which recopies the blank template. It
    ''' returns 0 if any retry succeeds.
    ''' </summary>
    Public Overrides Function Start(ByRef rzErr As ErrorInfo) As Integer

        Dim lintRC As Integer = StartLocalCache(rzErr)
        ' Return codes up to 4 count as success here; 4 is informational, so a start that had to
        ' download nothing still returns early.
        If lintRC <= 4 Then Return lintRC

        ' When the first recorded error is CIU041E, no recovery is tried and the failing code is
        ' returned at the end.
        If Not rzErr.Errors(0).MessageID = "CIU041E" Then
            rzErr.AddError(CimeraUiError.CIU253(mstrLocalCacheDir & "\" & mcstrLocalCache, mzCimeraDb.DBID))
            ' The return codes of Empty and, below, DeleteLocalCache are overwritten; the next
            ' StartLocalCache alone decides whether recovery worked.
            lintRC = Empty(mzCimeraDb.DBID, mstrLocalCacheDir, rzErr)
            lintRC = StartLocalCache(rzErr)
            If lintRC > 4 Then
                ' Something has gone seriously wrong.
                rzErr.AddError(CimeraUiError.CIU254(mstrLocalCacheDir & "\" & mcstrLocalCache))
                lintRC = DeleteLocalCache(rzErr)
                lintRC = StartLocalCache(rzErr)
                If lintRC > 4 Then
                    Return rzErr.RC()
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End If

        Return lintRC

    End Function

    ''' <summary>
    ''' Opens the file, loads its rows into memory, and downloads the full cache from the session
    ''' when no cache level could be taken from the file. Stops at the first step returning above 4.
    ''' </summary>
    Private Function StartLocalCache(ByRef rzErr As ErrorInfo) As Integer

        Try

            ' A missing file is replaced by the blank template before connecting, because the
            ' provider cannot open a database file that does not exist.
            If Not IO.File.Exists(mstrLocalCacheDir & "\" & mcstrLocalCache) Then
                ' There is no Cache DB: create a blank one from stored Copy
                If RecopyBlankLocalCache(rzErr) > 4 Then
                    Return rzErr.RC()
                End If
            End If

            ' Create Cache Database Accessor and connnect to Cache Database
            Dim lintRC As Integer
            ' A Jet OLE DB 4.0 connect string pointing at the cache file; all the empty arguments
            ' are left blank.
            Dim lzDbInfo As DbInfo = New DbInfo("Cache", DbInfo.DBSystemType.Access, DbInfo.DBConnectionType.ConnectString,
                            False,
                            "provider=microsoft.jet.oledb.4.0;data source=" & mstrLocalCacheDir & "\" & mcstrLocalCache & ";",
                            "",
                            "",
                            "",
                            "",
                            "",
                            "",
                            "")

            mzCacheDBAccessor = New DBAccessor(lzDbInfo, DBAccessor.ConnectionMode.ConnectOnDemand)
            lintRC = mzCacheDBAccessor.Connect(rzErr)
            If lintRC > 4 Then
                Return lintRC
            End If

            ' Memory is emptied before loading, so objects from an earlier start are not mixed
            ' with those read from the file.
            ClearCache()

            ' Load Local Cache into collection
            lintRC = LoadLocalCache(rzErr)
            If lintRC > 4 Then
                Return lintRC
            End If

            ' Still zero here when the file had no LCC row for this database or stored level 0,
            ' since LoadLocalCache then returns 4 without setting the level.
            If mintCurrentCacheLevel = 0 Then
                lintRC = RequestEntireCache(rzErr)
                If lintRC > 4 Then
                    Return lintRC
                End If
            End If

            ClearGeneralCache()

            Return 0

        Catch lexcLoadLocalCacheException As LoadLocalCacheException
            ' Something has gone badly wrong: Couldn't restore local cache: need to wipe all files and start again
            Return rzErr.AddError(CimeraUiError.CIU256(lexcLoadLocalCacheException, mstrLocalCacheDir & "\" & mcstrLocalCache))

        Catch lexcException As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(lexcException))
        End Try

    End Function

    ''' <summary>
    ''' Deletes any existing file first because File.Copy is called without overwrite and would fail
    ''' if the target existed.
    ''' </summary>
    Private Function RecopyBlankLocalCache(ByRef rzErr As ErrorInfo) As Integer

        Dim lintRC As Integer = DeleteLocalCache(rzErr)
        If lintRC > 4 Then Return lintRC

        Try

            Dim lzDirectoryInfo As New IO.DirectoryInfo(mstrLocalCacheDir)
            ' DirectoryInfo.Create does nothing when the directory already exists, so this is safe
            ' on every call.
            lzDirectoryInfo.Create()
            IO.File.Copy(System.Environment.CurrentDirectory & "\" & mcstrLocalCache, mstrLocalCacheDir & "\" & mcstrLocalCache)
            ' File.Copy carries over file attributes, so a read-only template would otherwise give
            ' a cache file that cannot be written.
            Utilities.FileOperations.TurnOffReadOnly(mstrLocalCacheDir & "\" & mcstrLocalCache)

            Return 0

        Catch lexcException As Exception
            Return rzErr.AddError(CimeraUiError.CIU251(lexcException, System.Environment.CurrentDirectory & "\" & mcstrLocalCache, mstrLocalCacheDir & "\" & mcstrLocalCache))
        End Try

    End Function

    ''' <summary>
    ''' A missing file counts as success, so this can run whether or not a cache exists.
    ''' </summary>
    Private Function DeleteLocalCache(ByRef rzErr As ErrorInfo) As Integer

        Try
            If IO.File.Exists(mstrLocalCacheDir & "\" & mcstrLocalCache) Then
                IO.File.Delete(mstrLocalCacheDir & "\" & mcstrLocalCache)
            End If
            Return 0
        Catch lexcException As Exception
            Return rzErr.AddError(CimeraUiError.CIU250(lexcException, mstrLocalCacheDir & "\" & mcstrLocalCache))
        End Try

    End Function

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a quoted SQL literal, for example a'b
    ''' becomes a''b; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal rstrValue As String) As String
        If rstrValue Is Nothing Then Return ""
        Return rstrValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Shared so it can be called with only a directory and database ID. It removes just that
    ''' database's rows from both tables, leaving other databases' rows in the same file.
    ''' </summary>
    Public Shared Function Empty(ByVal rstrDBID As String, ByVal rstrLocalCacheDir As String, ByRef rzErr As ErrorInfo) As Integer

        Dim lintRC As Integer

        Try
            ' No file means nothing to empty; the Finally block still runs and records CIU249.
            If Not IO.File.Exists(rstrLocalCacheDir & "\" & mcstrLocalCache) Then
                Return 0
            End If

            Dim lstrCommand As String

            Dim lzDbInfo As DbInfo = New DbInfo("Cache", DbInfo.DBSystemType.Access, DbInfo.DBConnectionType.ConnectString,
                False,
                "provider=microsoft.jet.oledb.4.0;data source=" & rstrLocalCacheDir & "\" & mcstrLocalCache & ";",
                "",
                "",
                "",
                "",
                "",
                "",
                "")
            Dim lzDBAccessor As New DBAccessor(lzDbInfo, DBAccessor.ConnectionMode.ConnectOnDemand)

            lintRC = lzDBAccessor.Connect(rzErr)
            If lintRC > 4 Then Return lintRC

            lintRC = lzDBAccessor.StartTransaction(rzErr)
            If lintRC > 4 Then Return lintRC

            lstrCommand = "DELETE FROM LCA WHERE LCADBID='" & SqlText(rstrDBID) & "'"
            lintRC = lzDBAccessor.ExecuteCommand(lstrCommand, False, "", rzErr)
            If lintRC > 4 Then Return lintRC

            lstrCommand = "DELETE FROM LCC WHERE LCCDBID='" & SqlText(rstrDBID) & "'"
            lintRC = lzDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::Empty", rzErr)
            If lintRC > 4 Then Return lintRC

            lintRC = lzDBAccessor.CommitTransaction(rzErr)
            If lintRC > 4 Then Return lintRC

            lzDBAccessor.Disconnect(New ErrorInfo())

            Return 0

        Finally
            If lintRC > 4 Then
                rzErr.AddError(CimeraUiError.CIU252(rstrLocalCacheDir & "\" & mcstrLocalCache, rstrDBID))
            Else
                rzErr.AddError(CimeraUiError.CIU249(rstrLocalCacheDir & "\" & mcstrLocalCache, rstrDBID))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Replaces this database's rows and the in-memory collection with the full object set and
    ''' level from the session. Each object is written to LCA and added to memory in one pass, then
    ''' a single LCC row stores the level. For example, three objects at level 57 give three LCA
    ''' inserts, one LCC row of 57 and a current level of 57.
    ''' </summary>
    Private Function RequestEntireCache(ByRef rzErr As ErrorInfo) As Integer

        Try
            ' Get Entire Cache
            Dim lintRC As Integer
            Dim lintCacheLevel As Integer
            Dim lzCacheObjects As CacheObjectCollection = Nothing
            Dim lzCacheObject As CacheObject
            Dim lintCount As Integer
            Dim lstrCommand As String

            lintRC = Me.Session.GetEntireCache(mzCimeraDb.DBID, lzCacheObjects, lintCacheLevel, rzErr)
            If lintRC > 4 Then Return lintRC

            ' Memory is cleared before the transaction starts, so it ends up holding exactly the
            ' downloaded objects.
            ClearCache()

            lintRC = mzCacheDBAccessor.StartTransaction(rzErr)
            If lintRC > 4 Then Return lintRC

            Try
                ' Delete all records from Cache Database
                lstrCommand = "DELETE FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "'"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::RequestEntireCache", rzErr)
                If lintRC > 4 Then Return lintRC

                ' LCC is cleared as well so the INSERT below leaves exactly one level row for this
                ' database.
                lstrCommand = "DELETE FROM LCC WHERE LCCDBID='" & SqlText(mzCimeraDb.DBID) & "'"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::RequestEntireCache", rzErr)
                If lintRC > 4 Then Return lintRC

                ' Reload Cache Database
                For lintCount = 1 To lzCacheObjects.Count()
                    lzCacheObject = lzCacheObjects.GetCacheObject(lintCount)
                    lstrCommand = "INSERT INTO LCA (LCADBID,LCAObjID,LCASerializedObject) VALUES ('" & SqlText(mzCimeraDb.DBID) & "','" & SqlText(lzCacheObject.ObjectID) & "','" & lzCacheObject.SerializeObject().ToString().Replace("'", "''") & "')"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::RequestEntireCache", rzErr)
                    If lintRC > 4 Then Return lintRC
                    AddCacheObject(lzCacheObject)
                Next

                ' Force CachedTypes to be updated
                mzCachedTypes.BuildAllPending()

                ' The level is stored in memory before the commit.
                mintCurrentCacheLevel = lintCacheLevel
                lstrCommand = "INSERT INTO LCC (LCCDBID,LCCCacheLevel) VALUES('" & SqlText(mzCimeraDb.DBID) & "'," & lintCacheLevel & ")"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::RequestEntireCache", rzErr)
                If lintRC > 4 Then Return lintRC

                lintRC = mzCacheDBAccessor.CommitTransaction(rzErr)
                If lintRC > 4 Then Return lintRC

            Finally
                ' Early returns inside this block pass through here with the failing code, so any
                ' failed step rolls back the file and reloads memory from it.
                If lintRC > 4 Then rzErr.AddError(CimeraUiError.CIU127(mstrLocalCacheDir & "\" & mcstrLocalCache))
                If lintRC > 4 Then RollbackLocalCache(rzErr)
            End Try

            Return 0

        Catch lexcException As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(lexcException))

        End Try

    End Function

    ''' <summary>
    ''' Compares the level reported by the caller with the current one. Equal means nothing to do. A
    ''' lower reported level means the stored data cannot be patched, so everything is downloaded
    ''' again. A higher one fetches only changed and removed objects. For example, current 10 and
    ''' reported 12 takes the incremental path, while reported 8 forces a full reload.
    ''' </summary>
    Public Overrides Function CheckForCacheUpdates(ByVal rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer

        Try
            Dim lintRC As Integer
            Dim lzCacheObjects As CacheObjects = Nothing
            Dim lstrRemovedObjectIDs As String = ""
            ' Starts at the current level.
            Dim lintNewCacheLevel As Integer = mintCurrentCacheLevel

            If rintCacheLevel = mintCurrentCacheLevel Then Return 0
            If rintCacheLevel < mintCurrentCacheLevel Then
                Return RequestEntireCache(rzErr)
            End If


            lintRC = Me.Session.GetCacheUpdates(mzCimeraDb.DBID,
                    lzCacheObjects,
                    lstrRemovedObjectIDs,
                    lintNewCacheLevel,
                    rzErr)
            If lintRC > 4 Then Return lintRC

            lintRC = mzCacheDBAccessor.StartTransaction(rzErr)
            If lintRC > 4 Then
                Return lintRC
            End If

            ' Keep track of which objects are BRAND NEW so we can
            ' fire the "Add" event rather than the "Changed" event
            Dim lzNewCacheObjects As New KeyList
            ' Built from the single string of removed IDs returned by the session.
            Dim lzRemovedCacheObjects As New KeyList(lstrRemovedObjectIDs)
            Try
                Dim lstrCommand As String
                For Each lzCacheObject As CacheObject In lzCacheObjects.List

                    ' Deleting before inserting lets one INSERT serve both new and changed objects
                    ' without a separate existence check on the table.
                    lstrCommand = "DELETE FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "' AND LCAObjID='" & SqlText(lzCacheObject.ObjectID) & "'"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "", rzErr)
                    If lintRC > 4 Then Return lintRC

                    lstrCommand = "INSERT INTO LCA (LCADBID,LCAObjID,LCASerializedObject) VALUES ('" & SqlText(mzCimeraDb.DBID) & "','" & SqlText(lzCacheObject.ObjectID) & "','" & lzCacheObject.SerializeObject().ToString().Replace("'", "''") & "')"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::CheckForCacheUpdates", rzErr)
                    If lintRC > 4 Then Return lintRC

                    ' Add object to collection
                    If Me.Exists(lzCacheObject.ObjectID) Then
                        AddCacheObject(lzCacheObject, True)
                    Else
                        AddCacheObject(lzCacheObject)
                        lzNewCacheObjects.Add(lzCacheObject.ObjectID)
                    End If
                Next

                For Each lstrID As String In lzRemovedCacheObjects
                    lstrCommand = "DELETE FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "' AND LCAObjID='" & SqlText(lstrID) & "'"
                    lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::CheckForCacheUpdates", rzErr)
                    If lintRC > 4 Then Return lintRC
                    ' Only IDs present in memory are removed from it, so an ID the cache never
                    ' held causes no error.
                    If Me.Exists(lstrID) Then Me.RemoveCacheObject(lstrID)
                Next

                ' Force CachedTypes to be updated
                mzCachedTypes.BuildAllPending()

                ' An UPDATE, not an INSERT, so it relies on the LCC row written by
                ' RequestEntireCache.
                lstrCommand = "UPDATE LCC SET LCCCacheLevel=" & lintNewCacheLevel & " WHERE LCCDBID='" & SqlText(mzCimeraDb.DBID) & "'"
                lintRC = mzCacheDBAccessor.ExecuteCommand(lstrCommand, False, "LocalCache::CheckForCacheUpdates", rzErr)
                If lintRC > 4 Then Return lintRC

                lintRC = mzCacheDBAccessor.CommitTransaction(rzErr)
                If lintRC > 4 Then Return lintRC

                ' Set only after the commit succeeds, so a failed update leaves the old level and
                ' a later call retries from it.
                mintCurrentCacheLevel = lintNewCacheLevel

                ' Listeners are told only after the file and memory agree.
                NotifyCacheChanges(lzCacheObjects, lzNewCacheObjects, lzRemovedCacheObjects)

            Finally
                If lintRC > 4 Then rzErr.AddError(CimeraUiError.CIU255(mstrLocalCacheDir & "\" & mcstrLocalCache))
                If lintRC > 4 Then RollbackLocalCache(rzErr)
            End Try

            Return 0

        Catch lexcException As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(lexcException))

        End Try

    End Function

    ''' <summary>
    ''' Undoes a failed transaction and reloads the collection from the file, so that memory holds
    ''' what the file holds.
    ''' </summary>
    Private Sub RollbackLocalCache(ByRef rzErr As ErrorInfo)
        mzCacheDBAccessor.RollbackTransaction(rzErr)
        ClearCache()
        LoadLocalCache(rzErr)
    End Sub

    ''' <summary>
    ''' Returns 4 without touching memory when the file stores no level or level 0. Returns 0
    ''' without reloading when memory is already at the stored level. Otherwise it adds every stored
    ''' object for this database and adopts the stored level. Any exception, including a row whose
    ''' class is not recognised, is rethrown as LoadLocalCacheException.
    ''' </summary>
    Private Function LoadLocalCache(ByRef rzErr As ErrorInfo) As Integer

        Dim lrdrCacheObjects As IDataReader = Nothing
        Try
            Dim lintRC As Integer
            Dim lstrCommand As String
            lstrCommand = "SELECT LCCCacheLevel FROM LCC WHERE LCCDBID='" & SqlText(mzCimeraDb.DBID) & "'"
            lintRC = mzCacheDBAccessor.ExecuteQuery(lstrCommand, lrdrCacheObjects, False, "LocalCache::LoadLocalCache", rzErr)
            If lintRC > 4 Then
                Return lintRC
            End If

            Dim lintCacheLevel As Integer = 0
            ' No row leaves the level at 0, which is treated the same as a stored 0.
            If lrdrCacheObjects.Read() Then
                lintCacheLevel = lrdrCacheObjects.GetInt32(0)
            End If

            ' Closed before the same variable receives the second reader.
            lrdrCacheObjects.Close()

            If lintCacheLevel = 0 Then Return 4 '4 = Info
            If mintCurrentCacheLevel = lintCacheLevel Then Return 0

            lstrCommand = "SELECT LCAObjID,LCASerializedObject FROM LCA WHERE LCADBID='" & SqlText(mzCimeraDb.DBID) & "'"
            lintRC = mzCacheDBAccessor.ExecuteQuery(lstrCommand, lrdrCacheObjects, False, "LocalCache::LoadLocalCache", rzErr)
            If lintRC > 4 Then
                Return lintRC
            End If
            Do While lrdrCacheObjects.Read()
                ' Column 1 is the serialized text; the object ID in column 0 is not needed because
                ' deserialising restores it.
                AddCacheObject(DeSerializeCacheObject(lrdrCacheObjects.GetString(1)))
            Loop

            lrdrCacheObjects.Close()

            ' Force CachedTypes to be updated
            mzCachedTypes.BuildAllPending()

            mintCurrentCacheLevel = lintCacheLevel

            Return 0

        Catch lexcException As Exception

            Throw New LoadLocalCacheException(mstrLocalCacheDir & "\" & mcstrLocalCache, lexcException.ToString)

        Finally
            ' Covers paths that leave a reader open, such as an exception while reading rows.
            If Not lrdrCacheObjects Is Nothing Then
                If Not lrdrCacheObjects.IsClosed Then
                    lrdrCacheObjects.Close()
                End If
            End If
        End Try

    End Function

    ''' <summary>
    ''' Chooses the class by comparing the stored class name with the short type names of nine cache
    ''' object classes; each constructor rebuilds its object from the serialized form. Any other
    ''' name throws ArgumentException.
    ''' </summary>
    Private Shared Function DeSerializeCacheObject(ByVal rstrSerializedObject As String) As CacheObject

        Dim lzSerializedObject As New SerializedObject(rstrSerializedObject)

        Select Case lzSerializedObject.ClassName

            Case GetType(Bucket).Name
                Return New Bucket(lzSerializedObject)
            Case GetType(ItemType).Name
                Return New ItemType(lzSerializedObject)
            Case GetType(Link).Name
                Return New Link(lzSerializedObject)
            Case GetType(ValidLink).Name
                Return New ValidLink(lzSerializedObject)

            Case GetType(LifeCycle).Name
                Return New LifeCycle(lzSerializedObject)
            Case GetType(Status).Name
                Return New Status(lzSerializedObject)

            Case GetType(User).Name
                Return New User(lzSerializedObject)
            Case GetType(Group).Name
                Return New Group(lzSerializedObject)
            Case GetType(Role).Name
                Return New Role(lzSerializedObject)

            Case Else
                Throw New ArgumentException("Invalid argument value: " & lzSerializedObject.ClassName, "rstrSerializedObject")

        End Select

    End Function

End Class

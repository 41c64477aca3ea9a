' Stand-in for the Cimera server, which can't be had here. It does the server's work in memory:
' per database ID, the current cache objects, the cache level (a database starts at level 1) and
' the level at which each object last changed. The item library is a local folder. Its own knobs,
' for the example and tests: Publish, Withdraw and Unreachable.
Imports ZalvaRen.Cimera.Common

''' <summary>
''' A database on the server, with the folder that holds its item library.
''' </summary>
Public Class CimeraDb

    Public ReadOnly Property DBID As String
    Private mstrItemLibrary As String

    Public Sub New(ByVal rstrDBID As String, ByVal rstrItemLibrary As String)
        DBID = rstrDBID
        mstrItemLibrary = rstrItemLibrary
    End Sub

    Public Function GetItemLibrary() As String
        Return mstrItemLibrary
    End Function

End Class

''' <summary>
''' A client's session on the server, on one database.
''' </summary>
Public Class Session

    Private Class ServerCache
        Public Level As Integer = 1
        Public Objects As New Dictionary(Of String, CacheObject)
        Public ChangedAt As New Dictionary(Of String, Integer)
    End Class

    Private mzCimeraDb As CimeraDb
    Private mzCaches As New Dictionary(Of String, ServerCache)

    ''' <summary>
    ''' While set, every call records CIU041E and returns its code.
    ''' </summary>
    Public Property Unreachable As Boolean

    Public Sub New(ByVal rzCimeraDb As CimeraDb)
        mzCimeraDb = rzCimeraDb
    End Sub

    Public Function CimeraDb() As CimeraDb
        Return mzCimeraDb
    End Function

    Private Function Cache(ByVal rstrDBID As String) As ServerCache
        If Not mzCaches.ContainsKey(rstrDBID) Then mzCaches(rstrDBID) = New ServerCache
        Return mzCaches(rstrDBID)
    End Function

    ''' <summary>
    ''' Adds or changes an object, which raises the level by one.
    ''' </summary>
    Public Sub Publish(ByVal rstrDBID As String, ByVal rzCacheObject As CacheObject)
        With Cache(rstrDBID)
            .Level += 1
            .Objects(rzCacheObject.ObjectID) = rzCacheObject
            .ChangedAt(rzCacheObject.ObjectID) = .Level
        End With
    End Sub

    ''' <summary>
    ''' Removes an object, which raises the level by one.
    ''' </summary>
    Public Sub Withdraw(ByVal rstrDBID As String, ByVal rstrObjectID As String)
        With Cache(rstrDBID)
            .Level += 1
            .Objects.Remove(rstrObjectID)
            .ChangedAt(rstrObjectID) = .Level
        End With
    End Sub

    Private Function Unreached(ByRef rzErr As ErrorInfo) As Integer
        Return rzErr.AddError(CimeraUiError.CIU041("stand-in"))
    End Function

    Public Function GetEntireCache(ByVal rstrDBID As String, ByRef rzCacheObjects As CacheObjectCollection, ByRef rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer
        If Unreachable Then Return Unreached(rzErr)
        rzCacheObjects = New CacheObjectCollection
        rzCacheObjects.List.AddRange(Cache(rstrDBID).Objects.Values)
        rintCacheLevel = Cache(rstrDBID).Level
        Return 0
    End Function

    ''' <summary>
    ''' Gives what changed after the level passed in: the objects that are there now, the
    ''' comma-separated IDs that are gone, and the current level in place of the one passed.
    ''' </summary>
    Public Function GetCacheUpdates(ByVal rstrDBID As String, ByRef rzCacheObjects As CacheObjects, ByRef rstrRemovedObjectIDs As String, ByRef rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer
        If Unreachable Then Return Unreached(rzErr)
        Dim lzRemoved As New KeyList
        rzCacheObjects = New CacheObjects
        With Cache(rstrDBID)
            For Each lzChange As KeyValuePair(Of String, Integer) In .ChangedAt
                If lzChange.Value <= rintCacheLevel Then Continue For
                If .Objects.ContainsKey(lzChange.Key) Then
                    rzCacheObjects.List.Add(.Objects(lzChange.Key))
                Else
                    lzRemoved.Add(lzChange.Key)
                End If
            Next
            rintCacheLevel = .Level
        End With
        rstrRemovedObjectIDs = String.Join(",", lzRemoved)
        Return 0
    End Function

    Public Function DownloadFile(ByVal rstrFileName As String, ByVal rstrItemLibraryPath As String, ByVal rstrTargetPath As String, ByRef rzErr As ErrorInfo) As Integer
        If Unreachable Then Return Unreached(rzErr)
        IO.File.Copy(rstrItemLibraryPath, rstrTargetPath)
        Return 0
    End Function

    Public Function UploadFile(ByVal rstrLocalFilePath As String, ByVal rstrItemLibraryPath As String, ByVal rstrFileName As String, ByRef rzErr As ErrorInfo) As Integer
        If Unreachable Then Return Unreached(rzErr)
        IO.File.Copy(rstrLocalFilePath, rstrItemLibraryPath)
        Return 0
    End Function

End Class

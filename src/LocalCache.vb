Imports ZalvaRen.Cimera.Common

''' <summary>
''' The client's copy of one database's cache objects, at the server's cache level. Listeners
''' hear of each object that an update adds, changes or removes.
''' </summary>
Public MustInherit Class LocalCache

    Public Event CacheObjectAdded(ByVal rzCacheObject As CacheObject)
    Public Event CacheObjectChanged(ByVal rzCacheObject As CacheObject)
    Public Event CacheObjectRemoved(ByVal rstrObjectID As String)

    Protected mzCimeraDb As CimeraDb
    Protected mintCurrentCacheLevel As Integer
    Protected mzCachedTypes As CachedTypes
    Private mzCacheObjects As New Dictionary(Of String, CacheObject)

    Public Sub New(ByVal rzSession As Session, ByVal rzCimeraDb As CimeraDb)
        Session = rzSession
        mzCimeraDb = rzCimeraDb
        mzCachedTypes = New CachedTypes(Me)
    End Sub

    Public MustOverride Function Start(ByRef rzErr As ErrorInfo) As Integer

    Public MustOverride Function CheckForCacheUpdates(ByVal rintCacheLevel As Integer, ByRef rzErr As ErrorInfo) As Integer

    Public ReadOnly Property Session As Session

    Public ReadOnly Property CacheLevel As Integer
        Get
            Return mintCurrentCacheLevel
        End Get
    End Property

    Public ReadOnly Property CacheObjects As ICollection(Of CacheObject)
        Get
            Return mzCacheObjects.Values
        End Get
    End Property

    ''' <summary>
    ''' Values that the UI works out from the cache objects. Emptied after every start, so that
    ''' none outlives the objects it came from.
    ''' </summary>
    Public ReadOnly Property GeneralCache As New Hashtable

    Public Function Exists(ByVal rstrObjectID As String) As Boolean
        Return mzCacheObjects.ContainsKey(rstrObjectID)
    End Function

    Protected Sub ClearCache()
        mzCacheObjects.Clear()
        mzCachedTypes = New CachedTypes(Me)
        mintCurrentCacheLevel = 0
    End Sub

    Protected Sub ClearGeneralCache()
        GeneralCache.Clear()
    End Sub

    ''' <summary>
    ''' Adding an ID that is held already throws, unless the object is to replace the held one.
    ''' </summary>
    Protected Sub AddCacheObject(ByVal rzCacheObject As CacheObject, Optional ByVal rblnReplace As Boolean = False)
        If rblnReplace Then
            mzCacheObjects(rzCacheObject.ObjectID) = rzCacheObject
        Else
            mzCacheObjects.Add(rzCacheObject.ObjectID, rzCacheObject)
        End If
        mzCachedTypes.SetPending(rzCacheObject.GetType().Name)
    End Sub

    Protected Sub RemoveCacheObject(ByVal rstrObjectID As String)
        mzCachedTypes.SetPending(mzCacheObjects(rstrObjectID).GetType().Name)
        mzCacheObjects.Remove(rstrObjectID)
    End Sub

    ''' <summary>
    ''' Each object of the update is Added when its ID is among the new ones, else Changed.
    ''' </summary>
    Protected Sub NotifyCacheChanges(ByVal rzCacheObjects As CacheObjects, ByVal rzNewObjectIDs As KeyList, ByVal rzRemovedObjectIDs As KeyList)
        For Each lzCacheObject As CacheObject In rzCacheObjects.List
            If rzNewObjectIDs.Contains(lzCacheObject.ObjectID) Then
                RaiseEvent CacheObjectAdded(lzCacheObject)
            Else
                RaiseEvent CacheObjectChanged(lzCacheObject)
            End If
        Next
        For Each lstrObjectID As String In rzRemovedObjectIDs
            RaiseEvent CacheObjectRemoved(lstrObjectID)
        Next
    End Sub

End Class

''' <summary>
''' The cache's objects grouped by class name. A class whose objects were added, replaced or
''' removed is pending until BuildAllPending groups it again.
''' </summary>
Public Class CachedTypes

    Private mzLocalCache As LocalCache
    Private mzPending As New HashSet(Of String)
    Private mzTypes As New Dictionary(Of String, List(Of CacheObject))

    Public Sub New(ByVal rzLocalCache As LocalCache)
        mzLocalCache = rzLocalCache
    End Sub

    Public Sub SetPending(ByVal rstrClassName As String)
        mzPending.Add(rstrClassName)
    End Sub

    Public Sub BuildAllPending()
        For Each lstrClassName As String In mzPending
            mzTypes(lstrClassName) = mzLocalCache.CacheObjects.Where(Function(lzCacheObject) lzCacheObject.GetType().Name = lstrClassName).ToList()
        Next
        mzPending.Clear()
    End Sub

End Class

Public Class LoadLocalCacheException
    Inherits Exception

    Public Sub New(ByVal rstrLocalCachePath As String, ByVal rstrDetail As String)
        MyBase.New("The local cache " & rstrLocalCachePath & " could not be loaded: " & rstrDetail)
    End Sub

End Class

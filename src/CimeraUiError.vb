Imports ZalvaRen.Cimera.Common

''' <summary>
''' The client UI's messages. Each ID ends in its severity: I, W or E.
''' </summary>
Public Class CimeraUiError
    Inherits CimeraError

    ''' <summary>
    ''' The constructor is private, so a message is made only through the shared functions below,
    ''' which keeps each ID paired with its text.
    ''' </summary>
    Private Sub New(ByVal rstrMessageID As String, ByVal rstrText As String)
        MyBase.New(rstrMessageID, rstrText)
    End Sub

    ''' <summary>
    ''' The ID ends in E, so CimeraError.RC gives 8. Only the exception's message goes into the
    ''' text.
    ''' </summary>
    Public Shared Function CIU001(ByVal rexcException As Exception) As CimeraUiError
        Return New CimeraUiError("CIU001E", "Unexpected error: " & rexcException.Message)
    End Function

    ''' <summary>
    ''' Session records this for every call it makes while it is unreachable. The code is 8.
    ''' </summary>
    Public Shared Function CIU041(ByVal rstrServer As String) As CimeraUiError
        Return New CimeraUiError("CIU041E", "The Cimera server " & rstrServer & " cannot be reached.")
    End Function

    ''' <summary>
    ''' A test expects this right after CDB001E when a reload of the whole cache cannot be stored.
    ''' </summary>
    Public Shared Function CIU127(ByVal rstrLocalCachePath As String) As CimeraUiError
        Return New CimeraUiError("CIU127E", "The entire cache could not be stored in the local cache " & rstrLocalCachePath & ".")
    End Function

    ''' <summary>
    ''' The ID ends in I, so ErrorInfo.AddError returns 0 for it. Reporting an emptied database
    ''' leaves ErrorInfo.RC unchanged.
    ''' </summary>
    Public Shared Function CIU249(ByVal rstrLocalCachePath As String, ByVal rstrDBID As String) As CimeraUiError
        Return New CimeraUiError("CIU249I", "The rows of database " & rstrDBID & " were emptied from the local cache " & rstrLocalCachePath & ".")
    End Function

    ''' <summary>
    ''' The code is 8. The exception's message follows the path.
    ''' </summary>
    Public Shared Function CIU250(ByVal rexcException As Exception, ByVal rstrLocalCachePath As String) As CimeraUiError
        Return New CimeraUiError("CIU250E", "The local cache " & rstrLocalCachePath & " could not be deleted: " & rexcException.Message)
    End Function

    ''' <summary>
    ''' A test expects this when the blank cache file cannot be found, for example when the current
    ''' directory holds no LocalCache.mdb.
    ''' </summary>
    Public Shared Function CIU251(ByVal rexcException As Exception, ByVal rstrBlankPath As String, ByVal rstrLocalCachePath As String) As CimeraUiError
        Return New CimeraUiError("CIU251E", "The blank local cache " & rstrBlankPath & " could not be copied to " & rstrLocalCachePath & ": " & rexcException.Message)
    End Function

    ''' <summary>
    ''' The code is 8. A test expects it right after the CDB001E of the failed emptying.
    ''' </summary>
    Public Shared Function CIU252(ByVal rstrLocalCachePath As String, ByVal rstrDBID As String) As CimeraUiError
        Return New CimeraUiError("CIU252E", "The rows of database " & rstrDBID & " could not be emptied from the local cache " & rstrLocalCachePath & ".")
    End Function

    Public Shared Function CIU253(ByVal rstrLocalCachePath As String, ByVal rstrDBID As String) As CimeraUiError
        ' A warning, code 4. The tests expect it before each attempt to empty the database's rows
        ' and start again.
        Return New CimeraUiError("CIU253W", "The local cache " & rstrLocalCachePath & " could not be started: the rows of database " & rstrDBID & " are emptied and the start is tried again.")
    End Function

    Public Shared Function CIU254(ByVal rstrLocalCachePath As String) As CimeraUiError
        ' A warning, code 4. In the tests it comes after the emptying step has failed, and the
        ' cache file is then deleted.
        Return New CimeraUiError("CIU254W", "The local cache " & rstrLocalCachePath & " still could not be started: it is deleted and started afresh.")
    End Function

    Public Shared Function CIU255(ByVal rstrLocalCachePath As String) As CimeraUiError
        ' A test expects this right after CDB001E when an update cannot be stored.
        Return New CimeraUiError("CIU255E", "The cache updates could not be stored in the local cache " & rstrLocalCachePath & ".")
    End Function

    ''' <summary>
    ''' LoadLocalCacheException builds its message from the cache path and a detail, so this text
    ''' holds both.
    ''' </summary>
    Public Shared Function CIU256(ByVal rexcException As LoadLocalCacheException, ByVal rstrLocalCachePath As String) As CimeraUiError
        Return New CimeraUiError("CIU256E", "The local cache " & rstrLocalCachePath & " could not be restored: " & rexcException.Message)
    End Function

End Class

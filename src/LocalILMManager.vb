''' <summary>
''' Local ILM Manager
''' </summary>
''' <remarks>
''' When we attach an Item Library file to an item, we want to make sure that the LocalILM is up-to-date, and also we want to confirm
''' that the Item Library file COULD be attached. By talking to the Local ILM Manager rather than the CimeraServer, we can do both of
''' these things at the same time.
'''
''' One issue with this is versioning. When we add some functionality to the ILM system, the next time that the Client starts up it
''' could simply wipe its Local ILM so that it starts from scratch.
''' </remarks>
Public Class LocalILMManager

    ''' <summary>
    ''' Lives under CommonApplicationData, so the cache is shared by every user on the machine.
    ''' </summary>
    Private mstrILMCacheDir As String

    Private mzSession As Session
    ''' <summary>
    ''' This record is held in memory only. Every new manager starts empty, so the first attach
    ''' after start always uploads again.
    ''' </summary>
    Private mzTransferredFiles As LocalFileCollection

    Public Sub New(ByRef rzSession As Session)
        mzSession = rzSession

        mstrILMCacheDir = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) &
            "\ZalvaRen\Cimera\Client\ItemLibraryCache"

        If Not IO.Directory.Exists(mstrILMCacheDir) Then
            IO.Directory.CreateDirectory(mstrILMCacheDir)
        End If

        mzTransferredFiles = New LocalFileCollection

    End Sub

    ''' <summary>
    ''' The cache file is named by the library ID minus its first 4 characters; for example,
    ''' "ABCD1234" becomes "1234". An ID shorter than 4 characters throws and is reported as CIU001.
    ''' A file already in the cache is used as is and never downloaded again.
    ''' </summary>
    Public Function GetItemLibraryMember(ByVal rstrFileName As String,
                                         ByVal rstrItemLibraryID As String,
                                         ByRef rstrTargetFilePath As String,
                                         ByRef rzErr As Common.ErrorInfo) As Integer
        Try
            Dim lstrCachePath As String = IO.Path.Combine(mstrILMCacheDir, rstrItemLibraryID.Substring(4))
            If Not IO.File.Exists(lstrCachePath) Then
                Dim lstrItemLibraryPath As String = IO.Path.Combine(mzSession.CimeraDb().GetItemLibrary(), rstrItemLibraryID.Substring(4))
                Dim lintRC As Integer = mzSession.DownloadFile(rstrFileName, lstrItemLibraryPath, lstrCachePath, rzErr)
                If lintRC > 4 Then
                    Return lintRC
                End If
            End If

            ' An empty target means the caller wants the cache path returned through the ByRef
            ' argument. Otherwise the file is copied out, overwriting any existing target.
            If rstrTargetFilePath = "" Then
                ' Just get the Item Library Member (for other reasons than user-requested attach)
                rstrTargetFilePath = lstrCachePath
            Else
                ' Copy the Item Library Member out of the cache
                IO.File.Copy(lstrCachePath, rstrTargetFilePath, True)
            End If

            Return 0

        Catch lexcException As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(lexcException))
        End Try
    End Function

    Public Function CreateItemLibraryMember(ByVal rstrLocalFilePath As String,
                                            ByRef rstrItemLibraryFileName As String,
                                            ByRef rzErr As Common.ErrorInfo) As Integer
        Try
            Dim lintRC As Integer
            Dim lzFileInfo As New IO.FileInfo(rstrLocalFilePath)

            ' Have we already transferred this file out to the Item Library, and has the file been updated since then?
            If mzTransferredFiles.Exists(rstrLocalFilePath) AndAlso
                    (Not mzTransferredFiles(rstrLocalFilePath).IsFileUpdated(lzFileInfo)) Then
                ' Already transferred and not updated since last time. So the ItemLibrary file is up-to-date
                rstrItemLibraryFileName = mzTransferredFiles(rstrLocalFilePath).ItemLibraryFileName
                Return 0
            End If

            ' Either we've never transferred this file out before, or it has been updated. So get it cached and create a new ILM
            Dim lstrFileName As String = IO.Path.GetFileName(rstrLocalFilePath)
            ' To make sure that long folder names with truncated file names don't cause the total path to exceed the 255 character
            ' Windows limit, we impose a 25-character limit (excluding extension) to the filename
            If IO.Path.GetFileNameWithoutExtension(lstrFileName).Length > 25 Then
                ' The cut can leave trailing spaces, which Trim removes. For example, a
                ' 30-character base name plus ".docx" keeps its first 25 characters plus ".docx".
                lstrFileName = IO.Path.GetFileNameWithoutExtension(lstrFileName).Substring(0, 25).Trim() & IO.Path.GetExtension(lstrFileName)
            End If
            ' The GUID prefix gives every upload a new library name, so a changed file never
            ' overwrites an earlier member. The name is 37 characters plus at most 25 plus the
            ' extension.
            lstrFileName = Guid.NewGuid().ToString() & " " & lstrFileName

            Dim lstrItemLibraryPath As String = IO.Path.Combine(mzSession.CimeraDb().GetItemLibrary(), lstrFileName)
            lintRC = mzSession.UploadFile(rstrLocalFilePath, lstrItemLibraryPath, rstrLocalFilePath, rzErr)
            If lintRC > 4 Then
                Return lintRC
            End If

            ' We've successfully uploaded the file: update the local cache
            With mzTransferredFiles
                ' Convert.ToInt32 throws for files larger than Int32.MaxValue bytes. That happens
                ' after the upload, so no record is stored and the next call uploads again.
                .AddReplace(New LocalFile(rstrLocalFilePath, Convert.ToInt32(lzFileInfo.Length), lzFileInfo.LastWriteTimeUtc(), lstrFileName))
                rstrItemLibraryFileName = lstrFileName
                Return 0
            End With

        Catch lexcException As Exception
            Return rzErr.AddError(CimeraUiError.CIU001(lexcException))
        End Try
    End Function

End Class

''' <summary>
''' Local File Collection
''' </summary>
''' <remarks>Identified by the local file path</remarks>
Public Class LocalFileCollection
    Inherits Common.KeyedCollectionBase

    ''' <summary>
    ''' Entries are keyed by local file path. AddReplace overwrites the entry for the same path,
    ''' while Add goes through AddItem.
    ''' </summary>
    Public Sub Add(ByRef rzLocalFile As LocalFile)
        AddItem(rzLocalFile, rzLocalFile.FilePath())
    End Sub

    Public Sub AddReplace(ByRef rzLocalFile As LocalFile)
        AddReplaceItem(rzLocalFile, rzLocalFile.FilePath())
    End Sub

    Default Public ReadOnly Property Item(ByVal rintIndex As Integer) As LocalFile
        Get
            Return GetItem(rintIndex)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal rstrFilePath As String) As LocalFile
        Get
            Return GetItem(rstrFilePath)
        End Get
    End Property
End Class

''' <summary>
''' Local File
''' </summary>
''' <remarks>
''' Represents a file in the Local Item Library Cache. Identified uniquely by the file path.
''' </remarks>
Public Class LocalFile

    Private mstrFilePath As String
    Private mintFileSize As Integer
    Private mdteLastUpdated As DateTime
    Private mstrItemLibraryFileName As String

    Public Sub New(ByVal rstrFilePath As String, ByVal rintFileSize As Integer, ByVal rdteLastUpdated As DateTime,
                   ByVal rstrItemLibraryFileName As String)
        mstrFilePath = rstrFilePath
        mintFileSize = rintFileSize
        mdteLastUpdated = rdteLastUpdated
        mstrItemLibraryFileName = rstrItemLibraryFileName
    End Sub

    ''' <summary>
    ''' A file counts as unchanged only when both its size and its UTC last-write time match the
    ''' stored values. Both values are kept in UTC, so local clock-zone changes do not affect the
    ''' comparison.
    ''' </summary>
    Public Function IsFileUpdated(ByRef rzFileInfo As IO.FileInfo) As Boolean

        If mintFileSize = rzFileInfo.Length AndAlso mdteLastUpdated = rzFileInfo.LastWriteTimeUtc Then
            Return False
        Else
            Return True
        End If

    End Function

    Public ReadOnly Property FilePath() As String
        Get
            Return mstrFilePath
        End Get
    End Property

    Public ReadOnly Property FileSize() As Integer
        Get
            Return mintFileSize
        End Get
    End Property

    Public ReadOnly Property LastUpdated() As DateTime
        Get
            Return mdteLastUpdated
        End Get
    End Property

    Public ReadOnly Property ItemLibraryFileName() As String
        Get
            Return mstrItemLibraryFileName
        End Get
    End Property

End Class

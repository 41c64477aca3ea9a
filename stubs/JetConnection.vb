' Stand-in for Microsoft's Jet OLE DB provider, which runs on Windows only: the Access connect
' string goes as it is to Mono's SQLite provider, which reads "data source=" and ignores
' "provider=". The local cache file is therefore an SQLite file.
Public Class JetConnection

    Public Shared Function Open(ByVal rstrConnectString As String) As IDbConnection
        Dim lzConnection As New Mono.Data.Sqlite.SqliteConnection(rstrConnectString)
        lzConnection.Open()
        Return lzConnection
    End Function

End Class

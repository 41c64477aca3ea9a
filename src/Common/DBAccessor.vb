Namespace Global.ZalvaRen.Cimera.Common

    ''' <summary>
    ''' Where a database is and how to reach it. The Access system is reached through the connect
    ''' string; the other settings are for systems reached in other ways.
    ''' </summary>
    Public Class DbInfo

        ''' <summary>
        ''' Access is the only system type here.
        ''' </summary>
        Public Enum DBSystemType
            Access
        End Enum

        ''' <summary>
        ''' A connect string is the only connection type here.
        ''' </summary>
        Public Enum DBConnectionType
            ConnectString
        End Enum

        Public ReadOnly Property Name As String
        Public ReadOnly Property SystemType As DBSystemType
        Public ReadOnly Property ConnectString As String

        ''' <summary>
        ''' Name, system type and connect string are kept. The name appears in every CDB001E text,
        ''' and the connect string goes to JetConnection.Open.
        ''' </summary>
        Public Sub New(ByVal rstrName As String, ByVal reSystemType As DBSystemType, ByVal reConnectionType As DBConnectionType,
                       ByVal rblnTrustedConnection As Boolean, ByVal rstrConnectString As String,
                       ByVal rstrServer As String, ByVal rstrDatabase As String, ByVal rstrUserID As String,
                       ByVal rstrPassword As String, ByVal rstrSchema As String, ByVal rstrDSN As String,
                       ByVal rstrOptions As String)
            Name = rstrName
            SystemType = reSystemType
            ConnectString = rstrConnectString
        End Sub

    End Class

    ''' <summary>
    ''' Runs SQL against one database. Every call returns a return code and records its failure in
    ''' the ErrorInfo it is given, naming the caller it is told.
    ''' </summary>
    Public Class DBAccessor

        ''' <summary>
        ''' On demand is the only mode here.
        ''' </summary>
        Public Enum ConnectionMode
            ConnectOnDemand
        End Enum

        ''' <summary>
        ''' Set once by the constructor. Connect reads the connect string from it, and Run reads the
        ''' name.
        ''' </summary>
        Private mzDbInfo As DbInfo
        ''' <summary>
        ''' Opened by Connect. Every command and transaction call needs it, so it must run first;
        ''' otherwise they throw and Run records the failure.
        ''' </summary>
        Private mzConnection As IDbConnection
        ''' <summary>
        ''' Set by StartTransaction and reset to Nothing by CommitTransaction and
        ''' RollbackTransaction. NewCommand attaches it to every command, so Nothing means the
        ''' command runs outside a transaction.
        ''' </summary>
        Private mzTransaction As IDbTransaction

        ''' <summary>
        ''' Only the database info is kept. Nothing is opened until Connect.
        ''' </summary>
        Public Sub New(ByVal rzDbInfo As DbInfo, ByVal reConnectionMode As ConnectionMode)
            mzDbInfo = rzDbInfo
        End Sub

        ''' <summary>
        ''' Runs one step. A failure is recorded, naming the caller, unless the call is quiet; either
        ''' way its code is returned.
        ''' </summary>
        Private Function Run(ByVal rzStep As Action, ByVal rblnQuiet As Boolean, ByVal rstrCaller As String, ByRef rzErr As ErrorInfo) As Integer
            ' Any exception from the step is caught here, so no failure of a database call reaches
            ' the caller as an exception.
            Try
                rzStep()
                Return 0
            Catch lexcException As Exception
                ' A quiet failure records nothing and gives 8.
                If rblnQuiet Then Return 8
                ' CDB001E ends in E, so AddError returns 8, the same code as a quiet failure.
                Return rzErr.AddError(New CimeraError("CDB001E", "Database " & mzDbInfo.Name & " failed in " & rstrCaller & ": " & lexcException.Message))
            End Try
        End Function

        Public Function Connect(ByRef rzErr As ErrorInfo) As Integer
            ' JetConnection.Open opens the connection with the connect string. On failure
            ' mzConnection stays as it was.
            Return Run(Sub() mzConnection = UI.JetConnection.Open(mzDbInfo.ConnectString), False, "DBAccessor::Connect", rzErr)
        End Function

        Public Function Disconnect(ByRef rzErr As ErrorInfo) As Integer
            ' Without an earlier Connect, mzConnection is Nothing, and the resulting exception is
            ' recorded as CDB001E.
            Return Run(Sub() mzConnection.Close(), False, "DBAccessor::Disconnect", rzErr)
        End Function

        Public Function StartTransaction(ByRef rzErr As ErrorInfo) As Integer
            Return Run(Sub() mzTransaction = mzConnection.BeginTransaction(), False, "DBAccessor::StartTransaction", rzErr)
        End Function

        Public Function CommitTransaction(ByRef rzErr As ErrorInfo) As Integer
            ' Commit comes before the reset, so a failed commit leaves mzTransaction set.
            Return Run(Sub()
                           mzTransaction.Commit()
                           mzTransaction = Nothing
                       End Sub, False, "DBAccessor::CommitTransaction", rzErr)
        End Function

        Public Function RollbackTransaction(ByRef rzErr As ErrorInfo) As Integer
            ' As in CommitTransaction, the reset only happens once the rollback succeeds.
            Return Run(Sub()
                           mzTransaction.Rollback()
                           mzTransaction = Nothing
                       End Sub, False, "DBAccessor::RollbackTransaction", rzErr)
        End Function

        ''' <summary>
        ''' Every command takes the current transaction, so commands run between StartTransaction
        ''' and CommitTransaction or RollbackTransaction belong to it.
        ''' </summary>
        Private Function NewCommand(ByVal rstrCommand As String) As IDbCommand
            Dim lzCommand As IDbCommand = mzConnection.CreateCommand()
            lzCommand.CommandText = rstrCommand
            lzCommand.Transaction = mzTransaction
            Return lzCommand
        End Function

        ''' <summary>
        ''' The quiet flag and the caller's name go straight to Run.
        ''' </summary>
        Public Function ExecuteCommand(ByVal rstrCommand As String, ByVal rblnQuiet As Boolean, ByVal rstrCaller As String, ByRef rzErr As ErrorInfo) As Integer
            Return Run(Sub() NewCommand(rstrCommand).ExecuteNonQuery(), rblnQuiet, rstrCaller, rzErr)
        End Function

        ''' <summary>
        ''' A lambda cannot assign a ByRef parameter, so the reader is caught in a local and copied
        ''' out. On failure it stays Nothing. The accessor keeps no reference to it, so the caller
        ''' reads it and closes it.
        ''' </summary>
        Public Function ExecuteQuery(ByVal rstrCommand As String, ByRef rrdrReader As IDataReader, ByVal rblnQuiet As Boolean, ByVal rstrCaller As String, ByRef rzErr As ErrorInfo) As Integer
            Dim lrdrReader As IDataReader = Nothing
            Dim lintRC As Integer = Run(Sub() lrdrReader = NewCommand(rstrCommand).ExecuteReader(), rblnQuiet, rstrCaller, rzErr)
            rrdrReader = lrdrReader
            Return lintRC
        End Function

    End Class

End Namespace

' Runs SQL scripts and batches of parameterized rows against a database through ADO.NET. It
' reports each outcome through the shared DbLastExecuteStatus instead of throwing. Every public
' entry point goes through DbExecute, which checks the input, adds a connect-timeout key and gets
' a connection: the cached one, one from a provider factory, or a type chosen from the
' connection-string prefix. It then parses the script into commands, opens the connection
' (retrying at most once per key after removing an encryption or certificate key) and runs
' everything in one optional ReadCommitted transaction. ProcessException and GetExecuteStatus turn
' provider exceptions into DbExecuteStatus values; only those classed as unhandled are rethrown.
' The DbDataReader* routines are ready-made processors that store a result set in the ByRef
' context. All state lives in Shared fields, so every call shares the last status, the cached
' connection and the trace stopwatch.
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

'---------------------------------------------------------------------------
''' <exclude />
''' <summary>
''' Класс для обращения к базе данных, путем выполнения команд с помощью
''' ADO.NET. Все вызовы БД выполняются через классы Command, Connection,
''' DataReader и Transaction.
''' </summary>
Public NotInheritable Class DbSqlConnect

    ' *do not localize*
    Friend Shared Property TraceSQL As New BooleanSwitch("TraceSQL", "Trace SQL commands")

    ''' <summary>
    ''' One stopwatch shared by every call; it is restarted before each timed step (connection open,
    ''' a command list, one batch command) and stopped in a Finally, and only when TraceSQL is
    ''' enabled.
    ''' </summary>
    Private Shared TraceStopWatch As New Stopwatch

    ''' <summary>
    ''' Путь к исполняемому файлу.
    ''' </summary>
    Public Shared Property ExecutablePath As String


    ''' <summary>
    ''' Таймаут подключения к базе данных.
    ''' </summary>
    Public Shared Property ConnectionTimeout As Integer = -1

    ''' <summary>
    ''' -1 leaves the provider's default command timeout; any other value is applied in DbExecute
    ''' only when the server reports IsCommandTimeoutSupported.
    ''' </summary>
    Public Shared Property CommandTimeout As Integer = -1

    ''' <summary>
    ''' When True, DbExecute wraps all commands in one ReadCommitted transaction and the first
    ''' failing command rolls everything back; when False, ExecuteCommands passes command errors to
    ''' the info-message handler and goes on with the next command.
    ''' </summary>
    Public Shared Property UseTransaction As Boolean = True

    ''' <summary>
    ''' Backing field for KeepConnectionOpened; while True, DbExecute leaves its connection open and
    ''' AddSharedConnection caches it for reuse.
    ''' </summary>
    Private Shared _KeepConnectionOpened As Boolean = False


    ''' <summary>
    ''' The single cached connection; AddSharedConnection closes and disposes any previous one
    ''' before storing a new one, so at most one is kept.
    ''' </summary>
    Private Shared SharedConnection As DbConnection = Nothing

    ''' <summary>
    ''' Together with SharedConnectionString, the key GetSharedConnection matches before it hands
    ''' back SharedConnection.
    ''' </summary>
    Private Shared SharedConnectionProvider As DbProvider = Nothing

    ''' <summary>
    ''' Stored after environment-variable expansion and timeout appending, so a later call matches
    ''' only if it produces the same final string.
    ''' </summary>
    Private Shared SharedConnectionString As String = Nothing

    ''' <summary>
    ''' Written by DbExecute once the empty-input checks pass, and read by TestConnection to skip a
    ''' repeat test of the same string.
    ''' </summary>
    Private Shared _LastConnectionString As String

    '---------------------------------------------------------------------------
    Private Shared CurrentConnection As DbConnection = Nothing

    '---------------------------------------------------------------------------
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs a query and passes each result-set reader to processor together with context.
    ''' Encryption starts off and certificate trust on, so OpenConnection can at most remove a
    ''' TrustServerCertificate key. Returns True when the last status is Ok, which includes an empty
    ''' query, where processor is never called.
    ''' </summary>
    Public Shared Function DbExecuteReader(Of T)(ByVal provider As DbProvider, ByVal connectionString As String,
                                                 ByVal query As String, ByVal processor As DbDataReaderProcessor(Of T),
                                                 ByRef context As T) As Boolean

        Dim encrypt = False
        Dim trustServerCertificate = True
        DbExecute(provider, connectionString, query, processor, context, Nothing, Nothing, encrypt,
                  trustServerCertificate)
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    '---------------------------------------------------------------------------
    Public Shared Function DbExecuteNonQuery(ByVal provider As DbProvider, ByVal connectionString As String,
                                             ByVal query As String) As Boolean
        ' Same as the overload below with no info-message handler.
        Return DbExecuteNonQuery(provider, connectionString, query, Nothing)
    End Function

    '---------------------------------------------------------------------------
    Public Shared Function DbExecuteNonQuery(ByVal provider As DbProvider, ByVal connectionString As String,
                                             ByVal query As String,
                                             ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) As Boolean

        ' No reader processor is passed, so ExecuteCommands still runs any result-returning
        ' statements but discards their readers.
        Dim encrypt = False
        Dim trustServerCertificate = True
        Dim context As Object = Nothing
        DbExecute(Of Object)(provider, connectionString, query, Nothing, context, Nothing, infoMessageHandler,
                             encrypt, trustServerCertificate)
        ' False covers every failure that DbExecute turned into a status; only failures
        ' ProcessException classes as UnhandledException reach the caller as exceptions.
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    '---------------------------------------------------------------------------
    Public Shared Function DbExecuteBatchCommands(ByVal provider As DbProvider, ByVal connectionString As String,
                                                  ByVal batchCommands As IList(Of DbBatchCommand)) As Boolean
        ' The query is Nothing, so DbExecute takes the batch path: it runs the first batch
        ' command's server QueryPreamble as a script, then every batch command row by row, all in
        ' the same transaction.
        Dim encrypt = False
        Dim trustServerCertificate = True
        Dim context As Object = Nothing
        DbExecute(Of Object)(provider, connectionString, Nothing, Nothing, context, batchCommands, Nothing,
                             encrypt, trustServerCertificate)
        Return DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
    End Function

    '---------------------------------------------------------------------------
    Friend Shared Property KeepConnectionOpened As Boolean
        Get
            ' Read by AddSharedConnection and by the Finally in DbExecute that decides whether to
            ' close the connection.
            Return _KeepConnectionOpened
        End Get
        Set(ByVal value As Boolean)
            _KeepConnectionOpened = value
            ' Turning the flag off releases the cached connection at once, so no connection stays
            ' open after the mode ends.
            If Not value Then CloseSharedConnection()
        End Set
    End Property

    '---------------------------------------------------------------------------
    Private Shared Sub CloseSharedConnection()
        ' Closes only when not already closed, then disposes and clears the field so
        ' GetSharedConnection returns Nothing afterwards.
        If SharedConnection IsNot Nothing Then
            If SharedConnection.State <> ConnectionState.Closed Then SharedConnection.Close()
            SharedConnection.Dispose()
            SharedConnection = Nothing
        End If
    End Sub

    '---------------------------------------------------------------------------
    Private Shared Sub AddSharedConnection(ByVal connection As DbConnection, ByVal provider As DbProvider, ByVal connectionString As String)
        ' Caching happens only in keep-open mode. The new connection replaces the old one, and the
        ' old one is closed first so it is not left open without any reference to it.
        If KeepConnectionOpened Then
            CloseSharedConnection()
            SharedConnection = connection
            SharedConnectionProvider = provider
            SharedConnectionString = connectionString
        End If
    End Sub

    '---------------------------------------------------------------------------
    Private Shared Function GetSharedConnection(ByVal provider As DbProvider, ByVal connectionString As String) _
        As DbConnection

        ' The connection is reused only when both the provider and the exact (already expanded)
        ' connection string match. String.Equals here is ordinal and case-sensitive, so "Server=A"
        ' and "server=A" produce separate connections.
        If SharedConnection IsNot Nothing AndAlso DbProvider.Equals(SharedConnectionProvider, provider) AndAlso
           String.Equals(SharedConnectionString, connectionString) Then
            Return SharedConnection
        Else
            Return Nothing
        End If
    End Function

    '---------------------------------------------------------------------------
    Private Shared Function GetFactory(ByVal provider As DbProvider) As DbProviderFactory
        Try
            ' Looks up the factory registered under the provider's invariant name; an unregistered
            ' name usually raises ArgumentException, which is handled below.
            Return DbProviderFactories.GetFactory(provider.ProviderName)
        Catch ex As DbException
            ' Expected lookup failures are recorded as the message; the status is then set to
            ' UnknownProviderName and Nothing is returned, so CreateDbConnection falls back to
            ' choosing a type from the string prefix.
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As ArgumentException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As Exception
            ' Any other exception is shown in a message box and then rethrown unchanged to the
            ' caller.
            MsgBox(ex.GetType.ToString & ":" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Throw
        End Try
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnknownProviderName
        Return Nothing
    End Function

    '---------------------------------------------------------------------------
    Private Shared Function CreateDbConnectionByFactory(ByVal provider As DbProvider, ByVal connectionString As String) _
        As DbConnection

        Dim factory = GetFactory(provider)
        If factory Is Nothing Then
            Return Nothing
        End If

        Dim connection As DbConnection = Nothing

        Try
            ' The connection is created and cached before it is opened; OpenConnection may still
            ' rewrite its ConnectionString on a retry.
            connection = factory.CreateConnection()
            connection.ConnectionString = connectionString
            AddSharedConnection(connection, provider, connectionString)
            Return connection
        Catch ex As DbException
            ' A rejected connection string (often ArgumentException from the ConnectionString
            ' setter) is recorded; the code after the Try disposes the half-built connection and
            ' sets BadConnectionString.
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As ArgumentException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As Exception
            MsgBox(ex.GetType.ToString & ":" & vbNewLine & ex.Message, MsgBoxStyle.Critical)
            Throw
        End Try

        If connection IsNot Nothing Then
            connection.Dispose()
            connection = Nothing
        End If
        ' Reached only after a DbException or ArgumentException; CreateDbConnection then still
        ' tries its prefix-based fallback with the same string.
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.BadConnectionString
        Return Nothing
    End Function

    '---------------------------------------------------------------------------
    Public Shared Function ExpandConnectionString(ByVal connectionString As String) As String

        ' Replaces only the first %NAME% pair with the environment variable's value. For example,
        ' "Data Source=%DBHOST%;" with DBHOST=srv1 has '%' at 12 and 19, so the name is
        ' Substring(13, 6) = "DBHOST"; Remove(12, 8) then Insert gives "Data Source=srv1;". A lone
        ' '%', an unset variable or an empty value returns the input unchanged.
        If String.IsNullOrEmpty(connectionString) Then Return connectionString
        Dim startIndex = connectionString.IndexOf("%"c)
        If startIndex < 0 Then Return connectionString
        Dim endIndex = connectionString.IndexOf("%"c, startIndex + 1)
        If endIndex < 0 Then Return connectionString
        Dim variableName = connectionString.Substring(startIndex + 1, endIndex - startIndex - 1)
        Dim variableValue = Environment.GetEnvironmentVariable(variableName)
        If String.IsNullOrEmpty(variableValue) Then Return connectionString
        ' Remove length is endIndex - startIndex + 1 so both '%' signs go along with the name.
        Return connectionString.Remove(startIndex, endIndex - startIndex + 1).Insert(startIndex, variableValue)
    End Function

    '---------------------------------------------------------------------------
    Private Shared Function CreateDbConnection(ByVal provider As DbProvider, ByVal connectionString As String) _
        As DbConnection

        ' Expansion happens before the cache lookup, so the cache key is the expanded string.
        connectionString = ExpandConnectionString(connectionString)

        ' A cached open connection wins over creating a new one, which is what lets keep-open mode
        ' reuse a single session across calls.
        Dim connection = GetSharedConnection(provider, connectionString)
        If connection IsNot Nothing Then
            Return connection
        End If

        ' A registered provider factory is tried next; on failure it has already set LastStatus to
        ' UnknownProviderName or BadConnectionString.
        connection = CreateDbConnectionByFactory(provider, connectionString)
        If connection IsNot Nothing Then
            Return connection
        End If

        Try
            ' Fallback when no factory worked: "Provider=..." strings get OLE DB, "Driver=..." or
            ' "DSN=..." get ODBC, and only a SqlServer server type gets SqlClient. Anything else
            ' returns Nothing and keeps the status the factory step set, so DbExecute stops
            ' without running anything.
            If connectionString.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
                connection = New System.Data.OleDb.OleDbConnection(connectionString)
            ElseIf connectionString.StartsWith("Driver=", StringComparison.OrdinalIgnoreCase) Then
                connection = New System.Data.Odbc.OdbcConnection(connectionString)
            ElseIf connectionString.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then
                connection = New System.Data.Odbc.OdbcConnection(connectionString)
            ElseIf provider.Server.ServerType = DbServerType.SqlServer Then
                connection = New System.Data.SqlClient.SqlConnection(connectionString)
            Else
                Return Nothing
            End If
            ' Success here overwrites the failure status the factory step may have left.
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
            DbLastExecuteStatus.LastMessage = "OK"
            AddSharedConnection(connection, provider, connectionString)
            Return connection
        Catch ex As DbException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As ArgumentException
            DbLastExecuteStatus.LastMessage = ex.Message
        Catch ex As IOException
            ' Constructor failures of the fallback types are recorded the same way and end in
            ' BadConnectionString after disposal below.
            DbLastExecuteStatus.LastMessage = ex.Message
        End Try

        If connection IsNot Nothing Then
            connection.Dispose()
            connection = Nothing
        End If
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.BadConnectionString
        Return Nothing
    End Function

    '---------------------------------------------------------------------------
    Private Shared Function OpenConnection(ByVal provider As DbProvider, ByVal connection As DbConnection,
                                           ByRef encrypt As Boolean,
                                           ByRef trustServerCertificate As Boolean) As Boolean

        ' Retries until the connection is open. Each retry happens only after a connection-string
        ' correction, and each correction clears its ByRef flag, so there are at most three
        ' attempts. The cleared flags reach the caller.
        Do While connection.State <> ConnectionState.Open
            Try
                ' Times only the Open call; the Finally stops the stopwatch even when Open throws.
                If TraceSQL.Enabled Then TraceStopWatch.Restart()
                Try
                    connection.Open()
                Finally
                    If TraceSQL.Enabled Then TraceStopWatch.Stop()
                End Try
                Return True
            Catch ex As Exception
                ' IsConnectionOpening = True makes unmatched provider codes map to
                ' BadConnectionString instead of SqlError.
                ProcessException(ex, provider, True)
                ' If the server rejected encryption and the caller allowed a retry, the encryption
                ' key is removed from the connection string and Open is tried again.
                If DbLastExecuteStatus.LastStatus = DbExecuteStatus.EncryptionNotSupported Then
                    If encrypt AndAlso CorrectConnectionEncrypt(connection) Then
                        encrypt = False
                        Continue Do
                    End If
                End If
                ' The certificate case works like the encryption case and is also allowed at most
                ' once per call.
                If DbLastExecuteStatus.LastStatus = DbExecuteStatus.CertificateNotTrusted Then
                    If trustServerCertificate AndAlso CorrectConnectionCertificate(connection) Then
                        trustServerCertificate = False
                        Continue Do
                    End If
                End If
                ' Exceptions ProcessException could not classify go to DbExecute, whose outer
                ' Catch sees the UnhandledException status, skips reprocessing and rethrows.
                If DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnhandledException Then Throw
                ' Any other failure has already been written to DbLastExecuteStatus, so DbExecute
                ' can just exit.
                Return False
            End Try
        Loop
        Return True
    End Function

    '---------------------------------------------------------------------------
    Private Shared Function CorrectConnectionEncrypt(ByVal connection As DbConnection) As Boolean
        ' Matching is ordinal and case-sensitive and needs the leading ';', and IndexOf must be
        ' above 0, so a key written first in the string is never found. For example,
        ' "Server=x;Encrypt=True" becomes "Server=x". Only the first matching pattern is removed,
        ' but every occurrence of it.
        Dim searchStrings() = {";Encrypt=True", ";Encrypt=Yes", ";SSCE:Encrypt Database=True",
                               ";Encrypt Database=True"}
        For Each searchString In searchStrings
            If connection.ConnectionString.IndexOf(searchString, StringComparison.Ordinal) > 0 Then
                connection.ConnectionString = connection.ConnectionString.Replace(searchString, "")
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function CorrectConnectionCertificate(ByVal connection As DbConnection) As Boolean
        ' Works like CorrectConnectionEncrypt with its own pattern list; True means the string
        ' changed and OpenConnection should retry.
        Dim searchStrings() = {";TrustServerCertificate=True", ";Encrypt=Yes", ";SSCE:Encrypt Database=True"}
        For Each searchString In searchStrings
            If connection.ConnectionString.IndexOf(searchString, StringComparison.Ordinal) > 0 Then
                connection.ConnectionString = connection.ConnectionString.Replace(searchString, "")
                Return True
            End If
        Next
        Return False
    End Function

    Friend Shared Function TestConnection _
        (ByVal provider As DbProvider, ByVal dbConnectionString As String, ByRef encrypt As Boolean,
         ByRef trustServerCertificate As Boolean, ByVal force As Boolean, ByVal newConnectionTimeout As Integer,
         ByVal query As String) _
        As DbExecuteStatus

        ' With the same string as the previous DbExecute call and force off, the cached status is
        ' returned without connecting. An empty query never updates _LastConnectionString, so
        ' tests with an empty query never hit this shortcut.
        If dbConnectionString = _LastConnectionString And Not force Then
            Return DbLastExecuteStatus.LastStatus
        End If

        ' The connection timeout is swapped for this test only; the Finally restores it even when
        ' DbExecute rethrows. Passing -1 keeps the current value.
        Dim oldConnectionTimeout = ConnectionTimeout
        If newConnectionTimeout <> -1 Then ConnectionTimeout = newConnectionTimeout
        Dim context As Object = Nothing
        Try
            ' encrypt and trustServerCertificate are passed ByRef all the way to OpenConnection,
            ' so the caller learns whether a key had to be removed for the connection to succeed.
            DbExecute(Of Object)(provider, dbConnectionString, query, Nothing, context, Nothing, Nothing, encrypt,
                                 trustServerCertificate)
        Finally
            ConnectionTimeout = oldConnectionTimeout
        End Try

        Return DbLastExecuteStatus.LastStatus
    End Function

    '---------------------------------------------------------------------------
    Friend Shared Sub DbExecute(Of T)(ByVal provider As DbProvider, ByVal dbConnectionString As String,
                                      ByVal query As String,
                                      ByVal processor As DbDataReaderProcessor(Of T), ByRef context As T,
                                      ByVal batchCommands As IList(Of DbBatchCommand),
                                      ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs),
                                      ByRef encrypt As Boolean, ByRef trustServerCertificate As Boolean)

        ' Nothing and "" are both rejected before any connection is created.
        If String.IsNullOrEmpty(dbConnectionString) Then
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.EmptyConnectionString
            DbLastExecuteStatus.LastMessage = "Empty Connection String"
            Exit Sub
        End If

        ' With no script and no batch there is nothing to run. The status is Ok with the message
        ' "Empty Query", no connection is created and _LastConnectionString is not updated.
        If String.IsNullOrEmpty(query) Then
            If batchCommands Is Nothing OrElse batchCommands.Count = 0 Then
                DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
                DbLastExecuteStatus.LastMessage = "Empty Query"
                Exit Sub
            End If
        End If

        ' The status is reset here so a failure left over from an earlier call cannot be reported
        ' for this one.
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.Ok
        DbLastExecuteStatus.LastMessage = "OK"

        ' The unmodified input is stored before the timeout key is added below, so TestConnection
        ' compares against what callers pass in.
        _LastConnectionString = dbConnectionString

        ' The timeout key is added only when a timeout is set and "Connection Timeout=" is not
        ' already present (checked case-insensitively). For example, SqlServerNet with
        ' ConnectionTimeout 15 turns "Server=x" into "Server=x;Connection Timeout=15". The OLE DB
        ' branches use the key "Connect Timeout" instead.
        If ConnectionTimeout > -1 AndAlso (dbConnectionString.IndexOf("Connection Timeout=",
                                                                      StringComparison.OrdinalIgnoreCase) < 0) Then
            Select Case provider.ProviderType
                Case DbProviderType.SqlServerNet
                    dbConnectionString = String.Format(CultureInfo.InvariantCulture, "{0};Connection Timeout={1}",
                                                       dbConnectionString, ConnectionTimeout)
                Case DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb10, DbProviderType.SqlServerOleDb11, DbProviderType.DB2OleDbMS
                    dbConnectionString = String.Format(CultureInfo.InvariantCulture, "{0};Connect Timeout={1}",
                                                       dbConnectionString, ConnectionTimeout)
                Case DbProviderType.DB2OleDb
                    ' OLE DB поставщик для DB2 не поддерживает таймаут подключения
                Case DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS
                    dbConnectionString = String.Format(CultureInfo.InvariantCulture, "{0};Connection Timeout={1}",
                                                       dbConnectionString, ConnectionTimeout)
                ' Other provider types get no key; ODBC connections get the timeout on the
                ' connection object below.
                Case Else
            End Select
        End If

        Try
            Try
                ' Kept in a Shared field, so the Finally below and nested helpers all work on the
                ' same connection.
                CurrentConnection = CreateDbConnection(provider, dbConnectionString)
                If CurrentConnection Is Nothing Then
                    Exit Sub
                End If

                ' Set only while the connection is still closed; a reused open connection keeps
                ' its existing timeout.
                If CurrentConnection.State <> ConnectionState.Open AndAlso ConnectionTimeout > -1 AndAlso
                    TypeOf CurrentConnection Is System.Data.Odbc.OdbcConnection Then
                    DirectCast(CurrentConnection, System.Data.Odbc.OdbcConnection).ConnectionTimeout = ConnectionTimeout
                End If

                ' Set InfoMessage Event
                Dim myInfoMessageHandler As DbInfoMessageHandler = Nothing
                ' The wrapper returned here is also how ExecuteCommands reports internal script
                ' commands and ignored errors back to the caller's handler.
                If infoMessageHandler IsNot Nothing Then myInfoMessageHandler =
                    DbInfoMessageHandler.AddInfoMessageHandler(CurrentConnection, infoMessageHandler)

                Dim command = CurrentConnection.CreateCommand

                Try
                    command.Connection = CurrentConnection
                    command.CommandType = CommandType.Text

                    ' The command timeout is set only when configured and when the server type
                    ' supports it.
                    If CommandTimeout <> -1 AndAlso provider.Server.IsCommandTimeoutSupported Then
                        command.CommandTimeout = CommandTimeout
                    End If

                    Dim executeCommandList As IList(Of DbExecuteCommand) = Nothing

                    ' The script is split into commands before the connection is opened, using an
                    ' Oracle-specific parser or the standard one driven by the server's batch
                    ' terminator and print command. If nothing runnable remains, the sub exits
                    ' with status Ok and the Finally closes the connection.
                    If Not String.IsNullOrEmpty(query) Then

                        Dim server = provider.Server
                        Select Case server.ServerType
                            Case DbServerType.Oracle
                                executeCommandList = DbSqlScriptParser.ParseOracleScriptToCommands(query)
                            Case Else
                                executeCommandList = DbSqlScriptParser.ParseStandardScriptToCommands(query,
                                                       server.ScriptBatchTerminator,
                                                       server.ScriptPrintCommand)
                        End Select
                        server = Nothing

                        ' все команды в скрипте удалены - выход
                        If executeCommandList Is Nothing OrElse executeCommandList.Count = 0 Then
                            Exit Sub
                        End If

                    ElseIf batchCommands IsNot Nothing AndAlso batchCommands.Count > 0 Then

                        ' пакет команд - парсим Preamble
                        Dim server = provider.Server
                        ' For a batch, the first batch command's server QueryPreamble is parsed
                        ' with the provider's own terminator rules and later runs before the batch
                        ' rows.
                        Select Case server.ServerType
                            Case DbServerType.Oracle
                                executeCommandList =
                                    DbSqlScriptParser.ParseOracleScriptToCommands(batchCommands(0).Server.QueryPreamble)
                            Case Else
                                executeCommandList =
                                    DbSqlScriptParser.ParseStandardScriptToCommands(batchCommands(0).Server.QueryPreamble,
                                                                                    server.ScriptBatchTerminator,
                                                                                    server.ScriptPrintCommand)
                        End Select
                        server = Nothing

                    End If

                    ' Opening waits until after parsing, so a script that parses to nothing never
                    ' opens a connection. A False result means the status already describes the
                    ' failure.
                    If Not OpenConnection(provider, CurrentConnection, encrypt, trustServerCertificate) Then
                        Exit Sub
                    End If

                    Dim transaction As DbTransaction = Nothing

                    Try
                        ' The command is bound to the transaction because providers reject
                        ' commands on a connection with a pending transaction unless they are
                        ' enlisted in it.
                        If UseTransaction Then
                            transaction = CurrentConnection.BeginTransaction(IsolationLevel.ReadCommitted)
                            command.Transaction = transaction
                        End If

                        ' The script or preamble commands run first, then the batch rows, all
                        ' inside the same transaction.
                        If executeCommandList IsNot Nothing Then ExecuteCommands(provider, command, executeCommandList,
                                                                                 processor,
                                                                                 context, myInfoMessageHandler)

                        ' Runs whenever a batch list was passed, even alongside a script, though
                        ' the public entry points pass only one of the two.
                        If batchCommands IsNot Nothing Then ExecuteBatchCommands(provider, command, batchCommands)

                        ' The commit happens only after every command succeeded, so a script is
                        ' applied all at once or not at all.
                        If transaction IsNot Nothing Then transaction.Commit()

                    Catch ex As Exception
                        ' Any failure (including one from Commit) rolls back before the exception
                        ' goes on to the outer handler for translation.
                        If transaction IsNot Nothing Then transaction.Rollback()
                        Throw

                    Finally
                        If transaction IsNot Nothing Then transaction.Dispose()
                    End Try

                Catch ex As Exception
                    ' Rethrown unchanged so the outer Catch turns it into a status; the Finally
                    ' still disposes the command.
                    Throw

                Finally
                    ' The command is always disposed, even when parsing or opening exits early.
                    If command IsNot Nothing Then command.Dispose()
                End Try

            Finally
                ' The connection is closed unless keep-open mode is on, in which case the cached
                ' connection stays open for the next call with the same key.
                If CurrentConnection IsNot Nothing AndAlso Not KeepConnectionOpened AndAlso
                    CurrentConnection.State <> ConnectionState.Closed Then CurrentConnection.Close()
            End Try

        Catch ex As Exception
            ' Skips a second translation when OpenConnection already set UnhandledException and
            ' rethrew.
            If DbLastExecuteStatus.LastStatus <> DbExecuteStatus.UnhandledException Then
                ProcessException(ex, provider, False)
            End If
            ' Only unclassified exceptions reach the caller; every mapped failure is swallowed and
            ' reported through DbLastExecuteStatus.
            If DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnhandledException Then Throw
        End Try
    End Sub

    '---------------------------------------------------------------------------
    Private Shared Sub ExecuteBatchCommands(ByVal provider As DbProvider,
                                            ByVal command As DbCommand, ByVal batchCommands As IList(Of DbBatchCommand))

        ' Nothing or an empty list is a no-op.
        If batchCommands Is Nothing OrElse batchCommands.Count = 0 Then Exit Sub

        ' Each batch command first configures the shared command (text and parameters), then each
        ' of its rows is bound and run with ExecuteNonQuery. For example, a command with RowCount
        ' 3 runs three times with rows 0, 1 and 2.
        For Each batchCommand In batchCommands
            batchCommand.PrepareCommand(command)

            ' Times one whole batch command across all its rows.
            If TraceSQL.Enabled Then TraceStopWatch.Restart()
            Try
                For i = 0 To batchCommand.RowCount - 1
                    batchCommand.SetValues(command, i)
                    command.ExecuteNonQuery()
                Next
            Finally
                If TraceSQL.Enabled Then TraceStopWatch.Stop()
            End Try
        Next
    End Sub

    '---------------------------------------------------------------------------
    Private Shared Sub ExecuteCommands(Of T) _
        (ByVal provider As DbProvider, ByVal command As DbCommand, ByVal commands As IList(Of DbExecuteCommand),
         ByVal processor As DbDataReaderProcessor(Of T),
         ByRef context As T, ByVal myInfoMessageHandler As DbInfoMessageHandler)

        ' Nothing or an empty list is a no-op; otherwise the stopwatch covers the whole list.
        If commands Is Nothing OrElse commands.Count = 0 Then Exit Sub

        Dim elapsedMilliseconds As Long = 0

        If TraceSQL.Enabled Then TraceStopWatch.Restart()
        Try

            For i As Integer = 0 To commands.Count - 1
                ' Internal commands such as batch separators are never sent to the server; their
                ' text only goes to the info-message handler when there is one.
                If commands(i).IsInternal Then
                    ' внутреняя команда, например, GO в Sql Server или / в Oracle
                    If myInfoMessageHandler IsNot Nothing Then
                        myInfoMessageHandler.InternalInfoMessageHandler(commands(i).CommandText)
                    End If
                    Continue For
                End If

                ' One DbCommand is reused for every statement: only its text changes, and
                ' parameters are reset per statement on Oracle.
                command.CommandText = commands(i).CommandText

                ' For an Oracle server type, every statement goes through PrepareOracleCommand,
                ' which rebuilds the parameter list from the statement text.
                Select Case provider.Server.ServerType
                    Case DbServerType.Oracle
                        ' чистим параметры Out, иначе будут проблемы
                        PrepareOracleCommand(command)
                End Select

                ' Never read after assignment; ExecuteNonQuery's count is only stored here.
                Dim rowsAffected As Object = -1
                Try
                    ' Statements flagged non-query use ExecuteNonQuery. Without a processor, the
                    ' others are still run through a reader that is opened and disposed at once,
                    ' so their side effects happen but their rows are discarded. Otherwise the
                    ' processor gets the open reader and the ByRef context.
                    If commands(i).IsNonQuery Then
                        rowsAffected = command.ExecuteNonQuery
                    ElseIf processor Is Nothing Then
                        Using reader = command.ExecuteReader()
                        End Using
                    Else
                        Using reader = command.ExecuteReader()
                            processor(reader, context)
                        End Using
                    End If
                Catch ex As Exception
                    ' Without a transaction, a failed statement is reported as an info message (or
                    ' silently dropped when no handler exists) and execution goes on. With a
                    ' transaction, only failures of statements made only of "--" comment lines are
                    ' ignored; any other failure stops the script.
                    If Not UseTransaction Then
                        ' нет транзакции - игнорируем ошибки
                        If myInfoMessageHandler IsNot Nothing Then
                            myInfoMessageHandler.InternalInfoMessageHandler(ex.Message)
                        End If
                    ElseIf IsCommentOnlyCommand(commands(i).CommandText) Then
                        ' команда всего лишь комментарий - игнорируем ошибку
                    Else
                        ' транзакция в процессе - ошибка прерывает выполнение
                        Throw
                    End If
                End Try

                ' Never read afterwards; it only samples the running stopwatch after each
                ' statement.
                If TraceSQL.Enabled Then elapsedMilliseconds = TraceStopWatch.ElapsedMilliseconds

            Next

        Finally
            If TraceSQL.Enabled Then TraceStopWatch.Stop()
        End Try

    End Sub

    '---------------------------------------------------------------------------
    Friend Shared Sub PrepareOracleCommand(ByVal command As DbCommand)

        ' Parameters are cleared even for statements that do not start with BEGIN, so nothing
        ' carries over from the previous statement on the shared command.
        If command Is Nothing Then Exit Sub

        command.Parameters.Clear()

        ' Only anonymous blocks starting with BEGIN (case-insensitive) get an output parameter,
        ' named after the first ':' token in the text.
        If Not command.CommandText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) Then Exit Sub

        Dim outParameterName = GetOracleOutParameter(command.CommandText)

        If String.IsNullOrEmpty(outParameterName) Then Exit Sub

        Dim outParameter = command.CreateParameter()
        outParameter.ParameterName = outParameterName
        outParameter.Direction = ParameterDirection.Output
        ' The parameter is added as a generic Object output whose provider-specific type is set by
        ' late binding below.
        outParameter.DbType = DbType.Object

        Try
            ' OracleDbType.RefCursor
            CallByName(outParameter, "OracleDbType", CallType.Set, 121)
        Catch ex As Exception
        End Try

        ' The parameter is added even when the late-bound type setting failed, since that
        ' exception is caught and ignored.
        command.Parameters.Add(outParameter)
    End Sub

    '---------------------------------------------------------------------------
    Private Shared Function GetOracleOutParameter(ByVal commandText As String) As String
        ' Returns the first ':' token, including the colon, up to the first ')', space or ';'. For
        ' example, "BEGIN open_cur(:cur); END;" gives ":cur); END;" after the colon search, then
        ' ')' at index 4 cuts it to ":cur". With no terminator, the rest of the text is returned.
        If String.IsNullOrEmpty(commandText) Then Return Nothing
        Dim index = commandText.IndexOf(":"c)
        If index < 0 Then Return Nothing

        Dim parameterName = commandText.Substring(index)

        index = parameterName.IndexOfAny(New Char() {")"c, " "c, ";"c})
        ' A terminator at index 0 is impossible because the substring starts with ':', so index >
        ' 0 only excludes the not-found case.
        If index > 0 Then parameterName = parameterName.Substring(0, index)

        Return parameterName
    End Function

    '---------------------------------------------------------------------------
    Private Shared Function IsCommentOnlyCommand(ByVal commandText As String) As Boolean
        ' Splits on CR and LF, dropping empty pieces, and needs every remaining line to start with
        ' "--". A line with leading spaces before "--" fails the test. Text with no non-empty
        ' lines counts as comment-only.
        For Each line In commandText.Split(New Char() {ControlChars.Cr, ControlChars.Lf},
                                           StringSplitOptions.RemoveEmptyEntries)
            If Not line.StartsWith("--", StringComparison.Ordinal) Then Return False
        Next
        Return True
    End Function


    Private Shared Sub ProcessException(ByVal ex As Exception, ByVal provider As DbProvider,
                                        ByVal IsConnectionOpening As Boolean)

        ' Defaults for every exception: its message and GeneralError. The branches below only
        ' refine the status, and the ODBC branch also the message.
        DbLastExecuteStatus.LastMessage = ex.Message
        DbLastExecuteStatus.LastStatus = DbExecuteStatus.GeneralError

        ' SqlClient exceptions are mapped by SqlException.Number.
        If TypeOf ex Is SqlClient.SqlException Then

            Dim sqlEx As SqlClient.SqlException = ex
            DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, sqlEx.Number,
                                                              sqlEx.Message, IsConnectionOpening)

        ElseIf TypeOf ex Is OleDb.OleDbException Then

            ' Uses the first OLE DB error's NativeError, falling back to the exception's ErrorCode
            ' when that is zero or when there are no error records; the message comes from that
            ' first record.
            Dim oleDbEx As OleDb.OleDbException = ex
            If oleDbEx.Errors.Count = 0 Then
                DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, oleDbEx.ErrorCode,
                                                                  oleDbEx.Message, IsConnectionOpening)
            Else
                DbLastExecuteStatus.LastStatus =
                    GetExecuteStatus(provider.ProviderType,
                                     If(oleDbEx.Errors(0).NativeError = 0, oleDbEx.ErrorCode,
                                        oleDbEx.Errors(0).NativeError), oleDbEx.Errors(0).Message,
                                     IsConnectionOpening)
            End If

        ElseIf TypeOf ex Is Odbc.OdbcException Then

            ' ODBC uses the last error record for both the native code and the reported message.
            Dim odbcEx As Odbc.OdbcException = ex
            If odbcEx.Errors.Count > 0 Then
                DbLastExecuteStatus.LastStatus =
                    GetExecuteStatus(provider.ProviderType,
                                     odbcEx.Errors(odbcEx.Errors.Count - 1).NativeError,
                                     odbcEx.Message, IsConnectionOpening)
                DbLastExecuteStatus.LastMessage = odbcEx.Errors(odbcEx.Errors.Count - 1).Message

            Else
                DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType,
                                                                  odbcEx.ErrorCode, odbcEx.Message,
                                                                  IsConnectionOpening)
            End If

        ElseIf TypeOf ex Is DbException Then

            ' Third-party provider exceptions are recognized by full type name and read through
            ' CallByName, so this file needs no compile-time reference to those assemblies.
            Select Case ex.GetType.ToString
                Case "MySql.Data.MySqlClient.MySqlException"

                    ' The error number is read late-bound; the next line substitutes the inner
                    ' DbException's number when this one is 0.
                    Dim exNumber As Integer = CallByName(ex, "Number", CallType.Get)
                    ' MySql.Data 8 reports a failed logon as number 0 around the server's error.
                    If exNumber = 0 AndAlso TypeOf ex.InnerException Is DbException Then exNumber = CallByName(ex.InnerException, "Number", CallType.Get)

                    ' The number chosen above, possibly from the inner exception, drives the
                    ' mapping.
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, exNumber, ex.Message,
                                                                      IsConnectionOpening)
                Case "NuoDb.Data.Client.NuoDbSqlException"

                    ' The error code is nested: the exception's Code property is an object whose
                    ' own Code property holds the number; a missing Code object leaves 0.
                    Dim exCode As Object = CallByName(ex, "Code", CallType.Get)
                    Dim exCodeNumber As Integer = 0
                    If exCode IsNot Nothing Then exCodeNumber = CInt(CallByName(exCode, "Code", CallType.Get))
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, exCodeNumber,
                                                                      ex.Message, IsConnectionOpening)
                Case "IBM.Data.DB2.DB2Exception"

                    ' This provider's exception is mapped by its DbException.ErrorCode.
                    Dim db2Ex As DbException = ex
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType,
                                                                      db2Ex.ErrorCode, db2Ex.Message,
                                                                      IsConnectionOpening)

                Case Else
                    ' Any other DbException is mapped by its ErrorCode and message.
                    Dim dbEx As DbException = ex
                    DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType,
                                                                      dbEx.ErrorCode, dbEx.Message,
                                                                      IsConnectionOpening)
            End Select

            ' Здесь не включаем System.Data.SqlServerCe
        ElseIf ex.GetType.ToString.StartsWith("System.Data.SqlServerCe.SqlCeException",
                                              StringComparison.OrdinalIgnoreCase) Then

            ' Recognized by a case-insensitive prefix of the type name and mapped by its
            ' late-bound NativeError.
            Dim sqlCeNativeError As Integer = CallByName(ex, "NativeError", CallType.Get)
            DbLastExecuteStatus.LastStatus = GetExecuteStatus(provider.ProviderType, sqlCeNativeError,
                                                              ex.Message, IsConnectionOpening)

        ElseIf TypeOf ex Is SocketException Then

            ' A socket failure means the host could not be reached, whatever the provider.
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.ServerNotFound

        ElseIf TypeOf ex Is ArgumentException Then

            ' An ArgumentException while opening means the connection string was rejected; during
            ' execution it stays GeneralError.
            If IsConnectionOpening Then DbLastExecuteStatus.LastStatus = DbExecuteStatus.BadConnectionString

        ElseIf TypeOf ex Is InvalidCastException OrElse
               TypeOf ex Is InvalidOperationException OrElse
               TypeOf ex Is UnsupportedDbFeaturesException OrElse
               TypeOf ex Is SystemException OrElse
               TypeOf ex Is AccessViolationException OrElse
               TypeOf ex Is FileNotFoundException Then

        Else
            ' Anything outside the branches above, for example an exception that does not derive
            ' from SystemException, is marked UnhandledException so DbExecute and OpenConnection
            ' rethrow it.
            DbLastExecuteStatus.LastStatus = DbExecuteStatus.UnhandledException
        End If
    End Sub

    '---------------------------------------------------------------------------
    Private Shared Function GetExecuteStatus(ByVal providerType As DbProviderType, ByVal errorCode As Integer,
                                             ByVal message As String, ByVal IsConnectionOpening As Boolean) _
        As DbExecuteStatus

        ' Maps a provider-specific error code or message to a status. Codes matched inside a
        ' provider's branch return at once; unmatched ones fall through to the end, which returns
        ' BadConnectionString while opening and SqlError otherwise. A provider type not listed
        ' throws UnsupportedDbFeaturesException.
        Select Case providerType
            Case DbProviderType.SqlServerNet, DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb10, DbProviderType.SqlServerOleDb11,
                  DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc10, DbProviderType.SqlServerOdbc11

                ' For the SQL Server family (SqlClient, OLE DB and ODBC variants), errorCode is
                ' the native number chosen by ProcessException, and each listed value returns its
                ' status.
                Select Case errorCode
                    Case 17, 53, 2 ' Not found, no connection, no SQL Server service
                        Return DbExecuteStatus.ServerNotFound
                    Case 4060 'Invalid database name specified
                        Return DbExecuteStatus.DatabaseNotFound
                    Case 18456, 184569 ' User cannot login, Пользователь не может выполнить вход.
                        Return DbExecuteStatus.LoginNotFound
                    Case -2146232009
                        Return DbExecuteStatus.LoginNotFound
                    Case -2146893019
                        Return DbExecuteStatus.EncryptionNotSupported
                    Case -2146762481
                        Return DbExecuteStatus.CertificateNotTrusted
                    Case 229 ' SELECT permission denied on object
                        Return DbExecuteStatus.NoPermission
                    Case Else
                End Select

            Case DbProviderType.SqlServerCeNet, DbProviderType.SqlServerCeOleDb
                ' The Compact-edition provider types are mapped by their own native codes.
                Select Case errorCode
                    Case 25046, -2147467259 ' Database file does not exist
                        Return DbExecuteStatus.DatabaseNotFound
                    Case 25028, -2147217843
                        Return DbExecuteStatus.LoginNotFound
                    Case 28609 ' Invalid ConnectionString property value
                        Return DbExecuteStatus.BadConnectionString
                    Case Else
                End Select

            Case DbProviderType.OracleNet, DbProviderType.OracleOleDb, DbProviderType.OracleOleDbMS, DbProviderType.OracleOdbc, DbProviderType.OracleOdbcMS
                ' Oracle is matched on the message rather than the code. Messages shorter than 10
                ' characters return SqlError at once, even while opening.
                If message.Length < 10 Then Return DbExecuteStatus.SqlError
                Dim marker As String = String.Empty
                If message.IndexOf("ORA-", StringComparison.Ordinal) >= 0 Then
                    ' The marker is the 9 characters starting at the first "ORA-". For example,
                    ' "ORA-01017: invalid username" gives "ORA-01017". Without "ORA-", the marker
                    ' stays empty and falls through to the default.
                    marker = message.Substring(message.IndexOf("ORA-", StringComparison.Ordinal), 9)
                End If
                Select Case marker
                    Case "ORA-12154" ' TNS:could not resolve the connect identifier specified
                        ' The same connect error is reported as BracketsNotSupported only for this
                        ' OLE DB provider and only when ExecutablePath contains '('.
                        If providerType = DbProviderType.OracleOleDb AndAlso ExecutablePath IsNot Nothing AndAlso
                           ExecutablePath.Contains("(") Then
                            ' OracleOleDb не поддерживает скобки в имени пути
                            Return DbExecuteStatus.BracketsNotSupported
                        Else
                            Return DbExecuteStatus.ServerNotFound
                        End If
                    Case "ORA-06413" ' connection not open
                        ' The same check for the other Oracle OLE DB provider type, keyed on its
                        ' own connect error.
                        If providerType = DbProviderType.OracleOleDbMS AndAlso ExecutablePath IsNot Nothing AndAlso
                           ExecutablePath.Contains("(") Then
                            ' OracleOleDbMS не поддерживает скобки в имени пути
                            Return DbExecuteStatus.BracketsNotSupported
                        Else
                            Return DbExecuteStatus.ServerNotFound
                        End If
                    Case "ORA-12504", "ORA-12514" ' TNS:listener does not currently know of service requested in connect
                        Return DbExecuteStatus.DatabaseNotFound
                    Case "ORA-01017" ' invalid username/password; logon denied
                        Return DbExecuteStatus.LoginNotFound
                    Case "ORA-01005" ' password cannot be null or blank
                        Return DbExecuteStatus.LoginNotFound
                    Case "ORA-28009" ' connection as SYS should be as SYSDBA or SYSOPER
                        Return DbExecuteStatus.SysNotSupported
                    Case Else
                End Select

            Case DbProviderType.DB2OleDb
                ' This DB2 provider is matched on errorCode, while the .NET and ODBC DB2 types
                ' below look for SQL message codes in the text.
                Select Case errorCode
                    Case -1336 ' not found
                        Return DbExecuteStatus.ServerNotFound
                    Case -30061
                        Return DbExecuteStatus.DatabaseNotFound
                    Case -30082
                        Return DbExecuteStatus.LoginNotFound
                    Case -119 ' SQL0119N  The expression of a HAVING clause, an element of a
                        Return DbExecuteStatus.SqlError
                    Case Else
                End Select

            Case DbProviderType.DB2Net, DbProviderType.DB2Odbc
                ' Matching is a case-sensitive substring search anywhere in the message.
                If message.Contains("SQL1336N") Then
                    Return DbExecuteStatus.ServerNotFound
                ElseIf message.Contains("SQL30061N") Then
                    Return DbExecuteStatus.DatabaseNotFound
                ElseIf message.Contains("SQL30082N") Then
                    Return DbExecuteStatus.LoginNotFound
                ElseIf message.Contains("SQL0119N") Then
                    Return DbExecuteStatus.SqlError
                Else
                End If

            Case DbProviderType.DB2OleDbMS
                ' The other DB2 OLE DB provider type has its own set of numeric codes.
                Select Case errorCode
                    Case 10057
                        Return DbExecuteStatus.ServerNotFound
                    Case -360 '  The database does not exist.
                        Return DbExecuteStatus.DatabaseNotFound
                    Case -1000 '  Logon failed
                        Return DbExecuteStatus.LoginNotFound
                    Case Else
                End Select

            Case DbProviderType.MySqlNet, DbProviderType.MySqlOleDb, DbProviderType.MySqlOdbc
                ' All three MySQL provider types share one code table; the number may come from an
                ' inner exception, as chosen in ProcessException.
                Select Case errorCode
                    Case 2005, 2017, 1042 ' Unknown MySQL server host, Can't connect to server, Unable to connect to any host
                        Return DbExecuteStatus.ServerNotFound
                    Case 1049 ' Unknown database
                        Return DbExecuteStatus.DatabaseNotFound
                    Case 1045 ' Access denied
                        Return DbExecuteStatus.LoginNotFound
                    Case Else
                End Select

            Case DbProviderType.NuoDbNet, DbProviderType.NuoDbOdbc
                Select Case errorCode
                    ' One code serves two cases told apart by the message. Text starting with
                    ' "requested access to" and ending with "is denied" means NoPermission; any
                    ' other text means LoginNotFound.
                    Case -13
                        If message.StartsWith("requested access to", StringComparison.Ordinal) AndAlso
                           message.EndsWith("is denied", StringComparison.Ordinal) Then
                            Return DbExecuteStatus.NoPermission
                        Else
                            Return DbExecuteStatus.LoginNotFound
                        End If
                    Case -50, -49, -41, -4, -2, -1
                        Return DbExecuteStatus.SqlError
                    ' Code 0 is told apart only by message prefix; any other text falls through to
                    ' the opening-dependent default.
                    Case 0
                        If message.StartsWith("Authentication failed for database", StringComparison.Ordinal) Then
                            Return DbExecuteStatus.LoginNotFound
                        ElseIf message.StartsWith("No such database:", StringComparison.Ordinal) Then
                            Return DbExecuteStatus.DatabaseNotFound
                        End If
                    Case Else
                End Select

            Case Else
                ' Raised from inside ProcessException, so the exception escapes OpenConnection's
                ' handler. DbExecute's outer Catch then classes it as GeneralError and does not
                ' rethrow it.
                Throw New UnsupportedDbFeaturesException(providerType)
        End Select

        ' The default depends on the phase: a failure while opening points to the connection
        ' string, and a failure later to the SQL.
        If IsConnectionOpening Then
            Return DbExecuteStatus.BadConnectionString
        Else
            Return DbExecuteStatus.SqlError
        End If
    End Function

    '--------------------------------------------------------------------------
    ' T - should be inherited from Data.DataTable
    Public Shared Sub DbDataReaderToDataTable(Of T) _
        (ByVal reader As IDataReader, ByRef context As T)

        ' context must be a DataTable, or a type derived from it, passed as T; the DirectCast
        ' below throws otherwise.
        If reader Is Nothing Then Throw New ArgumentNullException("reader")
        If context Is Nothing Then Throw New ArgumentNullException("context")
        Dim table As DataTable = DirectCast(CObj(context), DataTable)
        ' Columns are rebuilt from the reader's names and field types, so the table matches the
        ' current result set. Load then fills it, overwriting rows with matching keys.
        table.Columns.Clear()
        For i As Integer = 0 To reader.FieldCount - 1
            Dim column As New DataColumn(reader.GetName(i), reader.GetFieldType(i))
            table.Columns.Add(column)
        Next
        table.Load(reader, LoadOption.OverwriteChanges)
    End Sub

    '--------------------------------------------------------------------------
    Private Shared Sub DbDataReaderLoadHandler(ByVal sender As Object, ByVal e As System.Data.FillErrorEventArgs)
        e.Continue = True
    End Sub

    '--------------------------------------------------------------------------
    ' T - Action(Of IDataReader)
    Public Shared Sub DbDataReaderByAction(Of T) _
        (ByVal reader As IDataReader, ByRef context As T)

        ' context must hold an Action(Of IDataReader), which is invoked once with the open reader
        ' and does all the reading.
        Dim readerAction As Action(Of IDataReader) = DirectCast(CObj(context), Action(Of IDataReader))
        readerAction.Invoke(reader)
    End Sub

    '--------------------------------------------------------------------------
    ' T - StringBuilder
    Public Shared Sub DbDataReaderToStringBuilder(Of T) _
        (ByVal reader As IDataReader, ByRef context As T)
        ' Builds a fixed-width text grid in the StringBuilder passed as context: a header row, a
        ' dashed underline, then one line per data row.
        If reader Is Nothing Then Exit Sub

        Dim resultBuilder As StringBuilder = DirectCast(CObj(context), StringBuilder)

        Dim lineBuilder As New StringBuilder
        Dim formatStrings As New List(Of String)
        ' Each column is as wide as the larger of its ColumnSize and its name length, capped at
        ' 10. For example, ColumnSize 4 with name "Quantity" gives 8, and ColumnSize 50 gives 10.
        Dim maxWidth As Integer = 10

        Dim table As DataTable = reader.GetSchemaTable
        If table IsNot Nothing Then

            For Each row As DataRow In table.Rows
                Dim width = CInt(row("ColumnSize"))
                Dim name As String = CStr(row("ColumnName"))
                ' The schema's DataType may come as a Type or as a string, so both forms are
                ' reduced to a full type name.
                Dim typeName As String = If(TypeOf row("DataType") Is Type, CType(row("DataType"), Type).FullName,
                                            CStr(row("DataType")))

                If name.Length > width Then width = name.Length
                If width > maxWidth Then width = maxWidth

                Dim formatString As String

                ' Text and byte-array columns are left-aligned ({0,-w}); all others are
                ' right-aligned ({0,w}). Each format ends with a separating space.
                Select Case typeName
                    Case "System.String", "System.Byte[]"
                        formatString = "{0,-" & width.ToString(CultureInfo.InvariantCulture) & "} "
                    Case Else
                        formatString = "{0," & width.ToString(CultureInfo.InvariantCulture) & "} "
                End Select

                formatStrings.Add(formatString)
                resultBuilder.Append(String.Format(CultureInfo.InvariantCulture, formatString, name))
                lineBuilder.Append("-"c, width)
                lineBuilder.Append(" ")
            Next

            resultBuilder.AppendLine()
            resultBuilder.AppendLine(lineBuilder.ToString)

        End If

        While reader.Read

            For i As Integer = 0 To reader.FieldCount - 1
                ' A null cell still prints padding through its column's format so later columns
                ' stay aligned.
                If reader.IsDBNull(i) Then
                    resultBuilder.AppendFormat(formatStrings(i), "")
                    Continue For
                End If

                Dim Value = reader.GetValue(i)
                Dim typeName = Value.GetType.ToString

                If typeName = "System.Byte[]" Then
                    ' Byte arrays are shown as "0x" followed by hex digits with the dashes
                    ' removed.
                    Value = "0x" & BitConverter.ToString(DirectCast(Value, Byte())).Replace("-", "")
                End If

                ' Values are cut to 10 characters, not to their column's width. Alignment pads but
                ' never truncates, so a value longer than a narrower column pushes the later
                ' columns right on that line.
                resultBuilder.AppendFormat(formatStrings(i), Mid(Value.ToString, 1, maxWidth))

            Next

            resultBuilder.AppendLine()
        End While
    End Sub

    ' T - List(Of Object) - по одному объекту из первого столбика во всех строках
    Friend Shared Sub DbDataReaderToObjectList(Of T) _
        (ByVal reader As IDataReader, ByRef context As T)
        ' context must be an IList(Of Object). Only column 0 of each row is added, and nulls are
        ' skipped, so the list can be shorter than the row count.
        Dim list As IList(Of Object) = DirectCast(CObj(context), IList(Of Object))

        While reader.Read

            If Not reader.IsDBNull(0) Then list.Add(reader.GetValue(0))

        End While
    End Sub

    ' T - List(Of String) - по одной строке из первого столбика во всех строках
    Friend Shared Sub DbDataReaderToStringList(Of T) _
        (ByVal reader As IDataReader, ByRef context As T)
        ' Same as the object list, but each non-null first-column value is stored through
        ' ToString.
        Dim list As IList(Of String) = DirectCast(CObj(context), IList(Of String))

        While reader.Read

            If Not reader.IsDBNull(0) Then list.Add(reader.GetValue(0).ToString)

        End While
    End Sub

    '--------------------------------------------------------------------------
    ' T - single object
    Public Shared Sub DbDataReaderToObject(Of T) _
        (ByVal reader As IDataReader, ByRef context As T)

        ' A null reader clears context. Otherwise only column 0 of the first row is read and
        ' converted to T, and an empty result leaves context unchanged.
        If reader Is Nothing Then

            context = Nothing

        ElseIf reader.Read Then

            context = CType(reader.GetValue(0), T)

        End If

    End Sub

    '--------------------------------------------------------------------------
    ' T - Array
    Public Shared Sub DbDataReaderToArray(Of T) _
        (ByVal reader As IDataReader, ByRef context As T)
        ' Builds a 2-D Object array indexed (column, row), with row 0 holding the column names.
        ' The row index comes last because ReDim Preserve can only resize the last dimension.
        If reader Is Nothing Then Exit Sub

        Dim rowIndex As Integer = -1
        Dim width As Integer = reader.FieldCount
        ' Rows are allocated in blocks of 1000. When rowIndex reaches the allocated count, the
        ' array grows by another 1000; for example, row 1000 triggers growth to 2000.
        Dim bufferRowCount As Integer = 1000
        Dim valueMatrix(0 To width - 1, 0 To bufferRowCount - 1) As Object

        rowIndex += 1
        For i = 0 To width - 1
            valueMatrix(i, rowIndex) = reader.GetName(i)
        Next

        ' Values whose date part equals this day are stored as OLE Automation doubles, so a
        ' time-only value becomes a day fraction (06:00 gives 0.25). Other dates stay DateTime.
        Dim minDate = New Date(1899, 12, 30)
        While reader.Read

            rowIndex += 1
            If rowIndex = bufferRowCount Then
                bufferRowCount += 1000
                ReDim Preserve valueMatrix(0 To width - 1, 0 To bufferRowCount - 1)
            End If

            For i = 0 To width - 1
                ' Null cells are left as Nothing in the array.
                If Not reader.IsDBNull(i) Then
                    Dim value = reader(i)
                    Dim typeName = value.GetType.ToString
                    If typeName = "System.DateTime" Then
                        Dim dateValue = CType(value, DateTime)
                        If DateTime.Compare(dateValue.Date, minDate) = 0 Then
                            valueMatrix(i, rowIndex) = dateValue.ToOADate
                        Else
                            valueMatrix(i, rowIndex) = dateValue
                        End If
                    ElseIf typeName = "System.String" Then
                        valueMatrix(i, rowIndex) = value
                    ElseIf typeName = "System.TimeSpan" Then
                        Dim timeSpanValue = CType(value, TimeSpan)
                        ' Uses the "hh:mm:ss" custom format, which omits days, so a 26-hour span
                        ' becomes "02:00:00".
                        valueMatrix(i, rowIndex) = timeSpanValue.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
                    ElseIf typeName = "System.Guid" Then
                        Dim guidValue = CType(value, Guid)
                        valueMatrix(i, rowIndex) = guidValue.ToString
                    Else
                        valueMatrix(i, rowIndex) = value
                    End If
                End If
            Next

        End While

        ' Trims the spare rows so the second dimension runs 0..rowIndex. For example, 3 data rows
        ' give 4 rows including the header.
        ReDim Preserve valueMatrix(0 To width - 1, 0 To rowIndex)

        ' The array is boxed and converted to T, so T must be Object or a compatible array type.
        context = CType(CObj(valueMatrix), T)

    End Sub

    ' T - Array
    Public Shared Sub DbDataReaderToArrayWithRowNumbers _
        (Of T)(ByVal reader As IDataReader, ByRef context As T)
        ' Same layout as DbDataReaderToArray, plus a leading column 0 named "_RowNum", so the
        ' first dimension runs to width rather than width - 1.
        If reader Is Nothing Then Exit Sub

        Dim rowIndex As Integer = -1
        Dim width As Integer = reader.FieldCount
        Dim bufferRowCount As Integer = 1000
        Dim valueMatrix(0 To width, 0 To bufferRowCount - 1) As Object

        rowIndex += 1
        valueMatrix(0, rowIndex) = "_RowNum"
        For i = 0 To width - 1
            valueMatrix(i + 1, rowIndex) = reader.GetName(i)
        Next

        Dim minDate = New Date(1899, 12, 30)
        While reader.Read

            rowIndex += 1
            If rowIndex = bufferRowCount Then
                bufferRowCount += 1000
                ReDim Preserve valueMatrix(0 To width, 0 To bufferRowCount - 1)
            End If
            ' Data rows are numbered from 0: the first data row has rowIndex 1 and gets 0.
            valueMatrix(0, rowIndex) = rowIndex - 1

            For i = 0 To width - 1
                Dim value As Object

                Try
                    ' GetValue is wrapped because some provider values can fail to convert. A
                    ' failure with that provider's conversion-exception type name leaves the cell
                    ' empty, and any other failure is rethrown.
                    value = reader.GetValue(i)
                    ' A DBNull value leaves the cell as Nothing.
                    If DBNull.Value.Equals(value) Then Continue For
                Catch ex As Exception
                    Dim typeName = ex.GetType.ToString
                    If typeName = "MySql.Data.Types.MySqlConversionException" Then
                        ' значение не удалось преобразовать - ячейка остается пустой
                        Continue For
                    Else
                        Throw
                    End If
                End Try

                Dim valueType = value.GetType.ToString

                If valueType = "System.DateTime" Then
                    Dim dateValue = CType(value, DateTime)
                    If DateTime.Compare(dateValue.Date, minDate) = 0 Then
                        valueMatrix(i + 1, rowIndex) = dateValue.ToOADate
                    Else
                        valueMatrix(i + 1, rowIndex) = dateValue
                    End If
                ElseIf valueType = "System.String" Then
                    valueMatrix(i + 1, rowIndex) = value
                ElseIf valueType = "System.TimeSpan" Then
                    Dim timeSpanValue = CType(value, TimeSpan)
                    valueMatrix(i + 1, rowIndex) = timeSpanValue.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
                ElseIf valueType = "System.Guid" Then
                    Dim guidValue = CType(value, Guid)
                    valueMatrix(i + 1, rowIndex) = guidValue.ToString
                ElseIf valueType = "MySql.Data.Types.MySqlDateTime" Then
                    ' This provider date type is handled late-bound: a null value leaves the cell
                    ' empty, and otherwise its DateTime is stored as is, without the day-fraction
                    ' treatment used above.
                    If Not value.IsNull Then valueMatrix(i + 1, rowIndex) = value.GetDateTime
                Else
                    valueMatrix(i + 1, rowIndex) = value
                End If
            Next

        End While

        ' Trims the spare rows as in DbDataReaderToArray, keeping the row-number column.
        ReDim Preserve valueMatrix(0 To width, 0 To rowIndex)

        context = CType(CObj(valueMatrix), T)

    End Sub

End Class

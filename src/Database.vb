' Reads ODBC data source settings from the Windows registry and the DB2 CLI ini file, buffers rows
' of table data for batched SQL commands, and forwards provider-specific info messages to one
' typed handler. The OdbcTools lookups strip a leading "DSN=" and try each candidate property name
' in order, first under the current user's ODBC.INI key and then the machine's, and some fall back
' to db2cli.ini in the user profile folder. A DbBatchCommand is filled by calling AddParameter for
' every parameter, then AddData once per row. After that, either PrepareCommand once and SetValues
' per row fill a parameterized command, or GetSqlCommand per row produces literal SQL text.
' DbInfoMessageHandler attaches to a connection's InfoMessage event and wraps each message in
' DbInfoMessageEventArgs, which pulls out the text by late binding.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' Static functions regarding ODBC DSNs.
''' </summary>
Friend NotInheritable Class OdbcTools
   Private Sub New()
   End Sub
   ''' <summary>
   ''' Candidates are tried in the listed order and the first non-empty value wins. DBAlias also
   ''' appears in DsnDatabase, so a DSN that sets only DBAlias reports the same value for both
   ''' server and database.
   ''' </summary>
   Friend Shared Function DsnServer(ByVal dsnName As String) As String
      Return DsnProperty(dsnName, New String() {"Server", "DBAlias", "DBQ", "ServerName", "Hostname"})
   End Function

   Friend Shared Function DsnDatabase(ByVal dsnName As String) As String
      Return DsnProperty(dsnName, New String() {"Database", "DBAlias", "Initial Catalog"})
   End Function

   ''' <summary>
   ''' Only the registry is consulted, not db2cli.ini. The first non-empty value decides the result:
   ''' Trusted_Connection="No" returns False even when Integrated Security="True", because
   ''' Trusted_Connection is checked first.
   ''' </summary>
   Friend Shared Function DsnIntegratedSecurity(ByVal dsnName As String) As Boolean
      For Each propertyName As String In New String() {"Trusted_Connection", "Integrated Security"}
         Dim val As String = DsnRegistryProperty(dsnName, propertyName)
         If (Not String.IsNullOrEmpty(val)) Then
            ' The value may be stored as 'YES', 'True' or 'T'.
            If String.Equals(val, "YES", StringComparison.OrdinalIgnoreCase) Or
               String.Equals(val, "True", StringComparison.OrdinalIgnoreCase) Or
               String.Equals(val, "T", StringComparison.OrdinalIgnoreCase) Then
               Return True
            Else
               Return False
            End If
         End If
      Next

      Return False
   End Function

   Friend Shared Function DsnUserName(ByVal dsnName As String) As String
      Return DsnProperty(dsnName, New String() {"UID", "User ID", "UserID", "UserName", "LastUser"})
   End Function

   ''' <summary>
   ''' Both names are checked in the registry, but the ini fallback looks up only the PWD key.
   ''' </summary>
   Friend Shared Function DsnPassword(ByVal dsnName As String) As String
      For Each propertyName As String In New String() {"PWD", "Password"}
         Dim val As String = DsnRegistryProperty(dsnName, propertyName)
         If (Not String.IsNullOrEmpty(val)) Then Return val
      Next

      Return DsnDB2Property(dsnName, "PWD")
   End Function

   ''' <summary>
   ''' The registry pass over every name finishes before the ini pass starts, so a registry value
   ''' under any name beats an ini value under the first name. The result is Nothing when neither
   ''' source has a non-empty value; dsnName itself must not be Nothing, because StartsWith is
   ''' called on it.
   ''' </summary>
   Friend Shared Function DsnProperty(ByVal dsnName As String, ByVal propertyNames() As String) As String
      If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then dsnName = dsnName.Substring(4)

      Dim val As String

      For Each propertyName As String In propertyNames
         val = DsnRegistryProperty(dsnName, propertyName)
         If (Not String.IsNullOrEmpty(val)) Then Return val
      Next

      ' If we didn't find anything in the registry, try reading the DB2 ini file
      Dim db2IniFile As String = OdbcTools.DB2IniFile()
      If (String.IsNullOrEmpty(db2IniFile)) Then Return Nothing

      For Each propertyName As String In propertyNames
         val = IniReadString(db2IniFile, dsnName, propertyName, Nothing)
         If (Not String.IsNullOrEmpty(val)) Then Return val
      Next

      Return Nothing
   End Function

   Friend Shared Function DsnRegistryProperty(ByVal dsnName As String, ByVal propertyName As String) As String
      If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then dsnName = dsnName.Substring(4)

      ' Registry.GetValue yields Nothing both when the key is missing and when the value name is
      ' missing, and CStr turns a non-string value into text.
      Dim val As String = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
      ' The current user's key is read first, so a user DSN overrides a system DSN with the same
      ' name.
      If (String.IsNullOrEmpty(val)) Then val = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsnName, propertyName, Nothing))
      Return val
   End Function

   Friend Shared Function DsnDB2Property(ByVal dsnName As String, ByVal propertyName As String) As String
      If (dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase)) Then dsnName = dsnName.Substring(4)

      Dim db2IniFile As String = OdbcTools.DB2IniFile()
      If (String.IsNullOrEmpty(db2IniFile)) Then Return Nothing

      Return IniReadString(db2IniFile, dsnName, propertyName, Nothing)
   End Function

   ''' <summary>
   ''' Only the user profile folder is checked. Nothing here makes every caller skip its ini
   ''' fallback.
   ''' </summary>
   Friend Shared Function DB2IniFile() As String
      Const WinntIniFile = "db2cli.ini"
      Dim IniFile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\" & WinntIniFile
      If (File.Exists(IniFile)) Then
         Return IniFile
      Else
         Return Nothing
      End If
   End Function

   ''' <summary>
   '''    For a DSN name, search the registry to find the ODBC driver registered for it.
   ''' </summary>
   ''' <param name="dsnName">User or System DSN currently defined on a system.</param>
   ''' <returns>Returns the file for the driver if found, otherwise null.</returns>
   Friend Shared Function DsnDriver(ByVal dsnName As String) As String
      Dim val As String

      ' Of the DSN lookups, this is the only one that guards against an empty or null name.
      If String.IsNullOrEmpty(dsnName) Then Return Nothing

      If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring(4)

      ' Load the following registry values based on a DSN name:
      '   HKEY_CURRENT_USER\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources\<DSN>

      val = CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
      ' The value under "ODBC Data Sources" names the driver, which is the key that OdbcDriverFile
      ' expects.
      If (String.IsNullOrEmpty(val)) Then val = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources", dsnName, Nothing))
      Return val
   End Function

   ''' <summary>
   ''' Despite its parameter name, the argument is used as a key under ODBCINST.INI, so callers pass
   ''' a driver name such as the one DsnDriver returns.
   ''' </summary>
   Friend Shared Function OdbcDriverFile(ByVal dsnName As String) As String
      Dim val As String

      If dsnName.StartsWith("DSN=", StringComparison.OrdinalIgnoreCase) Then dsnName = dsnName.Substring(4)

      ' Load the following registry values based on a driver name (i.e., the value from the DSN entry):
      '   HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\<SQL driver name>\@Driver

      val = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))
      ' Falls back to the Wow6432Node branch, which holds 32-bit driver registrations on 64-bit
      ' Windows.
      If (String.IsNullOrEmpty(val)) Then val = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\ODBC\ODBCINST.INI\" & dsnName, "Driver", Nothing))
      Return val
   End Function

   ''' <summary>
   ''' Buffer size in characters handed to GetPrivateProfileString; longer ini values come back
   ''' truncated.
   ''' </summary>
   Private Const MAX_ENTRY As Integer = 32768

   Private Shared Function IniReadString(ByVal fileName As String, ByVal section As String, ByVal key As String, ByVal defVal As String) As String
      Dim buf As New System.Text.StringBuilder(MAX_ENTRY)
      Dim ret As Integer = NativeMethods.GetPrivateProfileString(section, key, defVal, buf, MAX_ENTRY, fileName)
      ' ret is the count of characters copied, so a missing or empty entry gives String.Empty;
      ' callers treat that the same as Nothing through IsNullOrEmpty.
      If ret = 0 Then Return String.Empty Else Return buf.ToString()
   End Function

   Private NotInheritable Class NativeMethods

      Private Sub New()
      End Sub

      ''' <summary>
      ''' The Unicode character set makes nSize a count of characters and fills the StringBuilder
      ''' with wide-character text.
      ''' </summary>
      <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
      Friend Shared Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
      End Function
   End Class

End Class

''' <summary>
''' Defines a reusable command for performing batched SQL commands.
''' </summary>
''' <remarks>
''' To batch commands, first instantiate a batch command for the desired command text.  Then
''' AddParameter() defines things like the SQL data type of each parameter.  AddData can be
''' used repeatedly to add command parameters values for execution, with Execute being called
''' whenever appropriate to force processing of the batch (i.e., at ODBC buffer boundaries or
''' other appropriate points to force processing of the batch).
''' </remarks>
Public Class DbBatchCommand
   ''' <summary>
   ''' TableColumn is the column index in the table array given to AddData; the value for this
   ''' parameter is copied from there.
   ''' </summary>
   Friend Class BatchCommandParameter
      Public Property ParameterName As String
      Public Property DataTypeProperties As DbDataTypeProperties
      Public Property TableColumn As Integer
   End Class

   Private _Server As DbServer
   Private _CommandTextFormat As String
   Private _SqlCommandFormat As String
   Private _Parameters As New List(Of BatchCommandParameter)
   ''' <summary>
   ''' The parameter index comes first because ReDim Preserve can only resize the last dimension,
   ''' and rows are what grow.
   ''' </summary>
   Private _Data As Object(,)      ' (param, row) to hold the data for each row before writing to DB
   ''' <summary>
   ''' Number of row slots currently allocated in _Data; it grows by 100 whenever it fills up.
   ''' </summary>
   Private _Capacity As Integer = 0
   Private _RowCount As Integer = 0

   Public ReadOnly Property Server As DbServer
      Get
         Return _Server
      End Get
   End Property

   Public ReadOnly Property CommandTextFormat As String
      Get
         Return _CommandTextFormat
      End Get
   End Property

   Public Property SqlCommandFormat As String
      Get
         Return _SqlCommandFormat
      End Get
      Set(value As String)
         _SqlCommandFormat = value
         _CommandTextFormat = GetCommandTextFromSqlCommand(value)
      End Set
   End Property

   Friend ReadOnly Property Parameters As IList(Of BatchCommandParameter)
      Get
         Return _Parameters
      End Get
   End Property
   Public Sub AddParameter(ByVal parameterName As String,
                 ByVal dataTypeProperties As DbDataTypeProperties,
                 ByVal tableColumn As Integer)
      Dim param As New BatchCommandParameter
      param.ParameterName = parameterName
      param.DataTypeProperties = dataTypeProperties
      param.TableColumn = tableColumn
      _Parameters.Add(param)
   End Sub

   Public ReadOnly Property RowCount As Integer
      Get
         Return _RowCount
      End Get
   End Property

   Public Sub AddData(ByVal tableData As Object(,), ByVal tableRow As Integer)
      If (tableData Is Nothing) Then Return
      ' With no rows held, the array is reallocated at the current capacity. With capacity 0 the
      ' row dimension is empty, so the growth check below immediately raises the capacity to 100.
      If (_RowCount = 0) Then
         ReDim _Data(_Parameters.Count - 1, _Capacity - 1)
      End If
      ' Example: with an initial capacity of 250, rows 0 to 249 fit, and adding row 250 grows the
      ' capacity to 350 while keeping the existing rows.
      If (_RowCount = _Capacity) Then
         _Capacity = _Capacity + 100
         ReDim Preserve _Data(_Parameters.Count - 1, _Capacity - 1)
      End If
      For c As Integer = 0 To _Parameters.Count - 1
         ' The source array is indexed (row, column), the reverse of _Data's (parameter, row)
         ' layout.
         _Data(c, _RowCount) = tableData(tableRow, _Parameters(c).TableColumn)
      Next
      _RowCount = _RowCount + 1
   End Sub

   Public Sub New(ByVal server As DbServer, ByVal capacity As Integer)
      _Server = server
      _Capacity = capacity
   End Sub

   Public Sub PrepareCommand(ByVal command As Common.DbCommand)
      If (command Is Nothing) Then Return
      command.Parameters.Clear()
      command.CommandText = CommandTextFormat
      Dim parameter As Common.DbParameter
      For p As Integer = 0 To Parameters.Count - 1
         parameter = command.CreateParameter()
         parameter.ParameterName = String.Format(CultureInfo.InvariantCulture, "@P{0}", p)
         parameter.DbType = Parameters(p).DataTypeProperties.DbType
         parameter.Direction = ParameterDirection.Input
         command.Parameters.Add(parameter)
      Next
   End Sub

   Public Sub SetValues(ByVal command As Common.DbCommand, ByVal row As Integer)
      If (command Is Nothing) Then Return
      ' An out-of-range row is ignored, so the command keeps whatever values it already held.
      If (row < 0 OrElse row > _RowCount - 1) Then Return

      For p As Integer = 0 To _Parameters.Count - 1
         ' Parameters are matched by position, which relies on PrepareCommand having added them in
         ' the same order as _Parameters.
         command.Parameters(p).Value = _Data(p, row)
      Next
   End Sub

   ''' <summary>
   ''' Each buffered value is turned into SQL literal text by the server's data-type rules and
   ''' substituted for {c} in SqlCommandFormat. Literal braces in that format must be doubled for
   ''' String.Format. An out-of-range row returns Nothing.
   ''' </summary>
   Public Function GetSqlCommand(ByVal row As Integer) As String
      If (row < 0 OrElse row > _RowCount - 1) Then Return Nothing

      Dim strValue As String
      Dim Value As Object
      Dim strValues As New List(Of String)
      For c As Integer = 0 To _Parameters.Count - 1
         Value = _Data(c, row)
         strValue = _Server.DataTypes.ExcelValueToSqlValue(Value, _Parameters(c).DataTypeProperties)
         strValues.Add(strValue)
      Next

      Return String.Format(CultureInfo.InvariantCulture, _SqlCommandFormat, strValues.ToArray)
   End Function

   Friend Shared Function GetCommandTextFromSqlCommand(ByVal sqlCommand As String) As String
      If (String.IsNullOrEmpty(sqlCommand)) Then Return sqlCommand
      ' Each numbered placeholder becomes a named parameter: "{12}" becomes "@P12".
      Return System.Text.RegularExpressions.Regex.Replace(sqlCommand, "{(\d+)}", "@P$1", System.Text.RegularExpressions.RegexOptions.Singleline)
   End Function

   ''' <summary>
   ''' Turns positional "?" markers into numbered placeholders: "VALUES (?, ?)" becomes "VALUES
   ''' ({0}, {1})". Text with no "?" is returned unchanged.
   ''' </summary>
   Friend Shared Function GetSqlCommandFromCommandText(ByVal command As String) As String
      If (String.IsNullOrEmpty(command)) Then Return command
      Dim parts = command.Split("?"c)
      Dim strBuilder As New Text.StringBuilder
      strBuilder.Append(parts(0))
      For p As Integer = 1 To parts.Length - 1
         ' The doubled braces in the format produce literal braces around the index.
         strBuilder.AppendFormat("{{{0}}}", p - 1)
         strBuilder.Append(parts(p))
      Next
      Return strBuilder.ToString
   End Function

End Class

''' <summary>
''' Carries an info message as plain text, whichever provider raised it.
''' </summary>
Public Class DbInfoMessageEventArgs
   Inherits EventArgs
   Private _Message As String
   Public ReadOnly Property Message As String
      Get
         Return _Message
      End Get
   End Property
   Public Sub New(ByVal message As String)
      _Message = message
   End Sub

   ''' <summary>
   ''' The message is read by late binding on the provider's own args type. Null args, or a member
   ''' that cannot be found, leave Message as Nothing.
   ''' </summary>
   Public Sub New(ByVal eventArgs As EventArgs)
      If (eventArgs Is Nothing) Then Return

      Try
         Select Case eventArgs.GetType.ToString
            ' This is necessary because MySql struggles with CallByName otherwise
            Case "MySql.Data.MySqlClient.MySqlInfoMessageEventArgs"
               ' MySql args expose an errors array, and each element's Message is written on its
               ' own line.
               Dim errors As Object() = CType(CallByName(eventArgs, "errors", CallType.Get), Object())
               Dim strBuilder As New Text.StringBuilder
               For e As Integer = 0 To errors.Length - 1
                  strBuilder.AppendLine(CStr(CallByName(errors(e), "Message", CallType.Get)))
               Next
               _Message = strBuilder.ToString
            Case Else
               ' Other providers are expected to expose a Message property directly on their args.
               _Message = CStr(CallByName(eventArgs, "Message", CallType.Get))
         End Select
      Catch ex As ArgumentException
         ' some InfoMessage handlers that are triggered by CallByName may choke on
         ' event handlers with multiple arguments, but we're only dealing with two.
      Catch ex As MissingMemberException
      End Try
   End Sub
End Class

''' <summary>
''' Bridges provider-specific InfoMessage events to a single EventHandler(Of
''' DbInfoMessageEventArgs).
''' </summary>
Public Class DbInfoMessageHandler
   Private _InfoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)

   Public Sub New(ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs))
      _InfoMessageHandler = infoMessageHandler
   End Sub

   ''' <summary>
   ''' Its (Object, EventArgs) signature lets it be bound to each provider's own InfoMessage
   ''' delegate type, whose args derive from EventArgs.
   ''' </summary>
   Public Sub InfoMessageHandler(ByVal sender As Object, ByVal e As EventArgs)
      If (_InfoMessageHandler Is Nothing) Then Return
      _InfoMessageHandler.Invoke(sender, New DbInfoMessageEventArgs(e))
   End Sub

   ''' <summary>
   ''' Lets the code send its own messages through the same handler, with this instance as the
   ''' sender.
   ''' </summary>
   Public Sub InternalInfoMessageHandler(ByVal message As String)
      If (_InfoMessageHandler Is Nothing) Then Return
      _InfoMessageHandler.Invoke(Me, New DbInfoMessageEventArgs(message))
   End Sub

   ''' <summary>
   ''' Adds an InfoMessage event handler to a connection
   ''' </summary>
   ''' <param name="connection">The connection to attach the handler to.</param>
   ''' <param name="infoMessageHandler">An infoMessage event handler, or null to indicate
   ''' that no external handler should be set.</param>
   ''' <returns>An instance of DbInfoMessageHandler that forwards the connection's
   ''' info messages to infoMessageHandler, or null if no infoMessageHandler is defined.</returns>
   Friend Shared Function AddInfoMessageHandler(ByVal connection As Common.DbConnection,
                                                ByVal infoMessageHandler As EventHandler(Of DbInfoMessageEventArgs)) _
                                                As DbInfoMessageHandler
      ' Returns Nothing when no handler is given, so callers must check before using
      ' InternalInfoMessageHandler.
      If (infoMessageHandler Is Nothing) Then Return Nothing

      Dim infoMessages As New DbInfoMessageHandler(infoMessageHandler)

      Try
         ' Dispatch compares full type names, so a subclass of one of the three known connections
         ' falls through to the reflection branch.
         Select Case connection.GetType.ToString
            Case GetType(System.Data.SqlClient.SqlConnection).ToString
               ' MS SQL Server ADO.NET Connections are typed by SqlInfoMessageEventHandler.
               Dim SqlConnection As System.Data.SqlClient.SqlConnection = DirectCast(connection, System.Data.SqlClient.SqlConnection)
               RemoveHandler SqlConnection.InfoMessage, AddressOf infoMessages.InfoMessageHandler
               AddHandler SqlConnection.InfoMessage, AddressOf infoMessages.InfoMessageHandler
               SqlConnection = Nothing

            Case GetType(System.Data.OleDb.OleDbConnection).ToString
               ' OleDb connections are typed by OleDbInfoMessageEventHandler.
               Dim OleDbConnection As System.Data.OleDb.OleDbConnection = DirectCast(connection, System.Data.OleDb.OleDbConnection)
               RemoveHandler OleDbConnection.InfoMessage, AddressOf infoMessages.InfoMessageHandler
               AddHandler OleDbConnection.InfoMessage, AddressOf infoMessages.InfoMessageHandler
               OleDbConnection = Nothing

            Case GetType(System.Data.Odbc.OdbcConnection).ToString
               ' Odbc connections are typed by OdbcInfoMessageEventHandler.
               Dim OdbcConnection As System.Data.Odbc.OdbcConnection = DirectCast(connection, System.Data.Odbc.OdbcConnection)
               RemoveHandler OdbcConnection.InfoMessage, AddressOf infoMessages.InfoMessageHandler
               AddHandler OdbcConnection.InfoMessage, AddressOf infoMessages.InfoMessageHandler
               OdbcConnection = Nothing

            Case Else
               ' Other providers (e.g., MySql.Data.MySqlClient) define their own
               ' InfoMessage event handler types, so the handler is bound by reflection.
               Try
                  ' A connection without an InfoMessage event gets no binding, but the handler
                  ' instance is still returned.
                  Dim infoMessageEventInfo As EventInfo = connection.GetType.GetEvent("InfoMessage")
                  If (infoMessageEventInfo Is Nothing) Then Exit Select

                  Dim infoMessageEventType As Type = infoMessageEventInfo.EventHandlerType
                  Dim infoMessageHandlerInfo As Reflection.MethodInfo = infoMessages.GetType.GetMethod("InfoMessageHandler")
                  If (infoMessageHandlerInfo Is Nothing) Then Exit Select

                  ' CreateDelegate binds this instance's InfoMessageHandler to the event's own
                  ' delegate type. An incompatible signature raises ArgumentException, which is
                  ' caught, leaving the event unbound.
                  Dim infohandler As [Delegate] = [Delegate].CreateDelegate(infoMessageEventType,
                                                                            infoMessages,
                                                                            infoMessageHandlerInfo)
                  infoMessageEventInfo.RemoveEventHandler(connection, infohandler)
                  infoMessageEventInfo.AddEventHandler(connection, infohandler)

               Catch ex As ArgumentException
               Catch ex As MemberAccessException
               Catch ex As System.Reflection.AmbiguousMatchException
               Catch ex As Security.SecurityException
               End Try
         End Select
      Catch ex As InvalidCastException
      End Try

      ' The instance is returned even when binding failed, so internal messages can still be sent
      ' through it.
      Return infoMessages
   End Function
End Class

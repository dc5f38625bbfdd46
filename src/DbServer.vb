Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Text

''' <summary>
''' Describes one kind of database server: which connection options it supports, its naming rules,
''' and its script and statement formats. Subclasses set their own values through the protected
''' setters. Instances are compared only by ServerType.
''' </summary>
Public Class DbServer
    ' The name of the server
    Private _Name As String

    ' The type of the server
    Private _ServerType As DbServerType = DbServerType.NotInitialized

    ' The query interface
    Friend _Queries As IDbServerQueries

    ' The default provider for the server
    Private _DefaultProvider As String

    ' Flag that determines the server supports port addressing and the 
    ' character to be used for the port delimiter.
    Private _PortDelimiter As String = ":"

    ' Is the server supported
    Private _IsServerSupported As Boolean = True

    ' Is empty server name supported
    Private _IsServerEmptySupported As Boolean = False

    ' Is the database name supported
    Private _IsDatabaseSupported As Boolean = True

    ' Is it possible to get a drop-down box with the list of available databases
    Private _IsDatabaseDiscoverable As Boolean = True

    ' Is the file name supported
    Private _IsFileNameSupported As Boolean = False

    ' Is integrated security supported
    Private _IsIntegratedSecuritySupported As Boolean = True

    ' Is integrated security turned on by default
    Private _IsIntegratedSecurityByDefault As Boolean = True

    ' Is the user name supported
    Private _IsUserNameSupported As Boolean = True

    ' Is the password supported
    Private _IsPasswordSupported As Boolean = True

    ' Is the command timeout supported
    Private _IsCommandTimeoutSupported As Boolean = True

    ' Is server name case-sensitive
    Private _IsServerNameCaseSensitive As Boolean = False

    ' Is the data accessed via SQL 
    Private _IsSqlDB As Boolean = True

    ' Is the stored procedure supported
    Private _IsStoredProcedureSupported As Boolean = True

    ' Is the schema required in the name of stored procedure
    Private _IsSchemaRequired As Boolean = True

    ' Is the schema supported
    Private _IsSchemaSupported As Boolean = True

    ' Are the database objects in uppercase
    Private _IsDatabaseObjectInUppercase As Boolean = False

    ' Are the database objects in lowercase
    Private _IsDatabaseObjectInLowercase As Boolean = False

    ' Are the column names in uppercase
    Private _IsColumnNameInUppercase As Boolean = False

    ' Are the column names in lowercase
    Private _IsColumnNameInLowercase As Boolean = False

    ' Are Handlers 2.0 supported
    Private _IsHandlers2Supported As Boolean = False

    ' Set of schemas for the read only datasets
    Private _ReadOnlySchemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SYS", "SYSTEM", "INFORMATION_SCHEMA", "db_owner", "IBMSYS", "SYSCAT", "mysql"
    }


    '--------------------------------------------------------------------------------
    ' File filters related values
    ' File name filter
    Private _FileNameFilter As String = "All files (*.*)|*.*"


    '--------------------------------------------------------------------------------
    ' Format related values
    'Object name format
    Private _ObjectNameFormat As String = "{0}"

    'Column name format
    Private _ColumnNameFormat As String = "{0}"

    ' Parameter name format in an SQL statement - DB specific
    Private _ParameterNameFormat As String = "{0} = "

    ' Name format for parameters passed to SQL executing engine 
    Private _CodeParameterFormat As String = "@{0}"

    ' Regex to capture parameters in the passed parameter list
    Private _SqlParameterPattern As String = "[ (,>+-/*<=](@\w+)[ ),+-/*;\r\n]"

    ' Format for a script calling non-SELECT stored procedures
    Private _ExecuteProcedureFormat As String = "EXEC {0} {1};" & vbCrLf

    ' Default processing formats for different object types
    Private _ExecuteFormats As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' Script termination characters
    Dim _QueryPreamble As String = String.Empty
    ''' <summary>
    ''' The defaults are no group terminator, ";" after each batch, and a print command that is only
    ''' a SQL comment, so nothing is printed when it runs.
    ''' </summary>
    Dim _ScriptGroupTerminator As String = ""
    Dim _ScriptBatchTerminator As String = ";"
    Dim _ScriptPrintCommand As String = "-- print"

    ' Insert row format - only termination
    Private _InsertRowFormat As String = "INSERT INTO {0} ({1}) VALUES ({2});" & vbCrLf

    ' Update row format - only termination
    Private _UpdateRowFormat As String = "UPDATE {0} SET {1} WHERE {2};" & vbCrLf

    ' Delete row format - only termination
    Private _DeleteRowFormat As String = "DELETE FROM {0} WHERE {1};" & vbCrLf

    ' Print total affected rows
    Private _PrintTotalFormat As String = "-- print Processed {0} total records;" & vbCrLf

    ' Insert identity on
    Private _InsertIdentityOnFormat As String = String.Empty

    ' Insert identity off
    Private _InsertIdentityOffFormat As String = String.Empty

    Public Function DebugName() As String
        ' The runtime type is included so subclasses that share a ServerType can be told apart.
        Return String.Format(CultureInfo.InvariantCulture, "DbServer({0}, {1})", _ServerType, Me.GetType().ToString())
    End Function

    ' Merge operator uses SELECT inside
    Public Property MergeBySelect As Boolean = Nothing

    ' Delegate type for parsing a parameter list
    Friend Delegate Function ParamListParserDelegate(ByVal schema As String, ByVal name As String, ByVal paramList As String) As String

    ' Parameter list parser
    Friend _ParamListParser As ParamListParserDelegate

    ' Get a parameter list from the information schema
    Private _InformationSchemaObjectParameters As String

    ' Format of the parameter row in the information schema object parameter query
    Private _InformationSchemaObjectParameterFormatString As String

    ' Compare two database servers by their type
    Public Shared Function Equals(ByVal objA As DbServer, ByVal objB As DbServer) As Boolean
        ' Two Nothing values are equal. Otherwise only ServerType is compared, so servers with
        ' different names or settings but the same type are equal.
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        End If

        Return objA.ServerType = objB.ServerType
    End Function

    ' Compare two database servers by their type
    Public Shared Function Compare(ByVal objA As DbServer, ByVal objB As DbServer) As Integer
        ' Nothing sorts before any instance. Instances are ordered by the numeric value of
        ' ServerType.
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return 0
        ElseIf objA Is Nothing Then
            Return -1
        ElseIf objB Is Nothing Then
            Return 1
        End If
        If objA.ServerType < objB.ServerType Then
            Return -1
        ElseIf objA.ServerType > objB.ServerType Then
            Return 1
        End If
        Return 0
    End Function

    ' Internal constructor
    Friend Sub New(ByVal serverType As DbServerType)
        ' Field initializers have already run here, so DbDataTypes receives this instance with the
        ' default formats. Subclass constructors run after this one, so format changes made there
        ' come after the data types are created.
        _ServerType = serverType
        CreateDataTypes()
    End Sub


    ' The name of the server
    Public Property Name() As String
        Get
            ' Without an explicit name, the enum name of ServerType is shown.
            If String.IsNullOrEmpty(_Name) Then
                Return _ServerType.ToString()
            Else
                Return _Name
            End If
        End Get
        Protected Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    '----------------------------------------------------------------------------------
    ' Different flags to enable and disable controls and configure the UI 
    ' to the appropriate server

    ' The server type
    Public ReadOnly Property ServerType() As DbServerType
        Get
            Return _ServerType
        End Get
    End Property

    ' The query interface
    Friend ReadOnly Property Queries() As IDbServerQueries
        Get
            Return _Queries
        End Get
    End Property

    ' The default provider for the server
    Public Property DefaultProvider() As String
        Get
            Return _DefaultProvider
        End Get
        Set(ByVal value As String)
            _DefaultProvider = value
        End Set
    End Property

    ' Flag that determines the server supports port addressing and the character 
    ' to be used for the port delimiter.
    Public Property PortDelimiter() As String
        Get
            Return _PortDelimiter
        End Get
        Protected Set(ByVal value As String)
            _PortDelimiter = value
        End Set
    End Property

    ' Is the server supported
    Public Property IsServerSupported() As Boolean
        Get
            Return _IsServerSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsServerSupported = value
        End Set
    End Property

    ' Is empty server name supported
    Public Property IsServerEmptySupported() As Boolean
        Get
            Return _IsServerEmptySupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsServerEmptySupported = value
        End Set
    End Property

    ' Is the database name supported
    Public Property IsDatabaseSupported() As Boolean
        Get
            Return _IsDatabaseSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseSupported = value
        End Set
    End Property

    ' Is it possible to get a drop-down box with the list of available databases
    Public Property IsDatabaseDiscoverable() As Boolean
        Get
            Return _IsDatabaseDiscoverable
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseDiscoverable = value
        End Set
    End Property

    ' Is the file name supported
    Public Property IsFileNameSupported() As Boolean
        Get
            Return _IsFileNameSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsFileNameSupported = value
        End Set
    End Property


    ' Is integrated security supported
    Public Property IsIntegratedSecuritySupported() As Boolean
        Get
            Return _IsIntegratedSecuritySupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsIntegratedSecuritySupported = value
        End Set
    End Property

    ' Is integrated security turned on by default
    Public Property IsIntegratedSecurityByDefault() As Boolean
        Get
            Return _IsIntegratedSecurityByDefault
        End Get
        Protected Set(ByVal value As Boolean)
            _IsIntegratedSecurityByDefault = value
        End Set
    End Property

    ' Is the user name supported
    Public Property IsUserNameSupported() As Boolean
        Get
            Return _IsUserNameSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsUserNameSupported = value
        End Set
    End Property

    ' Is the password supported
    Public Property IsPasswordSupported() As Boolean
        Get
            Return _IsPasswordSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsPasswordSupported = value
        End Set
    End Property

    ' Is the command timeout supported
    Public Property IsCommandTimeoutSupported() As Boolean
        Get
            Return _IsCommandTimeoutSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsCommandTimeoutSupported = value
        End Set
    End Property


    ' Is server name case-sensitive
    Public Property IsServerNameCaseSensitive() As Boolean
        Get
            Return _IsServerNameCaseSensitive
        End Get
        Protected Set(ByVal value As Boolean)
            _IsServerNameCaseSensitive = value
        End Set
    End Property


    Public ReadOnly Property IsSaveToDB() As Boolean
        Get
            ' Every server type except Unknown and NotInitialized can be saved.
            Return _ServerType <> DbServerType.Unknown AndAlso _ServerType <> DbServerType.NotInitialized
        End Get
    End Property

    ' Is the data accessed via SQL 
    Public Property IsSqlDB() As Boolean
        Get
            Return _IsSqlDB
        End Get
        Protected Set(ByVal value As Boolean)
            _IsSqlDB = value
        End Set
    End Property

    ' IsOdata
    Public ReadOnly Property IsOData() As Boolean
        Get
            Return ServerType = DbServerType.OData
        End Get
    End Property

    ' Is text connection
    Public ReadOnly Property IsText() As Boolean
        Get
            Return ServerType = DbServerType.Text
        End Get
    End Property

    ' Is the stored procedure supported
    Public Property IsStoredProcedureSupported() As Boolean
        Get
            Return _IsStoredProcedureSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsStoredProcedureSupported = value
        End Set
    End Property

    ' Is the schema required
    Public Property IsSchemaRequired() As Boolean
        Get
            Return _IsSchemaRequired
        End Get
        Protected Set(ByVal value As Boolean)
            _IsSchemaRequired = value
        End Set
    End Property

    ' Is the schema supported
    Public Property IsSchemaSupported() As Boolean
        Get
            Return _IsSchemaSupported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsSchemaSupported = value
        End Set
    End Property

    ' Are the database objects in uppercase
    Public Property IsDatabaseObjectInUppercase() As Boolean
        Get
            Return _IsDatabaseObjectInUppercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseObjectInUppercase = value
        End Set
    End Property

    ' Are database objects in lowercase
    Public Property IsDatabaseObjectInLowercase() As Boolean
        Get
            Return _IsDatabaseObjectInLowercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsDatabaseObjectInLowercase = value
        End Set
    End Property

    ' Are the column names in uppercase
    Public Property IsColumnNameInUppercase() As Boolean
        Get
            Return _IsColumnNameInUppercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsColumnNameInUppercase = value
        End Set
    End Property

    ' Are the column names in lowercase
    Public Property IsColumnNameInLowercase() As Boolean
        Get
            Return _IsColumnNameInLowercase
        End Get
        Protected Set(ByVal value As Boolean)
            _IsColumnNameInLowercase = value
        End Set
    End Property

    ' Are Handlers 2.0 supported
    Public Property IsHandlers2Supported() As Boolean
        Get
            Return _IsHandlers2Supported
        End Get
        Protected Set(ByVal value As Boolean)
            _IsHandlers2Supported = value
        End Set
    End Property

    '--------------------------------------------------------------------------------
    ' Handling read only schemas
    ' Read-only schema check is performed with a memory set 
    ' to avoid expensive scans of read only schema array 
    ' for every schema in a dataset.

    Public ReadOnly Property ReadOnlySchemas As ISet(Of String)
        Get
            ' This returns the live set and not a copy. Items added by callers affect this
            ' instance, and matching ignores case, so "sys" matches "SYS".
            Return _ReadOnlySchemas
        End Get
    End Property

    '==============================================================================
    ' File filters
    Public Property FileNameFilter() As String
        Get
            Return _FileNameFilter
        End Get
        Protected Set(ByVal value As String)
            _FileNameFilter = value
        End Set
    End Property

    '==============================================================================
    ' SQL name formatting related values
    Public Property ObjectNameFormat() As String
        Get
            Return _ObjectNameFormat
        End Get
        Protected Set(ByVal value As String)
            ' Debug.Assert runs only in debug builds. A release build accepts an empty or Nothing
            ' format, and String.Format later fails on it.
            Debug.Assert(value IsNot Nothing AndAlso value <> "")
            _ObjectNameFormat = value
        End Set
    End Property

    ' Column name format
    Public Property ColumnNameFormat() As String
        Get
            Return _ColumnNameFormat
        End Get
        Protected Set(ByVal value As String)
            ' Same debug-only check as ObjectNameFormat. The value is the format for a single
            ' column name, with {0} for the name.
            Debug.Assert(value IsNot Nothing AndAlso value <> "")
            _ColumnNameFormat = value
        End Set
    End Property

    ' Parameter name format in an SQL statement - DB specific
    Public Property ParameterNameFormat() As String
        Get
            Return _ParameterNameFormat
        End Get
        Protected Set(ByVal value As String)
            _ParameterNameFormat = value
        End Set
    End Property

    ' Name format for parameters passed to SQL executing engine 
    Public Property CodeParameterFormat() As String
        Get
            Return _CodeParameterFormat
        End Get
        Protected Set(ByVal value As String)
            _CodeParameterFormat = value
        End Set
    End Property

    Private Shared Function IsNameUserFriendly(ByVal name As String) As Boolean
        ' Empty or Nothing counts as friendly, so a missing schema never forces the formatted
        ' form.
        If String.IsNullOrEmpty(name) Then
            Return True
        End If
        ' A dot is the only character that makes a name unfriendly.
        Return name.IndexOfAny(New [Char]() {"."c}) < 0
    End Function


    Public Function GetQueryObject(ByVal schema As String, ByVal name As String) As String
        ' Legacy support
        If String.IsNullOrEmpty(name) Then
            Return Nothing
        End If
        schema = DbSqlHelper.RemoveNameBrackets(schema)
        name = DbSqlHelper.RemoveNameBrackets(name)
        ' A dot inside the schema or the name cannot be read back from a plain "schema.name". Such
        ' parts fall back to the formatted form, so each part gets its own ObjectNameFormat. With
        ' a format of "[{0}]", schema "dbo" and name "a.b" become "[dbo].[a.b]".
        If Not IsNameUserFriendly(name) OrElse Not IsNameUserFriendly(schema) Then
            Return GetCanonicObjectInternal(schema, name)
        End If

        ' The schema is dropped when it is empty or when this server has no schemas. The plain
        ' result is then just the name.
        If String.IsNullOrEmpty(schema) OrElse Not IsSchemaSupported Then
            Return name
        Else
            Return schema & "." & name
        End If
    End Function

    Public Function GetCanonicObject(ByVal objectName As String) As String
        If String.IsNullOrEmpty(objectName) Then
            Return Nothing
        End If

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ' The schema and name are filled in by ParseQueryObject through ByRef arguments.
        DbSqlHelper.ParseQueryObject(objectName, schema, name)
        Return GetCanonicObjectInternal(schema, name)
    End Function

    Public Function GetCanonicObject(ByVal schema As String, ByVal name As String) As String
        ' Nothing is returned only when both parts are Nothing. If only one is given, it is still
        ' formatted.
        If schema Is Nothing AndAlso name Is Nothing Then
            Return Nothing
        End If

        schema = DbSqlHelper.RemoveNameBrackets(schema)
        name = DbSqlHelper.RemoveNameBrackets(name)
        Return GetCanonicObjectInternal(schema, name)
    End Function
    Private Function GetCanonicObjectInternal(ByVal schema As String, ByVal name As String) As String
        If schema Is Nothing AndAlso name Is Nothing Then
            Return Nothing
        End If

        ' Without a usable schema, only the name is formatted. A given schema is ignored when
        ' IsSchemaSupported is False.
        If String.IsNullOrEmpty(schema) OrElse Not IsSchemaSupported Then
            Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
        End If
        ' Each part is formatted on its own and the dot stays outside the format. With "[{0}]",
        ' "dbo" and "Orders" become "[dbo].[Orders]", not "[dbo.Orders]".
        Return String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, schema) & "." & String.Format(CultureInfo.InvariantCulture, ObjectNameFormat, name)
    End Function

    '==============================================================================
    ' Regular expression to match a parameter in SQL command
    Public Property SqlParameterPattern() As String
        Get
            Return _SqlParameterPattern
        End Get
        Protected Set(ByVal value As String)
            _SqlParameterPattern = value
        End Set
    End Property

    ' Format for a script calling non-SELECT stored procedures
    Public Property ExecuteProcedureFormat() As String
        Get
            Return _ExecuteProcedureFormat
        End Get
        Protected Set(ByVal value As String)
            _ExecuteProcedureFormat = value
        End Set
    End Property

    ' Default processing formats for different object types
    Protected ReadOnly Property ExecuteFormats() As Dictionary(Of String, String)
        Get
            Return _ExecuteFormats
        End Get
    End Property


    ''' <summary>
    ''' Returns the script format for one object type, such as a procedure call.
    ''' </summary>
    Public Function ExecuteFormat(ByVal objectType As String) As String
        Dim strExecuteFormat As String = Nothing
        ' The lookup ignores case. Any type without an entry gets ExecuteProcedureFormat.
        ' objectType must not be Nothing, since Dictionary.TryGetValue rejects a Nothing key.
        If ExecuteFormats.TryGetValue(objectType, strExecuteFormat) Then
            Return strExecuteFormat
        End If
        Return ExecuteProcedureFormat
    End Function

    '==============================================================================
    ' SQL command related 

    ' A preamble for query at the very beginning of the script (such as SET ANSI_NULLS ON)
    Public Property QueryPreamble() As String
        Get
            Return _QueryPreamble
        End Get
        Protected Set(ByVal value As String)
            _QueryPreamble = value
        End Set
    End Property

    Public Property ScriptGroupTerminator() As String
        Get
            Return _ScriptGroupTerminator
        End Get
        Protected Set(ByVal value As String)
            _ScriptGroupTerminator = value
        End Set
    End Property

    Public Property ScriptBatchTerminator() As String
        Get
            Return _ScriptBatchTerminator
        End Get
        Protected Set(ByVal value As String)
            _ScriptBatchTerminator = value
        End Set
    End Property

    Public Property ScriptPrintCommand() As String
        Get
            Return _ScriptPrintCommand
        End Get
        Protected Set(ByVal value As String)
            _ScriptPrintCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Placeholders are {0} target object, {1} column list and {2} value list. The default ends
    ''' with ";" and a line break, so rows join one per line.
    ''' </summary>
    Public Property InsertRowFormat() As String
        Get
            Return _InsertRowFormat
        End Get
        Protected Set(ByVal value As String)
            _InsertRowFormat = value
        End Set
    End Property


    ''' <summary>
    ''' Placeholders are {0} target object, {1} SET assignments and {2} WHERE condition.
    ''' </summary>
    Public Property UpdateRowFormat() As String
        Get
            Return _UpdateRowFormat
        End Get
        Protected Set(ByVal value As String)
            _UpdateRowFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Placeholders are {0} target object and {1} WHERE condition.
    ''' </summary>
    Public Property DeleteRowFormat() As String
        Get
            Return _DeleteRowFormat
        End Get
        Protected Set(ByVal value As String)
            _DeleteRowFormat = value
        End Set
    End Property

    ''' <summary>
    ''' The default is empty, so no identity statement is added unless a subclass sets one.
    ''' </summary>
    Public Property InsertIdentityOnFormat() As String
        Get
            Return _InsertIdentityOnFormat
        End Get
        Protected Set(ByVal value As String)
            _InsertIdentityOnFormat = value
        End Set
    End Property

    Public Property InsertIdentityOffFormat() As String
        Get
            Return _InsertIdentityOffFormat
        End Get
        Protected Set(ByVal value As String)
            _InsertIdentityOffFormat = value
        End Set
    End Property

    ''' <summary>
    ''' {0} is the total row count. The default is a SQL comment, so it only prints where the script
    ''' tool reads such lines.
    ''' </summary>
    Public Property PrintTotalFormat() As String
        Get
            Return _PrintTotalFormat
        End Get
        Protected Set(ByVal value As String)
            _PrintTotalFormat = value
        End Set
    End Property

    'Parse parameter list
    Friend Function ParamListParser(ByVal schema As String, ByVal name As String, ByVal paramList As String) As String
        ' With no parser assigned, the result is Nothing instead of an error.
        If _ParamListParser Is Nothing Then
            Return Nothing
        End If
        Return _ParamListParser(schema, name, paramList)
    End Function

    Public Property InformationSchemaObjectParameters As String
        Get
            Return _InformationSchemaObjectParameters
        End Get
        Protected Set(ByVal value As String)
            _InformationSchemaObjectParameters = value
        End Set
    End Property


    ' Format of the parameter row in the information schema object parameter query
    Public Property InformationSchemaObjectParameterFormatString As String
        Get
            Return _InformationSchemaObjectParameterFormatString
        End Get
        Protected Set(ByVal value As String)
            _InformationSchemaObjectParameterFormatString = value
        End Set
    End Property

    Friend Function GetInformationSchemaObjectParameters(ByVal schema As String, ByVal name As String, ByVal parameterNames As IList(Of String)) As String
        ' An empty list gives Nothing rather than "()". The list itself must not be Nothing,
        ' because Count is read without a check.
        If parameterNames.Count = 0 Then
            Return Nothing
        End If

        Dim sb As New StringBuilder()
        sb.Append("(")
        For ix As Integer = 0 To parameterNames.Count - 1
            ' UNION ALL is placed only between rows, on a new line. One parameter gives
            ' "(SELECT...)" followed by a line break and ")".
            If ix > 0 Then
                sb.AppendLine()
                sb.Append("UNION ALL ")
            End If

            sb.Append("SELECT")
            ' The format string receives {0} schema, {1} name, {2} the 1-based position, {3} the
            ' parameter name with every "@" removed, and {4} the literal type "variant". That type
            ' name matches the one registered in RegisterVariantDataType. For example, with names
            ' "@id" and "@code", the row values are (1, "id") and (2, "code").
            sb.AppendFormat(CultureInfo.InvariantCulture, InformationSchemaObjectParameterFormatString, schema, name, ix + 1, parameterNames(ix).Replace("@", ""), "variant")
            sb.AppendLine()
        Next
        sb.Append(")")
        Return sb.ToString()
    End Function

    '==============================================================================

    Private Sub CreateDataTypes()
        _DataTypes = New DbDataTypes(Me)
    End Sub


    ' Data types
    Private _DataTypes As DbDataTypes
    Public ReadOnly Property DataTypes As DbDataTypes
        Get
            Return _DataTypes
        End Get
    End Property

    Protected Sub RegisterVariantDataType()
        ' ColumnNameFormat is read at call time. Call this after any subclass change to
        ' ColumnNameFormat, or the registered types keep the earlier value.
        DataTypes.AddDataType("variant", DbExcelType.VariantType, DbType.[Object], "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("Edm.String", DbExcelType.StringType, DbType.[String], "{0}", ColumnNameFormat, True, "{0}", Nothing)
    End Sub
End Class

''' <summary>
''' Gives each server type its configured DbServer.
''' </summary>
Public NotInheritable Class DbServerFactory

    Private Sub New()
    End Sub

    Public Shared ReadOnly TraceProvider As New BooleanSwitch("TraceProvider", "Writes each created provider to the debug output")

    Private Shared ReadOnly Servers As New Dictionary(Of DbServerType, DbServer)

    Public Shared Function GetServer(ByVal serverType As DbServerType) As DbServer
        SyncLock Servers
            Dim server As DbServer = Nothing
            If Not Servers.TryGetValue(serverType, server) Then
                Select Case serverType
                    Case DbServerType.SqlServer : server = New DbServerSqlServer()
                    Case DbServerType.SqlServerCE : server = New DbServerSqlServerCE()
                    Case DbServerType.Oracle : server = New DbServerOracle()
                    Case DbServerType.DB2 : server = New DbServerDB2()
                    Case DbServerType.MySql : server = New DbServerMySql()
                    Case DbServerType.NuoDB : server = New DbServerNuoDB()
                    Case DbServerType.OData : server = New DbServerOData()
                    Case DbServerType.Text : server = New DbServerText()
                    Case Else : server = New DbServer(serverType)
                End Select
                Servers.Add(serverType, server)
            End If
            Return server
        End SyncLock
    End Function

End Class

''' <summary>
''' SQL Server: bracketed names, "GO" between batches, a "," before the port, and a file name
''' (AttachDbFileName) beside the database.
''' </summary>
Friend NotInheritable Class DbServerSqlServer : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.SqlServer)
        Name = "SQL Server"
        _Queries = New DbServerQueriesSqlServer
        PortDelimiter = ","
        IsFileNameSupported = True
        FileNameFilter = "SQL Server Database Files (*.mdf)|*.mdf|All files (*.*)|*.*"
        ObjectNameFormat = "[{0}]"
        ColumnNameFormat = "[{0}]"
        ScriptBatchTerminator = "GO"
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' SQL Server Compact: a .sdf file with an optional password, and no server, database, user name,
''' schema or command timeout.
''' </summary>
Friend NotInheritable Class DbServerSqlServerCE : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.SqlServerCE)
        Name = "SQL Server Compact"
        _Queries = New DbServerQueriesSqlServerCE
        IsServerSupported = False
        IsDatabaseSupported = False
        IsFileNameSupported = True
        IsIntegratedSecuritySupported = False
        IsUserNameSupported = False
        IsCommandTimeoutSupported = False
        IsSchemaSupported = False
        FileNameFilter = "Microsoft SQL Server Compact Databases (*.sdf)|*.sdf|All files (*.*)|*.*"
        ObjectNameFormat = "[{0}]"
        ColumnNameFormat = "[{0}]"
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' Oracle: the server value names the database, so there is no database of its own; OS logon is
''' possible but not the default. A GUID is kept in RAW(16).
''' </summary>
Friend NotInheritable Class DbServerOracle : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.Oracle)
        _Queries = New DbServerQueriesOracle
        IsDatabaseSupported = False
        IsIntegratedSecurityByDefault = False
        ObjectNameFormat = """{0}"""
        ColumnNameFormat = """{0}"""
        DataTypes.AddDataType("RAW", DbExcelType.GuidType, DbType.Binary, "{0}({1})", ColumnNameFormat, True, "HEXTORAW('{0}')", Nothing)
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' DB2: a database must be named to connect, so it is typed rather than listed. A GUID is kept in
''' CHARACTER(36).
''' </summary>
Friend NotInheritable Class DbServerDB2 : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.DB2)
        _Queries = New DbServerQueriesDB2
        IsDatabaseDiscoverable = False
        IsIntegratedSecurityByDefault = False
        ObjectNameFormat = """{0}"""
        ColumnNameFormat = """{0}"""
        ExecuteProcedureFormat = "CALL {0}({1});" & vbCrLf
        DataTypes.AddDataType("CHARACTER", DbExcelType.StringType, DbType.AnsiStringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' MySQL: backtick names, user and password logon, an optional server, and the port as its own
''' "Port=" term, since the drivers do not read "host:port". A GUID is kept in CHAR(36).
''' </summary>
Friend NotInheritable Class DbServerMySql : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.MySql)
        Name = "MySQL"
        _Queries = New DbServerQueriesMySql
        PortDelimiter = ";Port="
        IsServerEmptySupported = True
        IsIntegratedSecuritySupported = False
        ObjectNameFormat = "`{0}`"
        ColumnNameFormat = "`{0}`"
        ExecuteProcedureFormat = "CALL {0}({1});" & vbCrLf
        DataTypes.AddDataType("CHAR", DbExcelType.StringType, DbType.AnsiStringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' NuoDB: user and password logon, an optional server, and a database that is typed.
''' </summary>
Friend NotInheritable Class DbServerNuoDB : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.NuoDB)
        _Queries = New DbServerQueriesNuoDB
        IsServerEmptySupported = True
        IsDatabaseDiscoverable = False
        IsIntegratedSecuritySupported = False
        ObjectNameFormat = """{0}"""
        ColumnNameFormat = """{0}"""
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' OData: the service URL stands for server and database, and there is no user name or password.
''' </summary>
Friend NotInheritable Class DbServerOData : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.OData)
        IsServerSupported = False
        IsDatabaseSupported = False
        IsUserNameSupported = False
        IsPasswordSupported = False
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' Text: a file and nothing else.
''' </summary>
Friend NotInheritable Class DbServerText : Inherits DbServer
    Friend Sub New()
        MyBase.New(DbServerType.Text)
        IsServerSupported = False
        IsDatabaseSupported = False
        IsFileNameSupported = True
        IsIntegratedSecuritySupported = False
        IsUserNameSupported = False
        IsPasswordSupported = False
        FileNameFilter = "Text files (*.txt;*.csv)|*.txt;*.csv|All files (*.*)|*.*"
        RegisterVariantDataType()
    End Sub
End Class

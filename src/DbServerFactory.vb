''' <summary>
''' Gives each server type its configured DbServer.
''' </summary>
Public NotInheritable Class DbServerFactory

    ''' <summary>
    ''' Only shared members follow, so the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A BooleanSwitch reads its setting under the name "TraceProvider" from the configuration's
    ''' switches and is off when none is given.
    ''' </summary>
    Public Shared ReadOnly TraceProvider As New BooleanSwitch("TraceProvider", "Writes each created provider to the debug output")

    ''' <summary>
    ''' Holds one server per type and is filled lazily by GetServer. The dictionary is also the lock
    ''' object, so every read and write of it in this class happens under that lock.
    ''' </summary>
    Private Shared ReadOnly Servers As New Dictionary(Of DbServerType, DbServer)

    ''' <summary>
    ''' Builds the server for a type on first request and then returns that same instance on every
    ''' later call. Callers therefore share one object per type, and its settings are common to all
    ''' of them.
    ''' </summary>
    Public Shared Function GetServer(ByVal serverType As DbServerType) As DbServer
        ' The lock stops two threads from both missing the cache and building a server for the
        ' same type. Without it, the second Dictionary.Add would throw for a duplicate key.
        SyncLock Servers
            Dim server As DbServer = Nothing
            If Not Servers.TryGetValue(serverType, server) Then
                ' Each known type gets its own subclass, whose constructor sets that server's
                ' flags, name formats and data types.
                Select Case serverType
                    Case DbServerType.SqlServer : server = New DbServerSqlServer()
                    Case DbServerType.SqlServerCE : server = New DbServerSqlServerCE()
                    Case DbServerType.Oracle : server = New DbServerOracle()
                    Case DbServerType.DB2 : server = New DbServerDB2()
                    Case DbServerType.MySql : server = New DbServerMySql()
                    Case DbServerType.NuoDB : server = New DbServerNuoDB()
                    Case DbServerType.OData : server = New DbServerOData()
                    Case DbServerType.Text : server = New DbServerText()
                    ' Any other type value gets a plain DbServer carrying only that type and the
                    ' base class defaults.
                    Case Else : server = New DbServer(serverType)
                End Select
                ' The server is cached only after construction succeeds, so a constructor that
                ' throws leaves nothing cached and the next call tries again.
                Servers.Add(serverType, server)
            End If
            ' Returning inside SyncLock still releases the lock as the block is left.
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
        ' Types that leave Name unset, such as Oracle and DB2 here, keep whatever the base
        ' constructor gives.
        Name = "SQL Server"
        _Queries = New DbServerQueriesSqlServer
        ' Unlike MySQL's ";Port=", the port follows a plain comma, as in SQL Server's "host,port"
        ' form.
        PortDelimiter = ","
        IsFileNameSupported = True
        FileNameFilter = "SQL Server Database Files (*.mdf)|*.mdf|All files (*.*)|*.*"
        ' Object and column names are both bracketed, e.g. Orders becomes [Orders].
        ObjectNameFormat = "[{0}]"
        ColumnNameFormat = "[{0}]"
        ScriptBatchTerminator = "GO"
        ' The arguments, as the tests use them, are: type name, Excel type, DbType, declaration
        ' format ({0} is the name and {1} the length, so length 20 gives nvarchar(20)), column
        ' name format, a flag, the literal pattern and a .NET format for dates and times. With
        ' N'{0}', the tests turn "it's" into N'it''s'.
        DataTypes.AddDataType("nvarchar", DbExcelType.StringType, DbType.String, "{0}({1})", ColumnNameFormat, True, "N'{0}'", Nothing)
        DataTypes.AddDataType("varchar", DbExcelType.StringType, DbType.AnsiString, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        ' The max forms are registered under their full names with a fixed declaration, since no
        ' length goes into them.
        DataTypes.AddDataType("nvarchar(max)", DbExcelType.StringType, DbType.String, "nvarchar(max)", ColumnNameFormat, True, "N'{0}'", Nothing)
        DataTypes.AddDataType("varchar(max)", DbExcelType.StringType, DbType.AnsiString, "varchar(max)", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("int", DbExcelType.IntegerType, DbType.Int32, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("float", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' The tests show True written as 1.
        DataTypes.AddDataType("bit", DbExcelType.BooleanType, DbType.Boolean, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' The 'T' and the three fractional digits come from this format, so 2020-01-02 03:04:05
        ' becomes '2020-01-02T03:04:05.000'.
        DataTypes.AddDataType("datetime", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd'T'HH:mm:ss.fff")
        ' A date is written without separators, e.g. '20200102'.
        DataTypes.AddDataType("date", DbExcelType.DateType, DbType.Date, "{0}", ColumnNameFormat, True, "'{0}'", "yyyyMMdd")
        ' A 12:30 TimeSpan becomes '12:30:00.000'.
        DataTypes.AddDataType("time", DbExcelType.TimeType, DbType.Time, "{0}", ColumnNameFormat, True, "'{0}'", "HH:mm:ss.fff")
        ' zzz appends the UTC offset. For a plain Date value, that is the machine's local offset,
        ' which is why the test builds its expected text with the same specifier.
        DataTypes.AddDataType("datetimeoffset", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd'T'HH:mm:ss.fffffffzzz")
        DataTypes.AddDataType("uniqueidentifier", DbExcelType.GuidType, DbType.Guid, "{0}", ColumnNameFormat, True, "'{0}'", Nothing)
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
        DataTypes.AddDataType("nvarchar", DbExcelType.StringType, DbType.String, "{0}({1})", ColumnNameFormat, True, "N'{0}'", Nothing)
        DataTypes.AddDataType("int", DbExcelType.IntegerType, DbType.Int32, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("float", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("bit", DbExcelType.BooleanType, DbType.Boolean, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' No date or time type is registered here, so the tests show a Date written as '2020-01-02
        ' 00:00:00.000' and a 12:30 TimeSpan as '0001-01-01 12:30:00.000', both through this
        ' entry.
        DataTypes.AddDataType("datetime", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss.fff")
        DataTypes.AddDataType("uniqueidentifier", DbExcelType.GuidType, DbType.Guid, "{0}", ColumnNameFormat, True, "'{0}'", Nothing)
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
        ' Names are double-quoted, which makes them case-sensitive in Oracle.
        ObjectNameFormat = """{0}"""
        ColumnNameFormat = """{0}"""
        DataTypes.AddDataType("VARCHAR2", DbExcelType.StringType, DbType.AnsiString, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("INTEGER", DbExcelType.IntegerType, DbType.Int32, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' Here {2} and {3} are precision and scale, so 10 and 2 give NUMBER(10,2). Doubles are
        ' carried as Decimal.
        DataTypes.AddDataType("NUMBER", DbExcelType.DoubleType, DbType.Decimal, "{0}({2},{3})", ColumnNameFormat, True, "{0}", Nothing)
        ' True is written as 1.
        DataTypes.AddDataType("NUMBER(1,0)", DbExcelType.BooleanType, DbType.Boolean, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' The tests show DateTime, Date and TimeSpan values all written with this pattern, e.g.
        ' TO_DATE('2020-01-02 00:00:00', ...) for a date and the 0001-01-01 day for 12:30. The
        ' TIMESTAMP entry below is therefore not the one chosen by value type.
        DataTypes.AddDataType("DATE", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "TO_DATE('{0}', 'YYYY-MM-DD HH24:MI:SS')", "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "TIMESTAMP '{0}'", "yyyy-MM-dd HH:mm:ss.fffffff")
        DataTypes.AddDataType("TIMESTAMP WITH TIME ZONE", DbExcelType.DateTimeOffsetType, DbType.DateTimeOffset, "{0}", ColumnNameFormat, True, "TIMESTAMP '{0}'", "yyyy-MM-dd HH:mm:ss.fffffff zzz")
        ' A GUID goes out as hex without dashes, e.g.
        ' HEXTORAW('0f8fad5bd9cb469fa16570867728950e'). A length of 16 gives RAW(16).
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
        ' {0} is the procedure and {1} its arguments, and each call ends with a semicolon and a
        ' line break.
        ExecuteProcedureFormat = "CALL {0}({1});" & vbCrLf
        DataTypes.AddDataType("VARCHAR", DbExcelType.StringType, DbType.AnsiString, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("INTEGER", DbExcelType.IntegerType, DbType.Int32, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("DOUBLE", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("BOOLEAN", DbExcelType.BooleanType, DbType.Boolean, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' DB2 timestamp text uses dashes and dots, so 2020-01-02 03:04:05 becomes
        ' TIMESTAMP('2020-01-02-03.04.05.000000').
        DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "TIMESTAMP('{0}')", "yyyy-MM-dd-HH.mm.ss.ffffff")
        DataTypes.AddDataType("DATE", DbExcelType.DateType, DbType.Date, "{0}", ColumnNameFormat, True, "DATE('{0}')", "yyyy-MM-dd")
        ' Times use dots as well, so 12:30 becomes TIME('12.30.00').
        DataTypes.AddDataType("TIME", DbExcelType.TimeType, DbType.Time, "{0}", ColumnNameFormat, True, "TIME('{0}')", "HH.mm.ss")
        ' No entry takes GUIDs, and the tests show a Guid written as quoted dashed text, which
        ' fits CHARACTER(36).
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
        ' The port is joined with this text, so it comes out as its own keyword, as in
        ' "Server=localhost;Port=3306".
        PortDelimiter = ";Port="
        IsServerEmptySupported = True
        IsIntegratedSecuritySupported = False
        ' Backticks quote names, e.g. `Orders`.
        ObjectNameFormat = "`{0}`"
        ColumnNameFormat = "`{0}`"
        ExecuteProcedureFormat = "CALL {0}({1});" & vbCrLf
        DataTypes.AddDataType("VARCHAR", DbExcelType.StringType, DbType.String, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("INT", DbExcelType.IntegerType, DbType.Int32, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("DOUBLE", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' The round-trip test reads a True stored in TINYINT(1) back as a Boolean.
        DataTypes.AddDataType("TINYINT(1)", DbExcelType.BooleanType, DbType.Boolean, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' The format has no fractional seconds, so milliseconds are dropped from the literal.
        ' 2020-01-02 03:04:05 becomes TIMESTAMP '2020-01-02 03:04:05'.
        DataTypes.AddDataType("DATETIME", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "TIMESTAMP '{0}'", "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("DATE", DbExcelType.DateType, DbType.Date, "{0}", ColumnNameFormat, True, "DATE '{0}'", "yyyy-MM-dd")
        DataTypes.AddDataType("TIME", DbExcelType.TimeType, DbType.Time, "{0}", ColumnNameFormat, True, "TIME '{0}'", "HH:mm:ss")
        DataTypes.AddDataType("CHAR", DbExcelType.StringType, DbType.AnsiStringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
        RegisterVariantDataType()
    End Sub
End Class

''' <summary>
''' NuoDB: user and password logon, an optional server, and a database that is typed. A GUID is
''' kept in CHAR(36).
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
        ' STRING takes no length, so its declaration is the bare name.
        DataTypes.AddDataType("STRING", DbExcelType.StringType, DbType.String, "{0}", ColumnNameFormat, True, "'{0}'", Nothing)
        DataTypes.AddDataType("INTEGER", DbExcelType.IntegerType, DbType.Int32, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("DOUBLE", DbExcelType.DoubleType, DbType.Double, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        DataTypes.AddDataType("BOOLEAN", DbExcelType.BooleanType, DbType.Boolean, "{0}", ColumnNameFormat, True, "{0}", Nothing)
        ' Dates and times go out as plain quoted text with no typed prefix, e.g. '2020-01-02
        ' 03:04:05'.
        DataTypes.AddDataType("TIMESTAMP", DbExcelType.DateTimeType, DbType.DateTime, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd HH:mm:ss")
        DataTypes.AddDataType("DATE", DbExcelType.DateType, DbType.Date, "{0}", ColumnNameFormat, True, "'{0}'", "yyyy-MM-dd")
        DataTypes.AddDataType("TIME", DbExcelType.TimeType, DbType.Time, "{0}", ColumnNameFormat, True, "'{0}'", "HH:mm:ss")
        DataTypes.AddDataType("CHAR", DbExcelType.StringType, DbType.AnsiStringFixedLength, "{0}({1})", ColumnNameFormat, True, "'{0}'", Nothing)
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
        ' OData and Text register no types of their own, only this call, which every server
        ' constructor here makes last.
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

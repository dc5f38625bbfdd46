' The server each provider gets from DbServerFactory: names, scripts, connection fields and the
' data types that connection strings, the wizard and value conversion rest on (L2, L4, L6, L7).
Public Class DbServerFactoryTests

    <Fact>
    Public Sub SqlServerBracketsNamesAndSplitsScriptsAtGo()
        ' The provider built from the invariant name carries its own server. The last assert shows
        ' that the factory hands out that same instance for the server type.
        Dim server As DbServer = DbProviders.GetProvider("System.Data.SqlClient", "Data Source=srv;Initial Catalog=db;Integrated Security=SSPI").Server
        Assert.Equal(DbServerType.SqlServer, server.ServerType)
        ' The canonic form brackets each dotted part, so "dbo.Orders" becomes "[dbo].[Orders]".
        Assert.Equal("[dbo].[Orders]", server.GetCanonicObject("dbo.Orders"))
        Assert.Equal("dbo.Orders", server.GetQueryObject("[dbo]", "[Orders]"))
        ' The query form drops brackets where a part needs none. It keeps them around "a.b", whose
        ' dot would otherwise read as a separator.
        Assert.Equal("[dbo].[a.b]", server.GetQueryObject("dbo", "a.b"))
        ' The script is split at the server's batch terminator, GO here. Trim then takes off the
        ' line breaks left around each command.
        Dim commands = DbSqlScriptParser.ParseStandardScriptToCommands("SELECT 1" & vbCrLf & "GO" & vbCrLf & "SELECT 2" & vbCrLf, server.ScriptBatchTerminator, server.ScriptPrintCommand)
        Assert.Equal(New String() {"SELECT 1", "SELECT 2"}, commands.Select(Function(c) c.CommandText.Trim()).ToArray())
        Assert.Same(server, DbServerFactory.GetServer(DbServerType.SqlServer))
    End Sub

    <Fact>
    Public Sub SqlServerCompactTakesAFileAndNoServer()
        Dim connection As New DbObjectConnection()
        ' The file name comes from Data Source. There is no server name and no integrated
        ' security, and the credentials count as complete without any user.
        connection.SetConnectionString("System.Data.SqlServerCe.4.0", "Data Source=C:\db\a.sdf")
        Assert.Equal("C:\db\a.sdf", connection.FileName)
        Assert.Null(connection.Server)
        Assert.False(connection.IntegratedSecurity)
        Assert.True(connection.IsDatabaseCredentialsOk)
        Dim server As DbServer = connection.Provider.Server
        ' The .sdf name matches the first entry of the server's file filter.
        Assert.Equal(1, PageConnectDB.GetFilterIndex(server.FileNameFilter, "a.sdf"))
        ' The schema part is dropped and only "[Orders]" is kept.
        Assert.Equal("[Orders]", server.GetCanonicObject("dbo.Orders"))
    End Sub

    <Fact>
    Public Sub MySqlKeepsItsPortTermAndLogon()
        Dim connection As New DbObjectConnection()
        connection.SetConnectionString("MySql.Data.MySqlClient", "Server=localhost;Port=3307;Database=cmtest;User ID=u;Password=p")
        Assert.False(connection.IntegratedSecurity)
        Assert.True(connection.IsDatabaseCredentialsOk)
        ' The server key joins the server type and the host, leaving out the port and the
        ' database.
        Assert.Equal("MySql.localhost", connection.ServerKey)
        ' The Excel connection string keeps port 3307 right after the host.
        Assert.Contains("Server=localhost;Port=3307;", connection.ExcelConnectionString)
        Assert.Equal("`cmtest`.`t`", connection.Provider.Server.GetCanonicObject("cmtest.t"))
    End Sub

    <Fact>
    Public Sub GuidValuesUseEachServersGuidType()
        Dim value As New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")
        Dim oracle = DbServerFactory.GetServer(DbServerType.Oracle).DataTypes
        Assert.Equal("RAW", oracle.GetDataTypeProperties(DbExcelType.GuidType).DataType)
        ' Oracle stores a Guid as RAW and writes it through HEXTORAW with its 32 hex digits,
        ' dashes removed.
        Assert.Equal("HEXTORAW('0f8fad5bd9cb469fa16570867728950e')", oracle.ExcelValueToSqlValueByType(value))
        Assert.Equal("CHARACTER", DbServerFactory.GetServer(DbServerType.DB2).DataTypes.GetDataTypeProperties(DbExcelType.GuidType).DataType)
        Dim mySql = DbServerFactory.GetServer(DbServerType.MySql).DataTypes
        ' MySQL uses CHAR with the length taken from the first argument, and writes the Guid as a
        ' quoted string with its dashes.
        Assert.Equal("CHAR(36)", mySql.GetDataTypeProperties(DbExcelType.GuidType).FormatDataType("36", Nothing, Nothing))
        Assert.Equal("'0f8fad5b-d9cb-469f-a165-70867728950e'", mySql.ExcelValueToSqlValueByType(value))
        ' Even with every lookup argument Nothing, the properties quote a selected field in
        ' backticks.
        Assert.Equal("`c`", mySql.GetDataTypeProperties(Nothing, Nothing, Nothing, Nothing).FormatSelectField("c"))
    End Sub

End Class

Imports Microsoft.Win32

' L1: provider names and connection strings classified; L2: connection strings built from their
' parts and read back, for each provider class and server type.
Public Class LibraryProviderTests

    <Theory>
    <InlineData(Nothing, "Provider=SQLOLEDB;Data Source=s", "System.Data.OleDb", "Provider=SQLOLEDB", DbProviderClassType.OleDb, DbProviderType.SqlServerOleDb, DbServerType.SqlServer)>
    <InlineData(Nothing, "Provider=SQLNCLI10;Data Source=s", "System.Data.OleDb", "Provider=SQLNCLI10", DbProviderClassType.OleDb, DbProviderType.SqlServerOleDb10, DbServerType.SqlServer)>
    <InlineData(Nothing, "Data Source=o;Provider=OraOLEDB.Oracle", "System.Data.OleDb", "Provider=OraOLEDB.Oracle", DbProviderClassType.OleDb, DbProviderType.OracleOleDb, DbServerType.Oracle)>
    <InlineData(Nothing, "Driver={SQL Server Native Client 11.0};Server=s", "System.Data.Odbc", "Driver=SQL Server Native Client 11.0", DbProviderClassType.Odbc, DbProviderType.SqlServerOdbc11, DbServerType.SqlServer)>
    <InlineData(Nothing, "Driver={MySQL ODBC 5.1 Driver};Server=s", "System.Data.Odbc", "Driver=MySQL ODBC 5.1 Driver", DbProviderClassType.Odbc, DbProviderType.MySqlOdbc, DbServerType.MySql)>
    <InlineData(Nothing, "Driver={No Such Driver};Server=s", "System.Data.Odbc", "", DbProviderClassType.Odbc, DbProviderType.Unknown, DbServerType.Unknown)>
    <InlineData(Nothing, "Provider=NoSuchProvider;Data Source=s", "System.Data.OleDb", "", DbProviderClassType.OleDb, DbProviderType.Unknown, DbServerType.Unknown)>
    <InlineData(Nothing, "DSN=NoSuchDsnL1;UID=u", "System.Data.Odbc", "DSN=NoSuchDsnL1", DbProviderClassType.Dsn, DbProviderType.Unknown, DbServerType.Unknown)>
    <InlineData("System.Data.SqlClient", "Data Source=s;Initial Catalog=d", "System.Data.SqlClient", "System.Data.SqlClient", DbProviderClassType.Net, DbProviderType.SqlServerNet, DbServerType.SqlServer)>
    <InlineData("MySql.Data.MySqlClient", "Server=s", "MySql.Data.MySqlClient", "MySql.Data.MySqlClient", DbProviderClassType.Net, DbProviderType.MySqlNet, DbServerType.MySql)>
    <InlineData(Nothing, "IBM.Data.DB2.iSeries;Server=s", "IBM.Data.DB2.iSeries", "IBM.Data.DB2.iSeries", DbProviderClassType.Net, DbProviderType.DB2Net, DbServerType.DB2)>
    <InlineData("System.Data.SqlServerCe.4.0", "Data Source=a.sdf", "System.Data.SqlServerCe.4.0", "System.Data.SqlServerCe.4.0", DbProviderClassType.Net, DbProviderType.SqlServerCeNet, DbServerType.SqlServerCE)>
    <InlineData(Nothing, "Galtario.Data.OData;Data Source=http://h/svc", "Galtario.Data.Web", "Galtario.Data.Web", DbProviderClassType.Web, DbProviderType.GaltarioWeb, DbServerType.OData)>
    <InlineData("Galtario.Data.Text", "Data Source=a.csv", "Galtario.Data.Text", "Galtario.Data.Text", DbProviderClassType.Text, DbProviderType.GaltarioText, DbServerType.Text)>
    <InlineData(Nothing, Nothing, "", "", DbProviderClassType.NotInitialized, DbProviderType.NotInitialized, DbServerType.NotInitialized)>
    Public Sub ClassifiesProviderNamesAndConnectionStrings(providerName As String, connectionString As String, name As String, id As String, classType As DbProviderClassType, providerType As DbProviderType, serverType As DbServerType)
        ' With no provider name, the provider is read from the string. That can be the Provider
        ' key, a Driver key with its braces removed, a DSN key, or a leading segment such as
        ' "IBM.Data.DB2.iSeries". An unknown OLE DB provider or ODBC driver gives an empty ID and
        ' Unknown types. An unknown DSN keeps "DSN=name" as its ID with the Dsn class. Nothing for
        ' both arguments gives empty strings and NotInitialized.
        Dim p = DbProviders.GetProvider(providerName, connectionString)
        ' Enums are compared as text, so a failure names the wrong member.
        Assert.Equal({name, id, classType.ToString(), providerType.ToString(), serverType.ToString()},
                     {p.ProviderName, p.ProviderID, p.ProviderClassType.ToString(), p.ProviderType.ToString(), p.Server.ServerType.ToString()})
    End Sub

    <Fact>
    Public Sub ProviderListHoldsInstalledNetProvidersAndTheWebAndTextProviders()
        Dim list = DbProviders.ProviderList()
        ' Single also checks that the MySQL .NET provider is listed exactly once.
        Dim mySql = list.Single(Function(p) p.ProviderType = DbProviderType.MySqlNet)
        Assert.True(mySql.Installed)
        Assert.Contains(list, Function(p) p.ProviderType = DbProviderType.SqlServerNet AndAlso p.Installed)
        ' The web and text providers are listed whether or not anything else is installed.
        Assert.Contains(list, Function(p) p.ProviderType = DbProviderType.GaltarioWeb)
        Assert.Contains(list, Function(p) p.ProviderType = DbProviderType.GaltarioText)
        ' No installed entry may be left with an Unknown server type.
        Assert.DoesNotContain(list, Function(p) p.Installed AndAlso p.Server.ServerType = DbServerType.Unknown)
        ' The table is rebuilt, and later look-ups find the listed entries.
        Assert.Same(mySql, DbProviders.GetProvider("MySql.Data.MySqlClient"))
    End Sub

    <Fact>
    Public Sub UserDsnIsListedAndClassifiedByItsDriver()
        ' The random eight-digit suffix keeps the DSN name apart from any user DSN already in the
        ' registry.
        Dim dsn As String = "CmTestDsn" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A user DSN is a value under "ODBC Data Sources" naming its driver, plus a subkey of the
        ' same name holding its settings.
        Dim sources = Registry.CurrentUser.CreateSubKey("Software\ODBC\ODBC.INI\ODBC Data Sources")
        Dim key = Registry.CurrentUser.CreateSubKey("Software\ODBC\ODBC.INI\" & dsn)
        Try
            ' The driver name "SQL Server" is what classifies the DSN as SqlServerOdbc.
            sources.SetValue(dsn, "SQL Server")
            key.SetValue("Server", "dsnhost")
            key.SetValue("Database", "dsndb")
            key.SetValue("Trusted_Connection", "Yes")
            ' GetProviders lists each DSN under the key "DSN=name".
            Assert.Contains(DbProviderList.GetProviders(), Function(kv) kv.Key = "DSN=" & dsn)
            Dim p = DbProviders.GetProvider("DSN=" & dsn & ";UID=u")
            Assert.Equal({"DSN=" & dsn, "Dsn", "SqlServerOdbc", "SqlServer"}, {p.ProviderID, p.ProviderClassType.ToString(), p.ProviderType.ToString(), p.Server.ServerType.ToString()})
            Assert.Equal({"dsnhost", "dsndb"}, {p.DsnServer, p.DsnDatabase})
            ' Trusted_Connection=Yes in the DSN reads as integrated security.
            Assert.True(p.DsnIntegratedSecurity)
            ' Server and database the DSN holds are not written again.
            Dim c As New DbObjectConnection()
            c.SetConnectionString(Nothing, "DSN=" & dsn & ";Server=other;Database=db2;UID=u;Pwd=p")
            ' Besides dropping Server and Database, the remaining keys come out with Pwd before
            ' UID.
            Assert.Equal("DSN=" & dsn & ";Pwd=p;UID=u", c.DatabaseConnectionString)
        Finally
            ' False means no exception when the value is already gone.
            sources.DeleteValue(dsn, False)
            sources.Close()
            ' Both keys are closed before the DSN subkey tree is deleted.
            key.Close()
            Registry.CurrentUser.DeleteSubKeyTree("Software\ODBC\ODBC.INI\" & dsn)
        End Try
    End Sub

    <Theory>
    <InlineData("System.Data.SqlClient", "Data Source=srv\SQLEXPRESS;Initial Catalog=db;User ID=u;Password=p;Encrypt=True", "srv\SQLEXPRESS|db||u|p", "Data Source=srv\SQLEXPRESS;Initial Catalog=db;Password=p;User ID=u;Encrypt=True", "System.Data.SqlClient;Data Source=srv\SQLEXPRESS;Initial Catalog=db;Password=p;User ID=u;Encrypt=True")>
    <InlineData(Nothing, "Provider=SQLOLEDB;Data Source=srv,1500;Initial Catalog=db;Integrated Security=SSPI", "srv,1500|db|||", "Provider=SQLOLEDB;Data Source=srv,1500;Initial Catalog=db;Integrated Security=SSPI", "OLEDB;Provider=SQLOLEDB;Data Source=srv,1500;Initial Catalog=db;Integrated Security=SSPI;Persist Security Info=True")>
    <InlineData(Nothing, "Driver={SQL Server};Server=srv;Database=db;UID=u;Pwd=p", "srv|db||u|p", "Driver=SQL Server;Server=srv;Database=db;Pwd=p;UID=u", "ODBC;Driver=SQL Server;Server=srv;Database=db;Pwd=p;UID=u")>
    <InlineData("MySql.Data.MySqlClient", "Server=localhost;User ID=cmtest;Password=pw;Database=cmtest", "localhost|cmtest||cmtest|pw", "Server=localhost;Password=pw;User ID=cmtest;Database=cmtest", "MySql.Data.MySqlClient;Server=localhost;Password=pw;User ID=cmtest;Database=cmtest")>
    <InlineData("Oracle.DataAccess.Client", "Data Source=(DESCRIPTION=(ADDRESS_LIST=(ADDRESS=(PROTOCOL=TCP)(HOST=db1)(PORT=1600)))(CONNECT_DATA=(SERVICE_NAME=orcl)));User ID=u;Password=p", "db1:1600/orcl|||u|p", "Data Source=db1:1600/orcl;Password=p;User ID=u", "Oracle.DataAccess.Client;Data Source=db1:1600/orcl;Password=p;User ID=u")>
    <InlineData(Nothing, "Provider=IBMDADB2;Data Source=db;Location=host;User ID=u;Password=p", "host|db||u|p", "Provider=IBMDADB2;Pwd=p;User ID=u;Data Source=db;Location=host;Mode=ReadWrite", "OLEDB;Provider=IBMDADB2;Pwd=p;User ID=u;Data Source=db;Location=host;Mode=ReadWrite;Persist Security Info=True")>
    <InlineData(Nothing, "Driver={IBM DB2 ODBC DRIVER};Hostname=host;Port=50001;Protocol=TCPIP;Database=db;UID=u;Pwd=p", "host:50001|db||u|p", "Driver=IBM DB2 ODBC DRIVER;Hostname=host;Port=50001;Protocol=TCPIP;Database=db;Pwd=p;UID=u;LONGDATACOMPAT=1", "ODBC;Driver=IBM DB2 ODBC DRIVER;Hostname=host;Port=50001;Protocol=TCPIP;Database=db;Pwd=p;UID=u;LONGDATACOMPAT=1")>
    <InlineData("System.Data.SqlServerCe.4.0", "Data Source=C:\db\a.sdf;Password=p", "||C:\db\a.sdf||p", "Data Source=C:\db\a.sdf;Password=p", "System.Data.SqlServerCe.4.0;Data Source=C:\db\a.sdf;Password=p")>
    <InlineData("Galtario.Data.Text", "Data Source=a.csv", "||a.csv||", "Galtario.Data.Text;Data Source=a.csv", "Galtario.Data.Text;Data Source=a.csv")>
    Public Sub ConnectionStringsAreReadIntoPartsAndBuiltBack(providerName As String, connectionString As String, parts As String, databaseString As String, excelString As String)
        Dim c As New DbObjectConnection()
        ' The parts read back are Server, Database, FileName, UserName and Password. File-based
        ' providers put Data Source into FileName. The Oracle descriptor collapses to
        ' host:port/service, and the DB2 ODBC host and port join as "host:50001".
        c.SetConnectionString(providerName, connectionString)
        Assert.Equal(parts, String.Join("|", c.Server, c.Database, c.FileName, c.UserName, c.Password))
        ' The rebuilt string puts the password before the user ID and drops ODBC braces. For
        ' IBMDADB2 the password key becomes Pwd and Mode=ReadWrite is added. The DB2 ODBC string
        ' gets LONGDATACOMPAT=1.
        Assert.Equal(databaseString, c.DatabaseConnectionString)
        ' The Excel string starts with the provider name, or "OLEDB;" or "ODBC;" for those
        ' classes. OLE DB strings also gain Persist Security Info=True.
        Assert.Equal(excelString, c.ExcelConnectionString)
        ' A string built from the parts reads back to the same parts.
        Dim c2 As New DbObjectConnection()
        c2.ExcelConnectionString = c.ExcelConnectionString
        ' Assigning the Excel string parses it again, so each provider's string must round-trip to
        ' the same five parts.
        Assert.Equal(parts, String.Join("|", c2.Server, c2.Database, c2.FileName, c2.UserName, c2.Password))
    End Sub

    <Fact>
    Public Sub ODataConnectionStringKeepsItsServiceParts()
        Dim c As New DbObjectConnection()
        Dim changed As New List(Of String)
        ' Records each property name raised, in order.
        AddHandler c.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        ' The quoted Accept value keeps its semicolon, and "yes" reads as HasMetadata True.
        c.ExcelConnectionString = "Galtario.Data.OData;Service Document Url=http://h/svc;HasMetadata=yes;OAuth Provider=AAD;Accept=""a;b"""
        Assert.Equal({"http://h/svc", "AAD", "a;b"}, {c.ServiceUrl, c.AuthProvider, c.Accept})
        Assert.True(c.HasMetadata)
        changed.Clear()
        c.Scope = "read"
        ' Changing one part raises that property first, then the Excel string, then the database
        ' string.
        Assert.Equal({"Scope", "ExcelConnectionString", "DatabaseConnectionString"}, changed)
        ' Rebuilding gives the web provider's name and copies the service URL into Data Source.
        ' HasMetadata is written as True, Scope is placed after the OAuth provider, and Accept is
        ' quoted again because of its semicolon.
        Assert.Equal("Galtario.Data.Web;Data Source=http://h/svc;Service Document Url=http://h/svc;HasMetadata=True;OAuth Provider=AAD;Scope=read;Accept=""a;b""", c.ExcelConnectionString)
        ' For this provider both strings are identical.
        Assert.Equal(c.ExcelConnectionString, c.DatabaseConnectionString)
    End Sub

End Class

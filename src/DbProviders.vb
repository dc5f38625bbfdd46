Imports System.Data.Odbc
Imports System.Data
Imports System.Globalization
Imports System.Collections.Generic

''' <summary>
''' This class holds only shared members. The private constructor keeps it from being instanced,
''' and every provider handed out comes from one table keyed by provider ID.
''' </summary>
Public NotInheritable Class DbProviders
    Private Sub New()
    End Sub

    ' static members
    Private Const WebDataProviderName = "Galtario.Data.Web"
    Private Const TextDataProviderName = "Galtario.Data.Text"
    Private Const OracleNetProviderName = "Oracle.DataAccess.Client"
    Private Const MySqlProviderName = "MySql.Data.MySqlClient"
    Private Const SqlServerCeProviderName = "System.Data.SqlServerCe.4.0"
    Private Const NuoDBProviderName = "NuoDb.Data.Client"

    Private Shared _SqlServerOleDbProvider As DbProvider
    Private Shared _SqlServerNetProvider As DbProvider
    Private Shared _SqlServerCeNetProvider As DbProvider
    Private Shared _WebProvider As DbProvider
    Private Shared _TextProvider As DbProvider
    Private Shared _NotInitializedProvider As DbProvider


    ''' <summary>
    ''' This holds the last call's inputs and result. The inputs are compared ordinally, so a
    ''' change in case misses here even though the table lookup ignores case.
    ''' </summary>
    Private Shared LastProviderName As String = Nothing, _
        LastConnectionString As String = Nothing, _
        LastProvider As DbProvider = Nothing

    ''' <summary>
    ''' Keys are provider IDs compared without case: "Provider=" plus an OLE DB moniker,
    ''' "Driver=" plus an ODBC driver name, "DSN=" plus a DSN name, or a managed provider name.
    ''' Unrecognized strings, whose ID is empty, are not kept here.
    ''' </summary>
    Private Shared _ProviderTable As Dictionary(Of String, DbProvider) = New Dictionary(Of String, DbProvider)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Once this is set, ProviderList answers from the table without reading the installed
    ''' drivers again.
    ''' </summary>
    Private Shared _ProvidersLoaded As Boolean = False

    Public Shared Function GetProvider(ByVal connectionString As String) As DbProvider
        ' No provider name is passed, so only the connection string decides the provider.
        Return GetProvider(Nothing, connectionString)
    End Function
    Public Shared Function GetProvider(ByVal providerName As String, ByVal connectionString As String) As DbProvider

        If (String.IsNullOrEmpty(connectionString) AndAlso
            String.IsNullOrEmpty(providerName)) Then
            ' return NotInitialized provider if both are empty
            If DbServerFactory.TraceProvider.Enabled Then
            End If
            ' Both-empty input returns the shared NotInitialized instance and leaves the saved
            ' last call untouched.
            Return NotInitializedProvider
        End If

        'just a little performance tweak that comes useful when a large dataset is being imported
        If Not LastProvider Is Nothing AndAlso
            String.Equals(LastConnectionString, connectionString, StringComparison.Ordinal) AndAlso
            String.Equals(LastProviderName, providerName, StringComparison.Ordinal) Then
            Return LastProvider
        End If

        ' These are saved before parsing, so a repeat call with the same inputs returns at
        ' once. The caller's providerName is kept here, not the normalized one.
        LastProviderName = providerName
        LastConnectionString = connectionString
        ' Table keys are provider IDs, so a string that already is an ID, such as
        ' "Provider=SQLOLEDB" or "System.Data.SqlClient", is found here without parsing. On a
        ' miss TryGetValue sets LastProvider to Nothing, which keeps the fast path above off
        ' until a provider is stored below.
        If connectionString IsNot Nothing AndAlso _ProviderTable.TryGetValue(connectionString, LastProvider) Then Return LastProvider

        Dim providerID As String = Nothing, providerClassType As DbProviderClassType, providerType As DbProviderType, serverType As DbServerType

        ' parse connection string here and initialize variables
        ParseConnectionString(providerName, connectionString, providerID, providerClassType, providerType, serverType)

        ' Every parse branch leaves providerID non-Nothing, which the dictionary needs as a
        ' key. Unrecognized strings get an empty ID, so each gets a provider of its own name
        ' and types that is not stored.
        If providerID.Length = 0 OrElse Not _ProviderTable.TryGetValue(providerID, LastProvider) Then
            ' providerName went ByRef through the parsers, so the stored name is the
            ' normalized one, for example "System.Data.OleDb". LastProviderName keeps what the
            ' caller passed.
            LastProvider = New DbProvider(providerName, providerID, providerClassType, providerType, serverType)
            If providerID.Length > 0 Then _ProviderTable.Add(providerID, LastProvider)
        End If
        Return LastProvider
    End Function
    'Get tag value from a connection string term
    <System.Diagnostics.DebuggerStepThrough()>
    Private Shared Function GetTerm(s As String, name As String) As String
        ' The name is found by plain substring search, first match, ignoring case, with no
        ' check that the match starts a key. A value in quotes or braces runs to the closing
        ' mark and may hold semicolons. Otherwise it runs to the first semicolon or the end.
        ' Example: "Driver={SQL Server};Server=x" gives "SQL Server". An absent name, an empty
        ' rest, or an unclosed quote or brace gives an empty string.
        Dim startPos As Int32 = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        If startPos < 0 Then Return String.Empty
        s = s.Substring(startPos + name.Length).Trim()
        If String.IsNullOrEmpty(s) Then Return String.Empty
        ' The rest is non-empty here, so its first character exists.
        If s.Substring(0, 1) = """" Then
            'value contained in quotes
            If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then Return String.Empty
            s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim()
        ElseIf s.Substring(0, 1) = "{" Then
            If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then Return String.Empty
            s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim()
        ElseIf s.IndexOf(";"c) >= 0 Then
            'value terminated by semicolon
            s = s.Substring(0, s.IndexOf(";"c)).Trim()
        End If
        ' A double quote left at the end after the cuts above is dropped, so a value followed
        ' by a stray quote still comes back bare.
        If s.EndsWith("""", StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 1).Trim()
        Return s
    End Function

    Public Shared ReadOnly Property SqlServerOleDbProvider As DbProvider
        Get
            ' These properties pass a bare ID through GetProvider, so they return the same
            ' table entry as any connection string that parses to that ID. Each call that
            ' builds one also replaces LastProvider.
            _SqlServerOleDbProvider = If(_SqlServerOleDbProvider, GetProvider("Provider=SQLOLEDB"))
            Return _SqlServerOleDbProvider
        End Get
    End Property
    Public Shared ReadOnly Property SqlServerNetProvider As DbProvider
        Get
            _SqlServerNetProvider = If(_SqlServerNetProvider, GetProvider("System.Data.SqlClient"))
            Return _SqlServerNetProvider
        End Get
    End Property
    Public Shared ReadOnly Property SqlServerCeNetProvider As DbProvider
        Get
            _SqlServerCeNetProvider = If(_SqlServerCeNetProvider, GetProvider(SqlServerCeProviderName))
            Return _SqlServerCeNetProvider
        End Get
    End Property
    Public Shared ReadOnly Property WebProvider As DbProvider
        Get
            _WebProvider = If(_WebProvider, GetProvider(WebDataProviderName))
            Return _WebProvider
        End Get
    End Property
    Public Shared ReadOnly Property TextProvider As DbProvider
        Get
            _TextProvider = If(_TextProvider, GetProvider(TextDataProviderName))
            Return _TextProvider
        End Get
    End Property
    Public Shared ReadOnly Property NotInitializedProvider As DbProvider
        Get
            ' This is built directly rather than through GetProvider, so it is never stored in
            ' the table and never appears in ProviderList.
            _NotInitializedProvider = If(_NotInitializedProvider, New DbProvider(String.Empty, String.Empty, DbProviderClassType.NotInitialized, DbProviderType.NotInitialized, DbServerType.NotInitialized))
            Return _NotInitializedProvider
        End Get
    End Property

    Private Shared Sub ParseOleDbString(ByRef providerName As String, connectionString As String, ByRef providerID As String, ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        ' ConnectionStrings properties should check if the providerID is registered in the _providerTable
        ' otherwice it will be re-created anytime
        providerName = "System.Data.OleDb"
        ' A missing Provider term leaves an empty ID, and "Provider=" is still put in front of
        ' it at the end, giving "Provider=". Only unrecognized monikers return with an empty
        ' ID. Example: "Provider=SQLOLEDB;Data Source=x" gives "Provider=SQLOLEDB".
        providerID = GetTerm(connectionString, "Provider=")
        providerClassType = DbProviderClassType.OleDb
        ' StartsWith matches prefixes, so the order of these tests matters. SQLNCLI10 must be
        ' tested before SQLNCLI, or every SQLNCLI10 moniker would be typed SqlServerOleDb11.
        If String.IsNullOrEmpty(providerID) Then
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        ElseIf providerID.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOleDb
        ElseIf providerID.StartsWith("SQLNCLI10", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOleDb10
        ElseIf providerID.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOleDb11
        ElseIf providerID.StartsWith("ORAOLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
            providerType = DbProviderType.OracleOleDb
            'This is the name of the generic Oracle OLEDB Provider from Microsoft  that's distributed with SQL Server
            'http://support.microsoft.com/kb/244661
            'http://msdn.microsoft.com/en-us/library/ms974559.aspx
        ElseIf providerID.StartsWith("MSDAORA", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.Oracle
            providerType = DbProviderType.OracleOleDbMS
        ElseIf providerID.StartsWith("IBMDADB2", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
            providerType = DbProviderType.DB2OleDb
        ElseIf providerID.StartsWith("DB2OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.DB2
            providerType = DbProviderType.DB2OleDbMS
        ElseIf providerID.StartsWith("MICROSOFT.SQLSERVER.CE.OLEDB", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServerCE
            providerType = DbProviderType.SqlServerCeOleDb
        Else
            'If the providerID is not one of the known ones, then the ID is left empty
            providerID = ""
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
            Return
        End If
        'The providerID is always the string "Provider="+the provider name:
        providerID = "Provider=" + providerID
    End Sub
    Private Shared Sub ParseOdbcString(ByRef providerName As String, connectionString As String, ByRef providerID As String, ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        ' ConnectionStrings properties should check if the providerID is registered in the _providerTable
        ' otherwice it will be re-created anytime
        providerName = "System.Data.Odbc"
        providerID = GetTerm(connectionString, "Driver=")
        providerClassType = DbProviderClassType.Odbc
        ' Longer prefixes come first. "SQL SERVER" would also match both Native Client names,
        ' so moving it up would change their types.
        If String.IsNullOrEmpty(providerID) Then
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        ElseIf providerID.StartsWith("SQL SERVER NATIVE CLIENT 10", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOdbc10

        ElseIf providerID.StartsWith("SQL SERVER NATIVE CLIENT", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOdbc11

        ElseIf providerID.StartsWith("SQL SERVER", StringComparison.OrdinalIgnoreCase) Then
            serverType = DbServerType.SqlServer
            providerType = DbProviderType.SqlServerOdbc

        ElseIf providerID.StartsWith("MICROSOFT ODBC FOR ORACLE", StringComparison.OrdinalIgnoreCase) Then
            ' ODBC for Oracle
            serverType = DbServerType.Oracle
            providerType = DbProviderType.OracleOdbcMS
        ElseIf providerID.StartsWith("IBM DB2 ODBC DRIVER", StringComparison.OrdinalIgnoreCase) Then
            'The IBM driver for DB2
            serverType = DbServerType.DB2
            providerType = DbProviderType.DB2Odbc
            'http://www-01.ibm.com/support/knowledgecenter/SSEPEK_10.0.0/apis/src/tpc/db2z_datatypes.html
        ElseIf providerID.StartsWith("MySQL ODBC", StringComparison.OrdinalIgnoreCase) Then
            'For the MySQL Connector ODBC Driver 
            '"MySQL ODBC 3.51 Driver"
            '"MySQL ODBC 5.1 Driver"
            '"MySQL ODBC 5.2 ANSI Driver"
            serverType = DbServerType.MySql
            providerType = DbProviderType.MySqlOdbc
            'The MariaDB ODBC connector always uses names in form:
            '"MariaDB ODBC 2.0 Driver"
        ElseIf providerID.StartsWith("MariaDB ODBC", StringComparison.OrdinalIgnoreCase) Then
            ' MariaDB and NuoDB drivers stay Unknown but keep their "Driver=" ID, so each gets
            ' its own table entry. ProviderList still skips them because their server type is
            ' Unknown.
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        ElseIf providerID.StartsWith("NuoDB ODBC", StringComparison.OrdinalIgnoreCase) Then
            ' "NuoDB ODBC Driver [Create DSN to Configure]"
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
        Else
            serverType = DbServerType.Unknown
            providerType = DbProviderType.Unknown
            ' otherwice check if an ODBC Driver is registered:
            Dim driverFile As String = OdbcTools.OdbcDriverFile(providerID)
            ' Names not matched above are looked up among registered ODBC drivers, and the
            ' driver file decides. Any name backed by SQORA32.DLL is typed OracleOdbc. The
            ' file name is upper-cased in the invariant culture, so the test does not depend
            ' on the machine's culture.
            If String.IsNullOrEmpty(driverFile) Then
                'the Driver is not known/registered
                providerID = ""
                Return
            ElseIf driverFile.ToUpper(Globalization.CultureInfo.InvariantCulture).Contains("SQORA32.DLL") Then
                'Oracle ODBC
                'DRIVER={Microsoft ODBC for Oracle};UID=user;PWD=******;SERVER=myserver;
                'DRIVER={Oracle in XE};UID=user;PWD=******;DBQ=mydb;
                'The original windows standard ODBC driver or the ODACODBC.DLL install with the Oracle client
                serverType = DbServerType.Oracle
                providerType = DbProviderType.OracleOdbc
            Else
                providerID = ""
                Return
            End If
        End If
        ' A missing Driver term reaches here too and becomes "Driver=". Unregistered or
        ' unmatched driver files have already returned with an empty ID. Example: "Driver={SQL
        ' Server};Server=x" gives "Driver=SQL Server".
        providerID = "Driver=" + providerID

    End Sub
    Private Shared Sub ParseDsnString(ByRef providerName As String, connectionString As String, ByRef providerID As String, ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        ' An unregistered DSN still gets providerName "System.Data.Odbc" and Unknown types.
        Dim dsnName As String = GetTerm(connectionString, "DSN="),
        DriverName As String = OdbcTools.DsnDriver(dsnName)
        If String.IsNullOrEmpty(DriverName) Then
            'the DSN is not registered
            providerName = "System.Data.Odbc"
            providerType = DbProviderType.Unknown
            serverType = DbServerType.Unknown
        Else
            'ConnectionStrings properties should check if the providerID is registered in the _providerTable
            ParseOdbcString(providerName, "Driver=" + DriverName, providerID, providerClassType, providerType, serverType)
        End If
        ' This is set after the driver parse, so the DSN ID and the Dsn class type replace
        ' whatever ParseOdbcString chose. Each DSN name, registered or not, gets its own
        ' entry. Example: "DSN=Sales;UID=u" gives "DSN=Sales".
        providerID = "DSN=" + dsnName
        providerClassType = DbProviderClassType.Dsn
    End Sub
    Private Shared Sub ParseNetString(ByRef providerName As String, connectionString As String, ByRef providerID As String, ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        ' ConnectionStrings properties should check if the providerID is registered in the _providerTable
        ' otherwice it will be re-created anytime
        If String.IsNullOrEmpty(providerName) Then providerName = ""
        ' Nothing becomes an empty string, so the Equals, IndexOf and StartsWith calls below
        ' cannot throw.
        If String.IsNullOrEmpty(connectionString) Then connectionString = ""
        ' Each managed name is accepted as providerName or anywhere in the connection string,
        ' ignoring case. Branches are tried in order, and the first match wins.
        If String.Equals(providerName, "System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = "System.Data.SqlClient"
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.SqlServerNet
            serverType = DbServerType.SqlServer
        ElseIf String.Equals(providerName, MySqlProviderName, StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf(MySqlProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = MySqlProviderName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.MySqlNet
            serverType = DbServerType.MySql
        ElseIf String.Equals(providerName, OracleNetProviderName, StringComparison.OrdinalIgnoreCase) OrElse
           connectionString.IndexOf(OracleNetProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = OracleNetProviderName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.OracleNet
            serverType = DbServerType.Oracle
        ElseIf providerName.StartsWith("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) Then
            ' For DB2 and SQL Server Compact the caller's name is kept with its suffix, so
            ' different versions get different IDs.
            providerName = providerName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.DB2Net
            serverType = DbServerType.DB2
        ElseIf connectionString.IndexOf("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' This takes the rest of the string from the match, and the semicolon cut below
            ' trims it. Example: "IBM.Data.DB2.iSeries;Server=x" gives "IBM.Data.DB2.iSeries".
            providerName = connectionString.Substring(connectionString.IndexOf("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase))
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.DB2Net
            serverType = DbServerType.DB2
        ElseIf providerName.StartsWith("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) Then
            'The Microsoft SQL Server Compact (or CE) Connection Classes
            '.NET 3.5 version:
            'CE35Data="Data Source;Connect Timeout;Password;Persist Security Info;"
            '.NET 4.0 version:
            'CE40Data="Data Source=|DataDirectory|\mydb.sdf"
            providerName = providerName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.SqlServerCeNet
            serverType = DbServerType.SqlServerCE
        ElseIf connectionString.IndexOf("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = connectionString.Substring(connectionString.IndexOf("System.Data.SqlServerCe", StringComparison.OrdinalIgnoreCase))
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.SqlServerCeNet
            serverType = DbServerType.SqlServerCE
        ElseIf String.Equals(providerName, WebDataProviderName, StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf(WebDataProviderName, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            String.Equals(providerName, "Galtario.Data.OData", StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf("Galtario.Data.OData", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Names containing "Galtario.Data.OData" are folded into the Web provider name, so
            ' both forms share one entry.
            providerName = WebDataProviderName
            providerClassType = DbProviderClassType.Web
            providerType = DbProviderType.GaltarioWeb
            serverType = DbServerType.OData
        ElseIf String.Equals(providerName, TextDataProviderName, StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf(TextDataProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = TextDataProviderName
            providerClassType = DbProviderClassType.Text
            providerType = DbProviderType.GaltarioText
            serverType = DbServerType.Text
        ElseIf String.Equals(providerName, NuoDBProviderName, StringComparison.OrdinalIgnoreCase) OrElse
           connectionString.IndexOf(NuoDBProviderName, StringComparison.OrdinalIgnoreCase) >= 0 Then
            providerName = NuoDBProviderName
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.NuoDbNet
            serverType = DbServerType.NuoDB
        Else
            ' SETUP safety default when something goes wrong
            providerName = ""
            ' Unmatched managed strings get an empty name and ID with class type Net, like
            ' other unrecognized strings.
            providerClassType = DbProviderClassType.Net
            providerType = DbProviderType.Unknown
            serverType = DbServerType.Unknown
        End If
        ' The cut is made only when the first semicolon is not the first character.
        If providerName.IndexOf(";"c) > 0 Then
            providerName = providerName.Substring(0, providerName.IndexOf(";"c))
        End If
        ' For managed providers the ID is the resolved name itself, for example
        ' "System.Data.SqlClient".
        providerID = providerName

    End Sub
    ''' <summary>
    ''' Branch order decides the type. The OLE DB test comes first, so a string with a Provider
    ''' term is OLE DB even if it also has DSN= or Driver=, and DSN= is checked before Driver=.
    ''' A Provider term counts only at the start or right after a semicolon. Empty strings and
    ''' anything unmatched go to the managed parser, which can still work from providerName
    ''' alone.
    ''' </summary>
    Private Shared Sub ParseConnectionString(ByRef providerName As String, connectionString As String, ByRef providerID As String, ByRef providerClassType As DbProviderClassType, ByRef providerType As DbProviderType, ByRef serverType As DbServerType)
        ' ConnectionStrings properties should check if the providerID is registered in the _providerTable
        ' otherwice it will be re-created anytime
        If String.IsNullOrEmpty(connectionString) Then
            ParseNetString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        ElseIf (String.Equals(providerName, "System.Data.OleDb", StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf(";Provider=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            connectionString.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.StartsWith("OLEDB;", StringComparison.OrdinalIgnoreCase)) Then
            ParseOleDbString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        ElseIf connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ParseDsnString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        ElseIf (String.Equals(providerName, "System.Data.Odbc", StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            connectionString.StartsWith("ODBC;", StringComparison.OrdinalIgnoreCase)) Then
            ParseOdbcString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        Else
            'If we are not aware of a Microsoft Windows OLEDB Provider or an ODBC driver or DSN, 
            'let's make it assume it is a ADO.NET ManagedProvider
            ParseNetString(providerName, connectionString, providerID, providerClassType, providerType, serverType)
        End If
    End Sub

    Public Shared Function ProviderList() As IList(Of DbProvider)
        If _ProvidersLoaded Then
            ' Each call returns a fresh list, so callers can change it without altering the
            ' table, though the provider objects in it are shared.
            Return _ProviderTable.Values.ToList()
        End If
        ' The flag is set before loading. If loading throws, later calls return whatever the
        ' table then holds without retrying.
        _ProvidersLoaded = True
        ' Clearing drops every entry GetProvider created earlier. An installed provider found
        ' among them is put back below as the same object, so objects handed out before,
        ' including LastProvider and the cached properties, are marked installed too.
        Dim earlier As New Dictionary(Of String, DbProvider)(_ProviderTable, StringComparer.OrdinalIgnoreCase)
        _ProviderTable.Clear()


        'ODBC System DSNs
        'ODBC providers is added to the list of standard OLDEDB providers
        ' Read the system OLE-DB Providers and analyse the installed drivers
        Dim srcList As IList(Of KeyValuePair(Of String, String)) = DbProviderList.GetProviders()

        'Add mockup data providers (if they are not installed)
        Dim isWeb As Boolean = False
        Dim isText As Boolean = False
        ' ElseIf means one entry can mark only one of the two providers as present.
        For Each kvp As KeyValuePair(Of String, String) In srcList
            If Not isWeb AndAlso kvp.Key.StartsWith(WebDataProviderName, StringComparison.OrdinalIgnoreCase) Then
                isWeb = True
            ElseIf Not isText AndAlso kvp.Key.StartsWith(TextDataProviderName, StringComparison.OrdinalIgnoreCase) Then
                isText = True
            End If
        Next
        ' srcList must accept Add, because missing Web and Text entries are appended to it
        ' here.
        If Not isWeb Then
            srcList.Add(New KeyValuePair(Of String, String)(WebDataProviderName, "Galtario Web Data Provider"))
        End If
        If Not isText Then
            srcList.Add(New KeyValuePair(Of String, String)(TextDataProviderName, "Galtario Text Data Provider"))
        End If

        Dim providerName As String = Nothing, providerID As String = Nothing, provider As DbProvider = Nothing, providerClassType As DbProviderClassType, providerType As DbProviderType, serverType As DbServerType, providerTypes As New Dictionary(Of DbProviderType, DbProvider)
        For Each kvp As KeyValuePair(Of String, String) In srcList

            'ADD this to the list of known providers from the system OLD DB Providers
            If Not _ProviderTable.TryGetValue(kvp.Key, provider) Then
                ' kvp.Key is the OleDbMoniker (e.g. "Microsoft.Jet.OLEDB.4.0")
                ' kvp.Value is the Display Name (e.g. "Microsoft Jet 4.0 OLE DB Provider")
                providerName = Nothing
                ' Each key is parsed as if it were a connection string, so it is classified
                ' only when it takes a form ParseConnectionString recognizes. providerName is
                ' reset first because it is ByRef and would otherwise carry over from the
                ' previous entry.
                ParseConnectionString(providerName, kvp.Key, providerID, providerClassType, providerType, serverType)
                ' Entries with an Unknown server type are never stored, so they never show in
                ' the list.
                If serverType = DbServerType.Unknown Then
                    ' skip unsupported Drivers
                    Continue For
                End If
                If Not earlier.TryGetValue(providerID, provider) Then provider = New DbProvider(providerName, providerID, providerClassType, providerType, serverType)
                ' The indexer is used rather than Add, so two source entries that parse to the
                ' same ID do not throw. The later object replaces the earlier one in the
                ' table.
                _ProviderTable(providerID) = provider
            End If
            providerTypes(providerType) = provider
            provider.Description = kvp.Value
            provider.Installed = True
        Next
        If Not providerTypes.ContainsKey(DbProviderType.OracleOleDb) AndAlso
            providerTypes.TryGetValue(DbProviderType.OracleOleDbMS, provider) Then
            'disable the Microsoft OLEDB provider for Oracle unless the native Oracle OLEDB provider is installed
            provider.Installed = False
        End If
        If Not providerTypes.ContainsKey(DbProviderType.OracleOdbc) AndAlso
            providerTypes.TryGetValue(DbProviderType.OracleOdbcMS, provider) Then
            'disable the Microsoft ODBC driver for Oracle unless the native Oracle ODBC driver is installed
            provider.Installed = False
        End If

        ' This loop changes only properties of entries, never the table, so enumerating Values
        ' stays valid.
        For Each provider In _ProviderTable.Values
            If provider.ProviderClassType = DbProviderClassType.OleDb Then
                'OLEDB Providers may have a numeric suffix when a provider with the same name is re-installed but an older version of the software does not allow to uninstall it
                'for which reason microsoft renamed the drivers adding a numeric suffix e.g. Microsoft.Jet.OLEDB.4.0,  and then
                'Microsoft.Jet.OLEDB.4.0.1, Microsoft.Jet.OLEDB.4.0.2, etc...
                'The only difference between the versions is the internal COM registration which is specific to the computer,
                'so we are only interested in the moniker name (the COM Name), but we don't want to list two/three different
                'providers in the list, which are *TOTALLY* identical. So we hide them from the list, but add a property
                'ProviderGenericID to reference them to the "real" provider
                If provider.ProviderID.EndsWith(".1", StringComparison.Ordinal) OrElse provider.ProviderID.EndsWith(".2", StringComparison.Ordinal) Then
                    ' Only ".1" and ".2" suffixes are handled. The entry is hidden only when
                    ' the ID without its last two characters is also in the table. Example:
                    ' "Provider=Microsoft.Jet.OLEDB.4.0.1" is linked to
                    ' "Provider=Microsoft.Jet.OLEDB.4.0".
                    providerID = provider.ProviderID.Substring(0, provider.ProviderID.Length - 2)
                    If _ProviderTable.ContainsKey(providerID) Then
                        provider.ProviderGenericID = providerID
                        provider.ShowInConnectionWizard = False
                    End If
                End If
            End If
        Next
        Return _ProviderTable.Values.ToList()
    End Function

End Class

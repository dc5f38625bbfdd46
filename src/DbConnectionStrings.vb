' Reads single settings (server, database, file name, user, password, security flags, code page,
' port) out of database connection strings, and builds new connection strings from a DbProvider
' plus entered values. Every reader goes through GetTerm, a case-insensitive search for a "Key="
' text followed by value extraction, so the first match anywhere in the string wins. Building runs
' from DatabaseConnectionString or ExcelConnectionString into MakeConnectionString, which first
' picks a credential fragment and then lays out server, database, file, credentials and extra keys
' in a provider-specific order. Many builder key names are chosen so the readers can parse the
' result back. The class keeps no state: all members are Shared and the private constructor blocks
' instances.
Option Explicit On
Option Strict On

Imports System.Text

''' <summary>
''' Module to provide common operations on database connection strings.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class DbConnectionStrings

#Region "Constructor"

    ''' <summary>
    ''' Declare a private constructor for a static class
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
    End Sub

#End Region

#Region "Connection String Data Fields"

    ''' <summary>
    ''' Find the term in the connection string with the given name.
    ''' </summary>
    ''' <param name="s">The connection string.</param>
    ''' <param name="name">The name of the term to find.</param>
    ''' <returns>The value of the term.</returns>
    ''' <remarks>If the value is not found, then an empty String is returned.
    ''' Values can take three forms:
    ''' 1) "Value"  Quote delimited values
    ''' 2) {Value}  Brace delimited values
    ''' 3) Value    Non-delimited values, ending at the next ;
    ''' A trailing " left on the value is removed.</remarks>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Shared Function [GetTerm](s As String, name As String) As String

        ' The search is a plain substring match, so the key can be found inside another key's
        ' name. For example "Password=" matches inside "SSCE:Database Password=", and "Port="
        ' matches inside "Network Port=". Callers include the "=" in name so the match stops at
        ' the key's end.
        Dim i As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return String.Empty
        ' Keeps only the text after the key. The trim lets a value follow "=" after spaces, but a
        ' space before "=" stops the key from matching at all. For example, with "Server=abc;
        ' Database=x" and "Server=", s becomes "abc; Database=x" here and "abc" after the
        ' semicolon cut below.
        s = s.Substring(i + name.Length).Trim
        ' A key at the very end of the string, with nothing after it, gives an empty value, the
        ' same as a missing key.
        If String.IsNullOrEmpty(s) Then Return String.Empty

        ' A quoted value runs up to the first following quote, so semicolons inside it are kept.
        ' For example Password="a;b";UID=u gives a;b. Only the first character is tested, after
        ' trimming.
        If s.Substring(0, 1) = """" Then
            ' A quote that is never closed, or a lone quote, yields an empty value rather than the
            ' rest of the string.
            If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then Return String.Empty
            s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim
        ElseIf s.Substring(0, 1) = "{" Then
            ' Braced values work like quoted ones and end at the first "}", so {My
            ' Driver};Server=x gives My Driver. A brace that is never closed yields an empty
            ' value.
            If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then Return String.Empty
            s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim
        ElseIf s.IndexOf(";"c) >= 0 Then
            ' An undelimited value ends at the first semicolon. With no semicolon left, the whole
            ' remainder is the value, as for the last term in the string.
            s = s.Substring(0, s.IndexOf(";"c)).Trim
        End If

        ' Runs after every form, so an undelimited value that ends in a quote loses that one
        ' quote. For example Pwd=abc" gives abc.
        If s.EndsWith("""", StringComparison.Ordinal) Then s = s.Substring(0, s.Length - 1).Trim

        Return s

    End Function

    ''' <summary>
    ''' Obtains the server value from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The server value.</returns>
    Friend Shared Function [Server](connectionString As String) As String

        'Get server value from ConnectionString
        If String.IsNullOrEmpty(connectionString) Then
            ' Null or empty input gives Nothing here, while a missing key further down gives an
            ' empty string from GetTerm. The branches are tested in order. The first branch's
            ' driver marker must come before the general Driver= test, because such strings also
            ' contain Driver=. Its "> 0" test means the marker must not start the string.
            Return Nothing
        ElseIf connectionString.IndexOf("IBM DB2 ODBC", StringComparison.OrdinalIgnoreCase) > 0 AndAlso
            connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            'IBM.DB2.ODBC.DB2Driver
            Return GetTerm(connectionString, "Hostname=")
        ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            'System.Data.Odbc.OdbcConnection
            Dim ServerString As String = GetTerm(connectionString, "Server=")
            ' ODBC strings may name the server under DBQ= instead of Server=. The
            ' DbProviderType.OracleOdbc builder below writes its server that way, so this fallback
            ' reads it back.
            If String.IsNullOrEmpty(ServerString) Then ServerString = GetTerm(connectionString, "DBQ=")
            ' May be an empty string when neither key exists.
            Return ServerString
        ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 AndAlso
            connectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            'IBM DB2 OLEDB
            'System.Data.OleDb.OleDbConnection
            Return GetTerm(connectionString, "Location=")
        ElseIf connectionString.IndexOf("(DESCRIPTION=(ADDRESS_LIST=",
                                        StringComparison.OrdinalIgnoreCase) >= 0 Then
            'Oracle.DataAccess.Client.OracleConnection
            Return OracleServer(connectionString)
        ElseIf connectionString.IndexOf("Server=",
                                        StringComparison.OrdinalIgnoreCase) >= 0 Then
            'System.Data.SqlClient.SqlConnection
            Return GetTerm(connectionString, "Server=")
        Else
            'System.Data.OleDb.OleDbConnection
            'System.Data.SqlServerCe.SqlCeConnection
            Return GetTerm(connectionString, "Data Source=")
        End If

    End Function

    ''' <summary>
    ''' Get specific term from an Oracle Data Access connection string.
    ''' </summary>
    ''' <param name="s">Connection string</param>
    ''' <param name="name">Name of term</param>
    ''' <returns>Value of term, if exists in connection string, or an empty String if not existing</returns>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Shared Function GetOracleTerm(s As String, name As String) As String

        'Oracle Database connection string is a text string containing one or all
        'of: ADDRESS, ADDRESS_LIST, DESCRIPTION, DESCRIPTION_LIST elements, separated by
        'left and right parentheses.

        Dim value As String = GetTerm(s, name)
        'Values inside the Oracle description are ended by a right parenthesis,
        'not by a semicolon
        If value.IndexOf(")"c) >= 0 Then value = value.Substring(0, value.IndexOf(")"c))

        ' Within a parenthesised description, GetTerm returns the rest of the text up to the next
        ' semicolon. For example, for HOST= in "(ADDRESS=(HOST=db1)(PORT=1521)));User Id=u" it
        ' returns "db1)(PORT=1521)))", and the cut at the first ")" leaves "db1". When the value
        ' has no ")", it equals the GetTerm result.
        Return value

    End Function

    ''' <summary>
    ''' Obtains the server from the ConnectionString of an Oracle connection.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The server value.</returns>
    Private Shared Function OracleServer(connectionString As String) As String

        ' Collapses the description into host[:port]/service form. For example HOST=db1, PORT=1522
        ' and SERVICE_NAME=svc give "db1:1522/svc", while PORT=1521 gives "db1/svc". Each term
        ' takes the first match in the whole string.
        Dim [Host] As String = GetOracleTerm(connectionString, "HOST=")
        Dim port As String = GetOracleTerm(connectionString, "PORT=")
        Dim [Service] As String = GetOracleTerm(connectionString, "SERVICE_NAME=")
        ' An exact ordinal comparison, so "01521" or " 1521" would keep the port in the result.
        If String.Equals(port, "1521") Then
            'default port, remove from the string
            Return [Host] & "/" & [Service]
        Else
            ' Uses the same host/port/service shape that AddPort with ":" as delimiter rebuilds.
            Return [Host] & ":" & port & "/" & [Service]
        End If

    End Function

    ''' <summary>
    ''' Obtains the database value from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The database value.</returns>
    Friend Shared Function [Database](connectionString As String) As String

        'Get database value from ConnectionString
        If String.IsNullOrEmpty(connectionString) Then
            ' Null or empty input gives Nothing. The ODBC/DSN test comes first, so any string with
            ' Driver= or DSN= is read through Database= even if it holds other markers.
            Return Nothing
        ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            'System.Data.Odbc.OdbcConnection
            Return GetTerm(connectionString, "Database=")
        ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 Then
            'IBM DB2 OLEDB
            'System.Data.OleDb.OleDbConnection
            Return GetTerm(connectionString, "Data Source=")
        ElseIf connectionString.IndexOf("Database=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            'System.Data.SqlClient.SqlConnection
            Return GetTerm(connectionString, "Database=")
        Else
            ' The fallback matches the Initial Catalog key written by the SqlServerNet and
            ' SqlServerOleDb builders. It returns an empty string when absent.
            Return GetTerm(connectionString, "Initial Catalog=")
        End If

    End Function

    ''' <summary>
    ''' Obtains the filename value from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The filename value.</returns>
    Friend Shared Function FileName(connectionString As String) As String

        'Get filename value from ConnectionString
        If String.IsNullOrEmpty(connectionString) Then
            ' Null or empty input gives Nothing, not an empty string.
            Return Nothing
        Else
            ' Keys are tried in order, and the first non-empty value wins. Initial File Name is
            ' written by the SQL Server OLEDB builder, and AttachDbFileName by the .NET and ODBC
            ' builders.
            For Each s As String In New String() {"Initial File Name=", "AttachDbFileName="}
                Dim sFileName As String = GetTerm(connectionString, s)
                If Not String.IsNullOrEmpty(sFileName) Then Return sFileName
            Next
            ' Neither key, or only empty values, gives Nothing.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Obtains the username value from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The username value.</returns>
    Friend Shared Function UserName(connectionString As String) As String

        'Get username value from ConnectionString
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        Else
            ' Covers the user key spellings that MakeConnectionString writes: UID (ODBC/DSN), User
            ' ID (default), UserID (DbProviderType.DB2Net) and User (DbProviderType.NuoDbNet).
            ' Order matters because the first non-empty value is returned. "USER=" does not match
            ' "User ID=" because of the space.
            For Each s As String In New String() {"UID=", "USER ID=", "USERID=", "USER="}
                Dim sUserName As String = GetTerm(connectionString, s)
                If Not String.IsNullOrEmpty(sUserName) Then Return sUserName
            Next
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Obtains the password value from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The password value.</returns>
    Friend Shared Function [Password](connectionString As String) As String

        'Get password value from ConnectionString
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        Else
            ' "PASSWORD=" also matches inside "SSCE:Database Password=", so the password fragment
            ' of the DbProviderType.SqlServerCeOleDb builder is read back by the second key.
            ' "PWD=" covers both the ODBC fragment and the DB2OleDb rewrite.
            For Each s As String In New String() {"PWD=", "PASSWORD="}
                Dim sPassword As String = GetTerm(connectionString, s)
                If Not String.IsNullOrEmpty(sPassword) Then Return sPassword
            Next
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Obtains the Integrated Security setting from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>True or False value</returns>
    Friend Shared Function [IntegratedSecurity](connectionString As String) As Boolean

        'Get Integrated Security value from connectionString
        If String.IsNullOrEmpty(connectionString) Then
            ' Empty or null input counts as integrated security. This differs from Encrypt and
            ' Trust, which return False for it.
            Return True
        Else
            ' The first key with a non-empty value decides alone: TRUE, SSPI or YES (any case)
            ' give True, and any other value, such as "No", gives False without looking at the
            ' second key. Trusted_Connection=Yes is what the ODBC/DSN builder writes when no user
            ' name is given.
            For Each s As String In New String() {"Integrated Security=",
                                                  "Trusted_Connection="}
                Dim sConfig As String = GetTerm(connectionString, s)
                If Not String.IsNullOrEmpty(sConfig) Then
                    Select Case UCase(sConfig)
                        Case "TRUE", "SSPI", "YES"
                            Return True
                        Case Else
                            Return False
                    End Select
                End If
            Next
            ' Neither key present means a user name/password login is assumed.
            Return False
        End If

    End Function

    ''' <summary>
    ''' Obtains the Encryption setting from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>True or False value</returns>
    Friend Shared Function [Encrypt](connectionString As String) As Boolean

        'Get Encryption value from connectionString
        If String.IsNullOrEmpty(connectionString) Then
            Return False
        Else
            ' "Encrypt=" covers Encrypt=True and Encrypt=Yes from the builders. "Encrypt
            ' Database=" also matches inside "SSCE:Encrypt Database=True", so both compact-edition
            ' flags are read by the second key. The first non-empty value decides.
            For Each s As String In New String() {"Encrypt=", "Encrypt Database="}
                Dim sEncrypt As String = GetTerm(connectionString, s)
                If Not String.IsNullOrEmpty(sEncrypt) Then
                    Select Case UCase(sEncrypt)
                        Case "TRUE", "YES"
                            Return True
                        Case Else
                            Return False
                    End Select
                End If
            Next
            Return False
        End If

    End Function

    ''' <summary>
    ''' Obtains the TrustServerCertificate setting from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>True or False value</returns>
    Friend Shared Function Trust(connectionString As String) As Boolean

        'Get Trust Server Certificate value from connectionString
        If String.IsNullOrEmpty(connectionString) Then
            Return False
        Else
            ' A one-key loop that keeps the same shape as the other flag readers. Only TRUE or YES
            ' in any case give True.
            For Each s As String In New String() {"TrustServerCertificate="}
                Dim sTrust As String = GetTerm(connectionString, s)
                If Not String.IsNullOrEmpty(sTrust) Then
                    Select Case UCase(sTrust)
                        Case "TRUE", "YES"
                            Return True
                        Case Else
                            Return False
                    End Select
                End If
            Next
            Return False
        End If

    End Function

    ''' <summary>
    ''' Obtains the CodePage setting from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The string of Codepage value</returns>
    Friend Shared Function [CodePage](connectionString As String) As String

        'Get CodePage value from connectionString
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        Else
            ' The key carries its leading semicolon, so it only matches a CodePage term that
            ' follows another term. It also will not match a key that merely ends in "CodePage".
            For Each s As String In New String() {";CodePage="}
                Dim sCodePage As String = GetTerm(connectionString, s)
                If Not String.IsNullOrEmpty(sCodePage) Then Return sCodePage
            Next
            Return Nothing
        End If

    End Function

#End Region

#Region "Construct Connection String"

    ''' <summary>
    ''' Resolves a host name or address to an IP address.
    ''' </summary>
    ''' <param name="hostNameOrAddress">The host name or IP address.</param>
    ''' <returns>The first IPv4 address, else the first address, else Nothing.</returns>
    Private Shared Function [HostIP](hostNameOrAddress As String) As String

        ' Nothing skips the DNS call entirely. An empty string still reaches the lookup.
        If hostNameOrAddress Is Nothing Then Return Nothing

        Dim hostIPs As System.Net.IPAddress()

        Try
            ' GetHostAddresses parses a literal address or performs a DNS lookup, so this can
            ' block on the network while a connection string is being built.
            hostIPs = System.Net.Dns.GetHostAddresses(hostNameOrAddress)
            For i As Integer = 0 To hostIPs.Length - 1
                ' An address whose text has a dot is taken as IPv4 and returned first, since plain
                ' IPv6 text uses colons.
                If hostIPs(i).ToString.Contains(".") Then Return hostIPs(i).ToString
            Next
            ' An empty result array gives Nothing, the same as a failed lookup.
            If hostIPs.Length = 0 Then Return Nothing
            ' With no IPv4 entry, the first address, such as an IPv6 one, is returned.
            Return hostIPs(0).ToString
        Catch ex As System.ArgumentException
            Return Nothing
        Catch ex As System.Net.Sockets.SocketException
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Obtains the Port value from the ConnectionString.
    ''' </summary>
    ''' <param name="connectionString">The ConnectionString.</param>
    ''' <returns>The Port value.</returns>
    Friend Shared Function Port(connectionString As String) As String

        'Get Port value from connectionString
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        Else
            ' Uses GetOracleTerm, so the value is also cut at ")", and "Port=" matches
            ' case-insensitively. It finds PORT= in a parenthesised description, Port=50000 from
            ' the DB2Odbc builder, and the tail of "Network Port=" from the DB2OleDbMS builder.
            For Each sPortString As String In New String() {"Port="}
                Dim sPort As String = GetOracleTerm(connectionString, sPortString)
                If Not String.IsNullOrEmpty(sPort) Then Return sPort
            Next
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Puts a port into a server value while keeping any instance or service part. The suffix from
    ''' the first "/" (or else "\") is split off, any existing port after delimiter is dropped, and
    ''' server, delimiter, port and suffix are joined. For example, "db1:1521/svc" with port 1522
    ''' and ":" gives "db1:1522/svc", and "host\INST" with 1433 and "," gives "host,1433\INST". An
    ''' empty server gives just delimiter and port, such as ",1433".
    ''' </summary>
    Friend Shared Function AddPort(server As String,
                                   port As String, delimiter As String) As String

        If String.IsNullOrEmpty(server) Then
            'Server was not entered
            'Add port to server value
            Return delimiter & port
        Else
            Dim sInstanceOrService As String
            ' "/" is checked before "\", and only past position 0. A separator that starts the
            ' value stays inside server and is not treated as a suffix.
            If server.IndexOf("/"c) > 0 Then
                sInstanceOrService = server.Substring(server.IndexOf("/"c))
                server = server.Substring(0, server.IndexOf("/"c))
            ElseIf server.IndexOf("\"c) > 0 Then
                sInstanceOrService = server.Substring(server.IndexOf("\"c))
                server = server.Substring(0, server.IndexOf("\"c))
            Else
                sInstanceOrService = String.Empty
            End If
            ' Only a delimiter after position 0 counts as a port separator. The ordinal search
            ' treats the delimiter text exactly as given.
            If server.IndexOf(delimiter, StringComparison.Ordinal) > 0 Then
                server = server.Substring(0, server.IndexOf(delimiter, StringComparison.Ordinal))
            End If
            'Replaces an entered port number AND adds the delimiter before the port number
            '192.168.0.120,1234 -> 192.168.0.120 -> 192.168.0.120,1433
            '192.168.0.120/1234 -> 192.168.0.120 -> 192.168.0.120,1433/1234
            Return server & delimiter & port & sInstanceOrService
        End If

    End Function

    ''' <summary>
    ''' Creates a connection string for databases.
    ''' </summary>
    ''' <param name="provider">The database provider.</param>
    ''' <param name="server">The server value.</param>
    ''' <param name="database">The database value.</param>
    ''' <returns>The ConnectionString.</returns>
    Friend Shared Function [DatabaseConnectionString](provider As DbProvider,
                                                      server As String, database As String,
                                                      fileName As String, userName As String,
                                                      [password] As String, extended As String,
                                                      encrypt As Boolean, trust As Boolean) As String

        ' Returns Nothing at once for a null provider. Every other case is left to
        ' MakeConnectionString, which also returns Nothing for uninitialised or unknown provider
        ' classes.
        If provider Is Nothing Then Return Nothing
        Return MakeConnectionString(provider, server, database, fileName,
                                    userName, [password], extended, encrypt,
                                    trust)

    End Function

    ''' <summary>
    ''' Creates a connection string for Excel connection.
    ''' </summary>
    ''' <param name="provider">The database provider.</param>
    ''' <param name="server">The server value.</param>
    ''' <param name="database">The database value.</param>
    ''' <returns>The ConnectionString.</returns>
    Friend Shared Function [ExcelConnectionString](provider As DbProvider,
                                                   server As String, database As String,
                                                   fileName As String, userName As String,
                                                   [password] As String, extended As String,
                                                   encrypt As Boolean, trust As Boolean) As String

        ' Builds the same string as DatabaseConnectionString, then prefixes a family tag so one
        ' string says which access layer to use.
        If provider Is Nothing Then Return Nothing
        Dim connectionString As String = MakeConnectionString(provider, server, database, fileName,
                                                               userName, [password], extended, encrypt,
                                                               trust)
        ' Nothing from MakeConnectionString, for an uninitialised or unknown provider class,
        ' passes straight through.
        If connectionString Is Nothing Then
            Return Nothing
        ElseIf connectionString.IndexOf("Provider=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' Provider= is tested before Driver=/DSN=, so a string holding both is tagged OLEDB.
            ' Only OLEDB strings also get Persist Security Info=True appended.
            Return "OLEDB" & ";" & connectionString &
                ";Persist Security Info=True"
        ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "ODBC" & ";" & connectionString
        ElseIf connectionString.StartsWith(provider.ProviderID & ";", StringComparison.Ordinal) Then
            Return connectionString
        Else
            ' Any other string, such as the .NET forms that start with Data Source= or Server=,
            ' gets ProviderID and a semicolon in front.
            Return provider.ProviderID & ";" & connectionString
        End If

    End Function

    ''' <summary>
    ''' Works in two phases. First it picks a credential fragment that starts with ";" or is empty.
    ''' Then it assembles the string in a provider-specific order and appends extended last. Web and
    ''' Text classes return early and skip both phases. A provider type with no Case in the assembly
    ''' Select raises UnsupportedDbFeaturesException.
    ''' </summary>
    Private Shared Function [MakeConnectionString](provider As DbProvider,
                                           server As String,
                                           database As String, fileName As String,
                                           userName As String, [password] As String,
                                           extended As String,
                                           encrypt As Boolean, trust As Boolean) As String

        ' Uninitialised or unknown providers produce Nothing rather than a partial string. This
        ' also makes the NotInitialized/Unknown case further down unreachable.
        If provider Is Nothing OrElse
            provider.ProviderClassType = DbProviderClassType.NotInitialized OrElse
            provider.ProviderClassType = DbProviderClassType.Unknown Then Return Nothing

        ' Web strings use the server value for both Data Source and Service Document Url. No
        ' credentials or extended properties are added.
        If provider.ProviderClassType = DbProviderClassType.Web Then
            'Web
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "{0};Data Source={1};Service Document Url={1}",
                                 provider.ProviderID, server)
        ElseIf provider.ProviderClassType = DbProviderClassType.Text Then
            'Text
            If Not String.IsNullOrEmpty(extended) AndAlso Not extended.StartsWith(";", StringComparison.Ordinal) Then
                ' Ensures exactly one separator in front of the extra properties. For example
                ' "HDR=Yes" becomes ";HDR=Yes", while ";HDR=Yes" stays as is.
                extended = ";" & extended
            End If
            ' Text sources take their data source from fileName; server and database are ignored.
            Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "{0};Data Source={1}{2}",
                                 provider.ProviderID, fileName, extended)
        End If

        'Credential set: Integrated Security vs. User Name/Password
        Dim sUsernamePassword As String
        ' The fragment is chosen by provider class first, then by provider type. Several Oracle
        ' and DB2 cases in the assembly phase replace or rewrite it, so the value set here is only
        ' a default for those.
        Select Case provider.ProviderClassType
            ' ODBC and DSN write the password before the user, as ";Pwd=p;UID=u". With no user
            ' name they ask for Trusted_Connection=Yes, which IntegratedSecurity reads back as
            ' True.
            Case DbProviderClassType.Odbc, DbProviderClassType.Dsn
                'ODBC, DSN
                If Not String.IsNullOrEmpty(userName) Then
                    'user name/password
                    sUsernamePassword = String.Format(Globalization.CultureInfo.InvariantCulture,
                                                    ";Pwd={1};UID={0}", userName, [password])
                Else
                    'integrated security
                    sUsernamePassword = ";Trusted_Connection=Yes"
                End If
            ' Every other class relies on ProviderType, and its Case Else default covers the types
            ' not named here.
            Case Else
                'OLEDB, .NET
                Select Case provider.ProviderType
                    ' The user name is ignored for this type; only a non-empty password produces a
                    ' fragment.
                    Case DbProviderType.SqlServerCeNet
                        'User ID not supported by SQL Server CE .NET
                        If Not String.IsNullOrEmpty([password]) Then
                            'password, quoted where it holds a quote or a semicolon
                            Dim quoted As New StringBuilder
                            ' DbConnectionStringBuilder.AppendKeyValuePair writes Password=value
                            ' with the library's quoting rules. A value holding ";" is delimited,
                            ' so GetTerm's quoted or braced forms can read it back.
                            Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(quoted, "Password", [password])
                            ' The pair is built in a fresh StringBuilder, and the leading
                            ' semicolon is added here so the fragment has the same shape as the
                            ' others.
                            sUsernamePassword = ";" & quoted.ToString()
                        Else
                            'no credentials
                            sUsernamePassword = ""
                        End If
                    ' The password is written only when a user name is given, even though the user
                    ' name itself is not part of the fragment. Without a user name there are no
                    ' credentials.
                    Case DbProviderType.SqlServerCeOleDb
                        If Not String.IsNullOrEmpty(userName) Then
                            'user name/password
                            sUsernamePassword = String.Format(Globalization.CultureInfo.InvariantCulture,
                                        ";SSCE:Database Password={0}",
                                        [password])
                        Else
                            'no credentials
                            sUsernamePassword = ""
                        End If
                    ' Uses the UserID spelling without a space, which UserName also recognises.
                    Case DbProviderType.DB2Net
                        If Not String.IsNullOrEmpty(userName) Then
                            'user name/password
                            sUsernamePassword = String.Format(Globalization.CultureInfo.InvariantCulture,
                                        ";UserID={0};Password={1}",
                                        userName, [password])
                        Else
                            'integrated security
                            sUsernamePassword = ";Integrated Security=SSPI"
                        End If
                    ' Uses the User= spelling, the last key UserName tries.
                    Case DbProviderType.NuoDbNet
                        If Not String.IsNullOrEmpty(userName) Then
                            'user name/password
                            sUsernamePassword = String.Format(Globalization.CultureInfo.InvariantCulture,
                                        ";User={0};Password={1}",
                                        userName, [password])
                        Else
                            'integrated security
                            sUsernamePassword = ";Integrated Security=SSPI"
                        End If
                    ' The default fragment is ";Password=p;User ID=u". The OracleNet, OracleOleDb,
                    ' OracleOleDbMS and DB2OleDb cases below may replace or rewrite it.
                    Case Else
                        If Not String.IsNullOrEmpty(userName) Then
                            'user name/password
                            sUsernamePassword = String.Format(Globalization.CultureInfo.InvariantCulture,
                                           ";Password={1};User ID={0}",
                                           userName, [password])
                        Else
                            'integrated security
                            sUsernamePassword = ";Integrated Security=SSPI"
                        End If
                End Select
        End Select

        'Finally construct the ConnectionString
        Dim sb As New StringBuilder

        ' A DSN string starts with ProviderID. Server and Database are added only when the
        ' provider's DsnServer or DsnDatabase is empty and a value was entered, so the explicit
        ' key never overrides those provider values.
        If provider.ProviderClassType = DbProviderClassType.Dsn Then
            sb.Append([provider].ProviderID)
            If String.IsNullOrEmpty(provider.DsnServer) AndAlso
                Not String.IsNullOrEmpty(server) Then
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                ";Server={0}", server)
            End If
            If String.IsNullOrEmpty(provider.DsnDatabase) AndAlso
                Not String.IsNullOrEmpty(database) Then
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                ";Database={0}", database)
            End If
            ' The ODBC-style fragment (Pwd/UID or Trusted_Connection) follows the optional keys.
            sb.Append(sUsernamePassword)
        Else
            'Add Server
            Select Case provider.ProviderType
                ' The .NET form has no ProviderID prefix and starts directly with Data Source.
                ' ExcelConnectionString adds the prefix later when needed.
                Case DbProviderType.SqlServerNet
                    'SQL Server NET
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    "Data Source={0}", server)
                    ' Database and file name are optional and written only when non-empty. Server
                    ' is always written, even when empty.
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for SQL Server OLEDB and NET
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Initial Catalog={0}", database)
                    End If
                    If Not String.IsNullOrEmpty(fileName) Then
                        'Add Filename for SQL Server OLEDB and NET
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";AttachDbFileName={0}", fileName)
                    End If
                    ' Credentials follow the data-location keys. Encrypt and
                    ' TrustServerCertificate are written only when true; false is never written
                    ' explicitly.
                    sb.Append(sUsernamePassword)
                    If encrypt Then sb.Append(";Encrypt=True")
                    If trust Then sb.Append(";TrustServerCertificate=True")
                ' The three OLEDB variants share one layout, differing from .NET only in the
                ' ProviderID prefix and the Initial File Name key.
                Case DbProviderType.SqlServerOleDb, DbProviderType.SqlServerOleDb10,
                    DbProviderType.SqlServerOleDb11
                    'SQL Server OLEDB
                    sb.Append([provider].ProviderID)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Data Source={0}", server)
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for SQL Server OLEDB and NET
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Initial Catalog={0}", database)
                    End If
                    If Not String.IsNullOrEmpty(fileName) Then
                        'Add Filename for SQL Server OLEDB and NET
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Initial File Name={0}", fileName)
                    End If
                    sb.Append(sUsernamePassword)
                    If encrypt Then sb.Append(";Encrypt=True")
                    If trust Then sb.Append(";TrustServerCertificate=True")
                ' The ODBC layout uses Server/Database keys and Encrypt=Yes. The Encrypt reader
                ' accepts both Yes and True.
                Case DbProviderType.SqlServerOdbc, DbProviderType.SqlServerOdbc10,
                    DbProviderType.SqlServerOdbc11
                    'SQL Server ODBC
                    sb.Append(provider.ProviderID)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for SQL Server ODBC
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Database={0}", database)
                    End If
                    If Not String.IsNullOrEmpty(fileName) Then
                        'Add Filename for SQL Server ODBC
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";AttachDbFileName={0}", fileName)
                    End If
                    sb.Append(sUsernamePassword)
                    If encrypt Then sb.Append(";Encrypt=Yes")
                    If trust Then sb.Append(";TrustServerCertificate=True")
                ' The compact edition has no server: Data Source is fileName, or database when
                ' fileName is empty. The server value is ignored.
                Case DbProviderType.SqlServerCeNet
                    'SQL Server CE NET
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    "Data Source={0}",
                                    If(String.IsNullOrEmpty(fileName), database, fileName))
                    sb.Append(sUsernamePassword)
                    ' The encryption flag is written only when a password exists, so encrypt
                    ' without a password adds nothing.
                    If encrypt AndAlso
                        Not String.IsNullOrEmpty([password]) Then sb.Append(";Encrypt Database=True")
                ' Same layout as the .NET compact case, but with the ProviderID prefix and
                ' SSCE-prefixed key names.
                Case DbProviderType.SqlServerCeOleDb
                    'SQL Server CE OLEDB
                    sb.Append(provider.ProviderID)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Data Source={0}",
                                    If(String.IsNullOrEmpty(fileName), database, fileName))
                    sb.Append(sUsernamePassword)
                    If encrypt AndAlso
                        Not String.IsNullOrEmpty([password]) Then sb.Append(";SSCE:Encrypt Database=True")
                ' A user name of "/" with an empty password replaces the default User ID/Password
                ' fragment with integrated security. Any other user name keeps the default
                ' fragment from the Case Else above.
                Case DbProviderType.OracleNet
                    'Oracle .NET
                    If userName = "/" AndAlso
                        String.IsNullOrEmpty([password]) Then
                        'Windows Authentication
                        sUsernamePassword = ";Integrated Security=SSPI"
                    End If
                    ' Only Data Source is written; the database argument is not used for this
                    ' type.
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    "Data Source={0}", server)
                    sb.Append(sUsernamePassword)
                ' Here the fragment is adjusted and placed before Data Source. With no user name,
                ' the SSPI default becomes OSAuthent=1. With "/" and no password, it becomes
                ' ";User ID=/" and the Password key is dropped.
                Case DbProviderType.OracleOleDb
                    'Oracle OLEDB
                    If String.IsNullOrEmpty(userName) Then
                        sUsernamePassword = ";OSAuthent=1"
                    ElseIf userName = "/" AndAlso
                        String.IsNullOrEmpty([password]) Then
                        'Windows Authentication
                        sUsernamePassword = String.Format(Globalization.CultureInfo.InvariantCulture,
                                                          ";User ID={0}",
                                                          userName)
                    End If
                    sb.Append([provider].ProviderID)
                    sb.Append(sUsernamePassword)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Data Source={0}", server)
                    'A default property PLSQLRSet is added unless the extended
                    'properties already set it: ;PLSQLRSet=True
                    If String.IsNullOrEmpty(extended) OrElse
                        Not extended.IndexOf("PLSQLRSet",
                                             StringComparison.OrdinalIgnoreCase) >= 0 Then
                        sb.Append(";PLSQLRSet=True")
                    End If
                ' Same credential rules and order as DbProviderType.OracleOleDb, without the
                ' PLSQLRSet default.
                Case DbProviderType.OracleOleDbMS
                    'Oracle MS
                    If String.IsNullOrEmpty(userName) Then
                        sUsernamePassword = ";OSAuthent=1"
                    ElseIf userName = "/" And String.IsNullOrEmpty([password]) Then
                        'Windows Authentication
                        sUsernamePassword = String.Format(Globalization.CultureInfo.InvariantCulture,
                                                          ";User ID={0}",
                                                          userName)
                    End If
                    sb.Append([provider].ProviderID)
                    sb.Append(sUsernamePassword)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Data Source={0}", server)
                ' Writes the server under DBQ=, which Server reads back through its DBQ fallback.
                Case DbProviderType.OracleOdbc
                    'Oracle ODBC
                    sb.Append(provider.ProviderID)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";DBQ={0}", server)
                    sb.Append(sUsernamePassword)
                ' Writes the server under Server=, which Server reads directly for Driver=/DSN=
                ' strings.
                Case DbProviderType.OracleOdbcMS
                    'Oracle ODBC for Microsoft Oracle
                    sb.Append(provider.ProviderID)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Server={0}", server)
                    sb.Append(sUsernamePassword)
                ' Data Source keeps the full server text, including any ":port". Network Address
                ' and Network Port are then derived from it: a server with no colon, or empty, is
                ' resolved through HostIP with port 50000. For example "host:60000" gives the
                ' resolved address of "host" and port 60000.
                Case DbProviderType.DB2OleDbMS
                    'DB2 OLEDB MS
                    sb.Append([Provider].ProviderID)
                    sb.Append(sUsernamePassword)
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Data Source={0}", server)
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Initial Catalog for DB2 OLEDB MS
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Initial Catalog={0}", database)
                    End If
                    If String.IsNullOrEmpty(server) OrElse
                        Not server.Contains(":") Then
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Network Address={0}",
                                        [HostIP](server))
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Network Port={0}",
                                        "50000")
                    Else
                        ' A server that starts with a colon, such as ":60000", has no host part.
                        ' The one-element array holding Nothing makes {0} format as empty, so
                        ' Network Address is blank and only the port is taken.
                        If server.IndexOf(":"c) = 0 Then
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Network Address={0}",
                                            New Object() {Nothing})
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Network Port={0}",
                                            server.Substring(server.IndexOf(":"c) + 1))
                        Else
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Network Address={0}",
                                            [HostIP](server.Substring(0, server.IndexOf(":"c))))
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Network Port={0}",
                                            server.Substring(server.IndexOf(":"c) + 1))
                        End If
                    End If
                    ' A non-empty database is written twice for this type: as Initial Catalog
                    ' above and as Package Collection here.
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Package Collection for DB2 OLEDB MS
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Package Collection={0}", database)
                    End If
                ' Credentials come last and use the UserID fragment or Integrated Security=SSPI
                ' chosen earlier.
                Case DbProviderType.DB2Net
                    'DB2 .NET
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    "Server={0}", server)
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Database={0}", database)
                    End If
                    sb.Append(sUsernamePassword)
                ' The default fragment is rewritten to the short key, so ";Password=p;User ID=u"
                ' becomes ";Pwd=p;User ID=u". The SSPI fragment is left unchanged. The database
                ' goes into Data Source and the server into Location, which Server and Database
                ' read back for strings containing IBMDADB2.
                Case DbProviderType.DB2OleDb
                    'DB2 OLEDB
                    sUsernamePassword = sUsernamePassword.Replace(";Password=", ";Pwd=")
                    sb.Append([Provider].ProviderID)
                    sb.Append(sUsernamePassword)
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for DB2 OLEDB
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Data Source={0}", database)
                    End If
                    sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                    ";Location={0}", server)
                    'Add Mode for DB2 OLEDB
                    sb.Append(";Mode=ReadWrite")
                ' The server is split at its first colon like the DB2OleDbMS case, but the host
                ' name is written as given and never resolved. The Hostname= and Port= keys are
                ' the ones Server and Port read back.
                Case DbProviderType.DB2Odbc
                    'DB2 ODBC
                    sb.Append(provider.ProviderID)
                    If String.IsNullOrEmpty(server) OrElse
                        Not server.Contains(":") Then
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Hostname={0}", server)
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Port={0};Protocol=TCPIP", "50000")
                    Else
                        ' A leading colon gives an empty Hostname and takes the port from the rest
                        ' of the text, as in the DB2OleDbMS case.
                        If server.IndexOf(":"c) = 0 Then
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Hostname={0}", New Object() {Nothing})
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Port={0};Protocol=TCPIP",
                                            server.Substring(server.IndexOf(":"c) + 1))
                        Else
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Hostname={0}",
                                            server.Substring(0, server.IndexOf(":"c)))
                            sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                            ";Port={0};Protocol=TCPIP",
                                            server.Substring(server.IndexOf(":"c) + 1))
                        End If
                    End If
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for DB2 ODBC
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Database={0}", database)
                    End If
                    sb.Append(sUsernamePassword)
                    ' LONGDATACOMPAT=1 is added unless extended already contains a LONGDATACOMPAT=
                    ' key, so the caller's setting is not duplicated.
                    If String.IsNullOrEmpty(extended) OrElse
                        extended.IndexOf("LONGDATACOMPAT=",
                                         StringComparison.OrdinalIgnoreCase) < 0 Then
                        sb.Append(";LONGDATACOMPAT=1")
                    End If
                ' Server and Database appear only when non-empty, and credentials follow them.
                Case DbProviderType.MySqlOdbc
                    'MySQL ODBC
                    sb.Append(provider.ProviderID)
                    If Not String.IsNullOrEmpty(server) Then
                        'Add server for MySQL ODBC
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Server={0}", server)
                    End If
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for MySQL ODBC
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Database={0}", database)
                    End If
                    sb.Append(sUsernamePassword)
                ' There is no ProviderID prefix. Credentials come before Database in this layout.
                Case DbProviderType.MySqlNet
                    'MySQL .NET
                    If Not String.IsNullOrEmpty(server) Then
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        "Server={0}", server)
                    End If
                    sb.Append(sUsernamePassword)
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for MySQL
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Database={0}", database)
                    End If
                ' Same layout as the MySqlOdbc case, with its own ProviderID.
                Case DbProviderType.NuoDbOdbc
                    'NuoDB ODBC
                    sb.Append(provider.ProviderID)
                    If Not String.IsNullOrEmpty(server) Then
                        'Add server for NuoDB ODBC
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Server={0}", server)
                    End If
                    If Not String.IsNullOrEmpty(database) Then
                        'Add Database for NuoDB ODBC
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Database={0}", database)
                    End If
                    sb.Append(sUsernamePassword)
                ' Uses the User=/Password= fragment from the NuoDbNet credential case, placed
                ' between Server and Database.
                Case DbProviderType.NuoDbNet
                    'NuoDB .NET
                    If Not String.IsNullOrEmpty(server) Then
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        "Server={0}", server)
                    End If
                    sb.Append(sUsernamePassword)
                    If Not String.IsNullOrEmpty([database]) Then
                        'Add Database for NuoDB
                        sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                                        ";Database={0}", [database])
                    End If
                ' These types cannot reach here because the early Nothing return tests the
                ' provider class, not this type. The empty case keeps them out of the exception
                ' below.
                Case DbProviderType.NotInitialized, DbProviderType.Unknown
                    'handled above
                Case Else
                    ' Any provider type not named above raises this exception, so a new
                    ' DbProviderType needs its own Case here to build a string.
                    Throw New UnsupportedDbFeaturesException([provider].ProviderType)
            End Select
        End If
        'Add extended property
        If Not String.IsNullOrEmpty(extended) Then sb.Append(";" & extended)

        ' Before this return, a non-empty extended value is appended after one semicolon for every
        ' class except Web and Text. It lands after any defaults such as PLSQLRSet or
        ' LONGDATACOMPAT.
        Return sb.ToString

    End Function

#End Region

End Class

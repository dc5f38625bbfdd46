' Builds a list of database connection choices for the local machine from .NET provider factories,
' OLE DB providers found by the OLE DB enumerator, and ODBC drivers and data source names read
' from the registry. GetProviders pulls from each helper, keeps factories and OLE DB providers
' only when their names match fixed prefixes, and pairs each kept entry's key with display text. A
' key is a factory invariant name or a connection-string fragment such as "Provider=...",
' "Driver=..." or "DSN=...". The three ODBC helpers share RegistryValueList.
Imports System.Data.Common
Imports System.Data.OleDb
Imports Microsoft.Win32

Friend NotInheritable Class DbProviderList
	Private Sub New()
	End Sub
	''' <summary>
	''' Entries appear in source order: factories, OLE DB, ODBC drivers, system DSNs, then user
	''' DSNs. Nothing is sorted or deduplicated, so a DSN defined both system-wide and per user
	''' appears twice.
	''' </summary>
	Friend Shared Function GetProviders() As IList(Of KeyValuePair(Of String, String))
		Dim providers As New List(Of KeyValuePair(Of String, String))()
		For Each de In NetProviderFactoryClasses()
			' Prefixes are compared case-insensitively, and the key stays the bare invariant name
			' with no "Provider=" prefix.
			If de.Key.StartsWith("System.Data.SqlClient", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("System.Data.SqlServerCe.", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("MySql.Data.MySqlClient", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("Oracle.DataAccess.Client", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("IBM.Data.DB2", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("NuoDb.Data.Client", StringComparison.OrdinalIgnoreCase) Then
				providers.Add(New KeyValuePair(Of String, String)(de.Key, de.Value))
			End If
		Next de
		For Each de In OleDbProviderDictionary()
			If de.Key.StartsWith("SQLOLEDB", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("MICROSOFT.SQLSERVER.CE.OLEDB", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("ORAOLEDB", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("MSDAORA", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("IBMDADB2", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("SQLNCLI", StringComparison.OrdinalIgnoreCase) OrElse de.Key.StartsWith("DB2OLEDB", StringComparison.OrdinalIgnoreCase) Then
				' For example, an enumerated name SQLOLEDB gives the key "Provider=SQLOLEDB", with
				' the enumerator's description as the value.
				providers.Add(New KeyValuePair(Of String, String)("Provider=" & de.Key, de.Value))
			End If
		Next de
		For Each s In OdbcDriverList()
			' Both branches add the same pair, so a driver is dropped only when its name contains
			' "Microsoft" and matches none of these prefixes. "SQL Server" gives "Driver=SQL
			' Server", while "Microsoft Access Driver (*.mdb)" is skipped.
			If s.StartsWith("SQL SERVER", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("MICROSOFT ODBC FOR ORACLE", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("IBM DB2 ODBC DRIVER", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("NouDB ODBC", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("MariaDB ODBC", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("MySQL ODBC", StringComparison.OrdinalIgnoreCase) Then
				providers.Add(New KeyValuePair(Of String, String)("Driver=" & s, s))
			Else
				If s.IndexOf("Microsoft", StringComparison.OrdinalIgnoreCase) >= 0 Then
					Continue For
				End If
				providers.Add(New KeyValuePair(Of String, String)("Driver=" & s, s))
			End If
		Next s
		For Each s In OdbcSystemDsnList()
			providers.Add(New KeyValuePair(Of String, String)("DSN=" & s, s))
		Next s
		For Each s In OdbcUserDsnList()
			providers.Add(New KeyValuePair(Of String, String)("DSN=" & s, s))
		Next s
		Return providers
	End Function
	Private Shared Function NetProviderFactoryClasses() As IDictionary(Of String, String)
		Dim dt As DataTable = System.Data.Common.DbProviderFactories.GetFactoryClasses()
		Dim dict As New Dictionary(Of String, String)()
		For Each r As DataRow In dt.Rows
			' Dictionary.Add throws ArgumentException if two factory rows share an invariant name.
			dict.Add(CStr(r("InvariantName")), CStr(r("Name")))
		Next r
		Return dict
	End Function
	Friend Shared Function OleDbProviderDictionary() As IDictionary(Of String, String)
		Dim dict As New Dictionary(Of String, String)()
		Dim oleDbEnumerator As New System.Data.OleDb.OleDbEnumerator()
		Dim data As DataTable
		Try
			data = oleDbEnumerator.GetElements()
		Catch ex As NotImplementedException
			' A machine without OLE DB (Mono) lists no OLE DB provider.
			Return dict
		End Try
		For Each row As DataRow In data.Rows
			' Rows whose SOURCES_TYPE is anything other than 1 are skipped.
			If CInt(row("SOURCES_TYPE")) <> 1 Then
				Continue For
			End If
			' Indexer assignment means a repeated SOURCES_NAME overwrites the earlier description
			' instead of throwing.
			dict(CStr(row("SOURCES_NAME"))) = CStr(row("SOURCES_DESCRIPTION"))
		Next row
		Return dict
	End Function
	Friend Shared Function OdbcDriverList() As IList(Of String)
		Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers")
	End Function
	Friend Shared Function OdbcSystemDsnList() As IList(Of String)
		Return RegistryValueList("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources")
	End Function
	Friend Shared Function OdbcUserDsnList() As IList(Of String)
		Return RegistryValueList("HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources")
	End Function
	Private Shared Function RegistryValueList(ByVal key As String) As IList(Of String)
		Dim list As New List(Of String)()
		' "HKEY_CURRENT_USER\Software\ODBC\ODBC.INI\ODBC Data Sources" splits into five segments.
		' The first picks the hive, and the other four are opened in turn as subkeys.
		Dim parts() As String = key.Split(New Char(){"\"c})
		Dim regKey As RegistryKey
		' The hive name is matched case-insensitively through UCase. Any other first segment
		' returns an empty list without opening anything.
		Select Case UCase(parts(0))
			Case "HKEY_LOCAL_MACHINE"
				regKey = Registry.LocalMachine
			Case "HKEY_CURRENT_USER"
				regKey = Registry.CurrentUser
			Case "HKEY_CLASSES_ROOT"
				regKey = Registry.ClassesRoot
			Case "HKEY_CURRENT_CONFIG"
				regKey = Registry.CurrentConfig
			Case Else
				Return list
		End Select
		Dim i As Integer
		' Opens one subkey per segment; if any is missing, the result is an empty list. Each
		' subkey opened here is closed once the next one is open; the hive itself stays open.
		Dim parentKey As RegistryKey
		For i = 1 To parts.Length - 1
			parentKey = regKey
			regKey = regKey.OpenSubKey(parts(i))
			If i > 1 Then parentKey.Close()
			If regKey Is Nothing Then
				Return list
			End If
		Next i
		Try
			' Only value names are collected; their data is never read. The Finally closes the
			' last key even if reading the names throws.
			For Each s In regKey.GetValueNames()
				list.Add(s)
			Next s
		Finally
			regKey.Close()
		End Try
		Return list
	End Function
End Class

' L7 value to SQL text: each server writes a value of each type as its own literal, and column
' types read from a schema are found by name.
Public Class DataTypeTests

    ''' <summary>
    ''' One value per Excel type, in the column order of the expected literals. "it's" checks quote
    ''' doubling.
    ''' </summary>
    Private Shared ReadOnly Values As Object() = {42, 1.5, True, "it's", New Date(2020, 1, 2, 3, 4, 5), New Date(2020, 1, 2), New TimeSpan(12, 30, 0), New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")}

    ''' <summary>
    ''' The quoted, dashed Guid text shared by the servers that write GUIDs as strings.
    ''' </summary>
    Private Const G As String = "'0f8fad5b-d9cb-469f-a165-70867728950e'"

    <Theory>
    <InlineData("System.Data.SqlClient", "42|1.5|1|N'it''s'|'2020-01-02T03:04:05.000'|'20200102'|'12:30:00.000'|" & G)>
    <InlineData("System.Data.SqlServerCe.4.0", "42|1.5|1|N'it''s'|'2020-01-02 03:04:05.000'|'2020-01-02 00:00:00.000'|'0001-01-01 12:30:00.000'|" & G)>
    <InlineData("Oracle.DataAccess.Client", "42|1.5|1|'it''s'|TO_DATE('2020-01-02 03:04:05', 'YYYY-MM-DD HH24:MI:SS')|TO_DATE('2020-01-02 00:00:00', 'YYYY-MM-DD HH24:MI:SS')|TO_DATE('0001-01-01 12:30:00', 'YYYY-MM-DD HH24:MI:SS')|HEXTORAW('0f8fad5bd9cb469fa16570867728950e')")>
    <InlineData("IBM.Data.DB2", "42|1.5|1|'it''s'|TIMESTAMP('2020-01-02-03.04.05.000000')|DATE('2020-01-02')|TIME('12.30.00')|" & G)>
    <InlineData("MySql.Data.MySqlClient", "42|1.5|1|'it''s'|TIMESTAMP '2020-01-02 03:04:05'|DATE '2020-01-02'|TIME '12:30:00'|" & G)>
    <InlineData("NuoDb.Data.Client", "42|1.5|1|'it''s'|'2020-01-02 03:04:05'|'2020-01-02'|'12:30:00'|" & G)>
    Public Sub ValuesBecomeEachServersLiterals(providerName As String, literals As String)
        ' The provider name alone picks the server whose type table is used.
        Dim types = DbProviders.GetProvider(providerName, "Data Source=x").Server.DataTypes
        ' Each entry is chosen by the value's .NET type.
        Assert.Equal(literals, String.Join("|", Values.Select(Function(v) types.ExcelValueToSqlValueByType(v))))
    End Sub

    <Fact>
    Public Sub ColumnTypesAreFoundByName()
        ' Only a connection string is given here, and the tests show its ODBC driver leading to
        ' SQL Server's types, including datetimeoffset.
        Dim odbc = DbProviders.GetProvider("Driver={SQL Server Native Client 11.0};Server=s")
        Assert.Contains("AS NTEXT", DbDataTypes.GetDataTypeProperties(odbc, "nvarchar", "max", Nothing, Nothing).SelectFieldFormat)
        Dim offset = odbc.Server.DataTypes.GetDataTypeProperties("datetimeoffset")
        Dim d As New Date(2020, 1, 2, 3, 4, 5)
        ' d has no offset of its own, so zzz gives the local one and the expected text matches in
        ' any time zone.
        Assert.Equal("'2020-01-02T03:04:05.0000000" & d.ToString("zzz") & "'", odbc.Server.DataTypes.ExcelValueToSqlValue(d, offset))
        ' NUMBER(1,0), as a schema gives it, is the more specific boolean entry over NUMBER.
        Dim oracle = DbProviders.GetProvider("Oracle.DataAccess.Client", "Data Source=x").Server.DataTypes
        Assert.Equal(DbExcelType.BooleanType, oracle.GetDataTypeProperties("NUMBER", Nothing, "1", "0").ExcelType)
    End Sub

    <Fact>
    Public Sub MySqlLiteralsRoundTripThroughMariaDb()
        ' This needs a running MySQL-compatible server on localhost:3306 with this database and
        ' user, or the first assertion fails.
        Dim c As New DbObjectConnection()
        c.SetConnectionString("MySql.Data.MySqlClient", "Server=localhost;Port=3306;Database=cmtest;User ID=cmtest;Password=cmtest-pw")
        Dim cs = c.DatabaseConnectionString
        Dim p = DbProviders.GetProvider("MySql.Data.MySqlClient", cs)
        ' A random 8-hex-digit suffix keeps separate runs from sharing a table.
        Dim t As String = "l7_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' LastMessage becomes the failure text when the statement fails.
        Assert.True(DbSqlConnect.DbExecuteNonQuery(p, cs, "CREATE TABLE " & t & " (i INT, d DOUBLE, b TINYINT(1), s VARCHAR(20), dt DATETIME, da DATE, ti TIME, g CHAR(36))"), DbLastExecuteStatus.LastMessage)
        Try
            ' Each column's type, as a schema names it, decides the literal.
            Dim batch As New DbBatchCommand(p.Server, 2)
            batch.SqlCommandFormat = "INSERT INTO " & t & " VALUES ({0}, {1}, {2}, {3}, {4}, {5}, {6}, {7})"
            Dim columns = {"INT", "DOUBLE", "TINYINT(1)", "VARCHAR", "DATETIME", "DATE", "TIME", "CHAR"}
            For ix As Integer = 0 To columns.Length - 1
                ' Length 36 is used for the CHAR column that holds the GUID, and 20 for the rest.
                ' Only declarations with {1} use it.
                batch.AddParameter("p" & ix, p.Server.DataTypes.GetDataTypeProperties(columns(ix), If(ix = 7, "36", "20"), Nothing, Nothing), ix)
            Next
            ' A single row, indexed as (row, column).
            Dim data(0, Values.Length - 1) As Object
            For ix As Integer = 0 To Values.Length - 1
                data(0, ix) = Values(ix)
            Next
            batch.AddData(data, 0)
            Assert.True(DbSqlConnect.DbExecuteNonQuery(p, cs, batch.GetSqlCommand(0)), DbLastExecuteStatus.LastMessage)
            Dim table As New DataTable
            Assert.True(DbSqlConnect.DbExecuteReader(p, cs, "SELECT * FROM " & t, AddressOf DbSqlConnect.DbDataReaderToDataTable, table), DbLastExecuteStatus.LastMessage)
            ' Element-wise equality requires each column to come back with its original .NET type,
            ' e.g. TINYINT(1) as Boolean and TIME as TimeSpan.
            Assert.Equal(Values, table.Rows(0).ItemArray)
        Finally
            ' The table is dropped even when an assertion above fails.
            DbSqlConnect.DbExecuteNonQuery(p, cs, "DROP TABLE " & t)
        End Try
    End Sub

End Class

' The library keeps its provider table and last status in shared fields, so no two tests may run
' at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' L3: SQL run on MariaDB through MySql.Data by DbSqlConnect, as other programs call it.
Public Class LibrarySqlTests

    ' The string is built from its parts, as the connection wizard builds it.
    Private Shared ReadOnly Cs As String = Built()

    Private Shared Function Built() As String
        Dim c As New DbObjectConnection()
        ' The failure test below replaces "localhost;Port=3306", "Database=cmtest" and "cmtest-pw"
        ' in the built string. If the builder reorders or renames these keys, those replacements
        ' change nothing and the checks break.
        c.SetConnectionString("MySql.Data.MySqlClient", "Server=localhost;Port=3306;Database=cmtest;User ID=cmtest;Password=cmtest-pw")
        Return c.DatabaseConnectionString
    End Function

    Private Shared Function Provider() As DbProvider
        ' Each call resolves the provider for the same name and string as the built one.
        Return DbProviders.GetProvider("MySql.Data.MySqlClient", Cs)
    End Function

    <Fact>
    Public Sub RunsQueriesNonQueriesAndScriptsOnMariaDb()
        ' A random suffix gives each run its own table.
        Dim t As String = "l3_" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim p = Provider()
        ' On failure the assertion shows the library's last status message.
        Assert.True(DbSqlConnect.DbExecuteNonQuery(p, Cs, "CREATE TABLE " & t & " (id INT, name VARCHAR(20))"), DbLastExecuteStatus.LastMessage)
        Try
            Dim messages As New List(Of String)
            Dim script = "INSERT INTO " & t & " VALUES (1, 'a');" & vbCrLf & "-- print half way" & vbCrLf & "INSERT INTO " & t & " VALUES (2, 'b');" & vbCrLf
            ' The script runs as separate commands, and its "-- print" line reaches the handler as
            ' "half way".
            Assert.True(DbSqlConnect.DbExecuteNonQuery(p, Cs, script, Sub(s, e) messages.Add(e.Message)), DbLastExecuteStatus.LastMessage)
            Assert.Equal("half way", messages(0))
            ' The server's own warnings come through the same handler.
            Assert.True(DbSqlConnect.DbExecuteNonQuery(p, Cs, "DROP TABLE IF EXISTS no_such_table_l3", Sub(s, e) messages.Add(e.Message)))
            ' A warning from DROP TABLE IF EXISTS on a missing table arrives as the second
            ' message.
            Assert.Contains("no_such_table_l3", messages(1))

            ' A capacity of 10 leaves room for both rows added below.
            Dim batch As New DbBatchCommand(p.Server, 10)
            ' {0} and {1} are filled from the parameters added with indexes 0 and 1.
            batch.SqlCommandFormat = "INSERT INTO " & t & " VALUES ({0}, {1})"
            batch.AddParameter("id", p.Server.DataTypes.GetDataTypeProperties(DbExcelType.IntegerType), 0)
            batch.AddParameter("name", p.Server.DataTypes.GetDataTypeProperties(DbExcelType.StringType), 1)
            Dim data As Object(,) = {{3, "c"}, {4, "d"}}
            ' Each call adds one row of the 2D array, given by its row index, so ids 3 and 4 are
            ' inserted.
            batch.AddData(data, 0)
            batch.AddData(data, 1)
            Assert.True(DbSqlConnect.DbExecuteBatchCommands(p, Cs, {batch}), DbLastExecuteStatus.LastMessage)

            Dim table As New DataTable
            ' DbDataReaderToDataTable fills the given table. The two script rows plus the two
            ' batch rows give four, ordered by id.
            Assert.True(DbSqlConnect.DbExecuteReader(p, Cs, "SELECT id, name FROM " & t & " ORDER BY id", AddressOf DbSqlConnect.DbDataReaderToDataTable, table), DbLastExecuteStatus.LastMessage)
            Assert.Equal(4, table.Rows.Count)
            Assert.Equal("d", table.Rows(3)("name"))

            Dim names As IList(Of String) = New List(Of String)
            Assert.True(DbSqlConnect.DbExecuteReader(p, Cs, "SELECT name FROM " & t & " ORDER BY id", AddressOf DbSqlConnect.DbDataReaderToStringList, names))
            Assert.Equal({"a", "b", "c", "d"}, names)
        Finally
            DbSqlConnect.DbExecuteNonQuery(p, Cs, "DROP TABLE " & t)
        End Try
    End Sub

    <Fact>
    Public Sub BatchBufferGrowsWhenFull()
        ' Both capacities are below the three rows added, so AddData has to grow the buffer.
        For Each capacity As Integer In {0, 1}
            Dim batch As New DbBatchCommand(Provider().Server, capacity)
            batch.SqlCommandFormat = "INSERT INTO t VALUES ({0})"
            batch.AddParameter("id", batch.Server.DataTypes.GetDataTypeProperties(DbExcelType.IntegerType), 0)
            Dim data As Object(,) = {{1}, {2}, {3}}
            For row As Integer = 0 To 2
                batch.AddData(data, row)
            Next
            ' GetSqlCommand(2) formats the third row into the command format.
            Assert.Equal("INSERT INTO t VALUES (3)", batch.GetSqlCommand(2))
        Next
    End Sub

    <Fact>
    Public Sub FailingStatementGivesClassifiedStatusAndMessage()
        Dim p = Provider()
        ' A missing table is classed as SqlError, and its name appears in the message.
        Assert.False(DbSqlConnect.DbExecuteNonQuery(p, Cs, "SELECT * FROM no_such_table_l3"))
        Assert.Equal(DbExecuteStatus.SqlError, DbLastExecuteStatus.LastStatus)
        Assert.Contains("no_such_table_l3", DbLastExecuteStatus.LastMessage)

        Assert.False(DbSqlConnect.DbExecuteNonQuery(p, Cs.Replace("cmtest-pw", "wrong"), "SELECT 1"))
        ' A wrong password is classed as LoginNotFound.
        Assert.Equal(DbExecuteStatus.LoginNotFound, DbLastExecuteStatus.LastStatus)
        Assert.False(DbSqlConnect.DbExecuteNonQuery(p, Cs.Replace("Database=cmtest", "Database=no_such_db_l3"), "SELECT 1"))
        Assert.Equal(DbExecuteStatus.DatabaseNotFound, DbLastExecuteStatus.LastStatus)
        Assert.False(DbSqlConnect.DbExecuteNonQuery(p, Cs.Replace("localhost;Port=3306", "127.0.0.1;Port=1"), "SELECT 1"))
        Assert.Equal(DbExecuteStatus.ServerNotFound, DbLastExecuteStatus.LastStatus)
        Assert.False(DbSqlConnect.DbExecuteNonQuery(p, "", "SELECT 1"))
        ' An empty connection string gets a status of its own.
        Assert.Equal(DbExecuteStatus.EmptyConnectionString, DbLastExecuteStatus.LastStatus)
    End Sub

End Class

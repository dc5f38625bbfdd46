' L4 script splitting, L5 command text parsing, L6 name and value helpers, L7 data types, each
' through the server DbProviders gives for a provider, as other programs reach them.
Public Class LibraryParserTests

    ''' <summary>
    ''' Resolves the provider for an invariant name and returns its server, which carries the batch
    ''' terminator, print command, name quoting and data types that the tests below use.
    ''' </summary>
    Private Shared Function ServerOf(providerName As String) As DbServer
        Return DbProviders.GetProvider(providerName, "Data Source=x").Server
    End Function

    ''' <summary>
    ''' Flattens each command into one comparable string. Internal commands get a "print:" prefix,
    ''' carriage returns are dropped and line feeds become spaces, so "CREATE PROCEDURE p()" &amp;
    ''' vbCrLf &amp; "BEGIN" compares as "CREATE PROCEDURE p() BEGIN".
    ''' </summary>
    Private Shared Function Texts(commands As IList(Of DbExecuteCommand)) As String()
        Return commands.Select(Function(c) If(c.IsInternal, "print:", "") & c.CommandText.Replace(vbCr, "").Replace(vbLf, " ")).ToArray()
    End Function

    <Fact>
    Public Sub ScriptsSplitAtEachServersTerminator()
        Dim sql = ServerOf("System.Data.SqlClient")
        ' A lowercase "go" splits like "GO", and the "-- print done" line becomes an internal
        ' command with text "done". The literal 'x GO'' ;' stays whole: its doubled quote does not
        ' end it, and GO and ";" inside it do not split. The trailing GO adds no empty command.
        Assert.Equal({"CREATE TABLE t (a int)", "print:done", "INSERT INTO t VALUES ('x GO'' ;')", "SELECT * FROM t"},
                     Texts(DbSqlScriptParser.ParseStandardScriptToCommands("CREATE TABLE t (a int)" & vbCrLf & "go" & vbCrLf & "-- print done" & vbCrLf & "INSERT INTO t VALUES ('x GO'' ;')" & vbCrLf & "GO" & vbCrLf & "SELECT * FROM t" & vbCrLf & "GO", sql.ScriptBatchTerminator, sql.ScriptPrintCommand)))
        Dim mySql = ServerOf("MySql.Data.MySqlClient")
        ' DELIMITER $$ switches the terminator, so both inner semicolons stay inside the procedure
        ' until END$$. DELIMITER ; then restores ";" for CALL p(). The DELIMITER lines give no
        ' command of their own. The double space in "BEGIN  SELECT 1;" is the line end turned into
        ' a space by Texts, followed by the line's own leading space.
        Assert.Equal({"DROP PROCEDURE IF EXISTS p", "CREATE PROCEDURE p() BEGIN  SELECT 1;  SELECT 2; END", "CALL p()"},
                     Texts(DbSqlScriptParser.ParseStandardScriptToCommands("DROP PROCEDURE IF EXISTS p;" & vbCrLf & "DELIMITER $$" & vbCrLf & "CREATE PROCEDURE p()" & vbCrLf & "BEGIN" & vbCrLf & " SELECT 1;" & vbCrLf & " SELECT 2;" & vbCrLf & "END$$" & vbCrLf & "DELIMITER ;" & vbCrLf & "CALL p();", mySql.ScriptBatchTerminator, mySql.ScriptPrintCommand)))
        ' The Oracle parser takes no terminator. "prompt" becomes a print command and "set define
        ' off" gives no command. A plain statement loses its ";". A PL/SQL block keeps its inner
        ' and final semicolons and ends at the "/" line, with its last line end shown as the
        ' trailing space. The unterminated last block gets "END;" and a line end too.
        Assert.Equal({"print:Creating table", "CREATE TABLE t (a NUMBER)", "CREATE OR REPLACE PROCEDURE p AS BEGIN   NULL; END; ", "BEGIN p; END; "},
                     Texts(DbSqlScriptParser.ParseOracleScriptToCommands("prompt Creating table" & vbCrLf & "set define off" & vbCrLf & "CREATE TABLE t (a NUMBER);" & vbCrLf & "CREATE OR REPLACE PROCEDURE p AS" & vbCrLf & "BEGIN" & vbCrLf & "  NULL;" & vbCrLf & "END;" & vbCrLf & "/" & vbCrLf & "BEGIN p; END")))
    End Sub

    <Fact>
    Public Sub ScriptSplittingRules()
        ' A final terminator without a line end after it is cut off too.
        Assert.Equal({"SELECT 1", "SELECT 2"}, Texts(DbSqlScriptParser.ParseStandardScriptToCommands("SELECT 1;" & vbLf & "SELECT 2;", ";", Nothing)))
        ' A terminator inside a literal or followed by more text on its line does not split; a
        ' last part of comments only is dropped.
        Assert.Equal({"SELECT 'a;" & vbLf & "b'; SELECT 3"}, DbSqlScriptParser.ParseStandardScriptToCommands("SELECT 'a;" & vbLf & "b'; SELECT 3;" & vbLf & "-- end" & vbLf, ";", Nothing).Select(Function(c) c.CommandText).ToArray())
        ' A delimiter block whose terminator ends the script is closed by it.
        Assert.Equal({"CREATE PROCEDURE p() BEGIN SELECT 1; END"}, Texts(DbSqlScriptParser.ParseStandardScriptToCommands("DELIMITER $$" & vbCrLf & "CREATE PROCEDURE p() BEGIN SELECT 1; END$$", ";", Nothing)))
        ' "SELECT 1" ends at ";". The procedure after DELIMITER $$ keeps its inner semicolon and
        ' ends at "$$". The trailing line feed adds nothing.
        Assert.Equal({"SELECT 1", "CREATE PROCEDURE p() BEGIN SELECT 2; END"}, Texts(DbSqlScriptParser.ParseStandardScriptToCommands("SELECT 1;" & vbLf & "DELIMITER $$" & vbLf & "CREATE PROCEDURE p() BEGIN SELECT 2; END$$" & vbLf, ";", Nothing)))
        ' A print line with no text gives an empty message; a last one, as a comment, is dropped.
        Assert.Equal({"print:", "SELECT 1"}, Texts(DbSqlScriptParser.ParseStandardScriptToCommands("-- print" & vbCrLf & "SELECT 1;" & vbCrLf & "-- print", ";", Nothing)))
        ' Blank lines and spaces after the last terminator give no further command.
        Dim batch As New DbSqlScriptBatchParser("SELECT 1;" & vbCrLf & vbCrLf & "  ", ";")
        ' GetNextCommand returns one command per call and Nothing once only whitespace is left, so
        ' a caller can loop until Nothing.
        Assert.Equal({"SELECT 1", Nothing}, {batch.GetNextCommand(), batch.GetNextCommand()})
        ' For empty text the standard parser returns Nothing, not an empty list, so callers must
        ' check for Nothing.
        Assert.Null(DbSqlScriptParser.ParseStandardScriptToCommands("", ";", Nothing))
        ' The Oracle parser, given Nothing, returns an empty collection instead.
        Assert.Empty(DbSqlScriptParser.ParseOracleScriptToCommands(Nothing))
        Dim command As New DbExecuteCommand With {.CommandText = "SELECT" & vbCrLf & "* FROM t"}
        ' Setting CommandText puts a space before each line break that lacks one, so "SELECT" &
        ' vbCrLf becomes "SELECT " & vbCrLf.
        Assert.Equal("SELECT " & vbCrLf & "* FROM t", command.CommandText)
        Assert.False(command.IsNonQuery)
        ' IsNonQuery is judged from the text and ignores case: lowercase "delete" counts as a
        ' non-query, a SELECT does not.
        Assert.True(New DbExecuteCommand With {.CommandText = "delete FROM t"}.IsNonQuery)
        Assert.True(DbExecuteCommand.IsCommentOnly("-- a" & vbCrLf & "  -- b"))
        ' An indented "  -- b" line counts as a comment, but "--a", with no space after the
        ' dashes, does not.
        Assert.False(DbExecuteCommand.IsCommentOnly("--a"))
    End Sub

    <Theory>
    <InlineData("SELECT * FROM [dbo].[Orders] o WHERE Id = 1", "dbo.Orders", "VIEW")>
    <InlineData("SELECT a FROM `cmtest`.`t` AS x ORDER BY a", "cmtest.t", "VIEW")>
    <InlineData("SELECT a FROM t JOIN u ON t.id = u.id", Nothing, "VIEW")>
    <InlineData("SELECT a FROM t1, t2", Nothing, "VIEW")>
    <InlineData("EXEC [dbo].[my proc] @a = 1", "dbo.my proc", "PROCEDURE")>
    <InlineData("EXEC dbo.usp_Get 1", "dbo.usp_Get", "PROCEDURE")>
    <InlineData("BEGIN pkg.proc(:cur); END;", "pkg.proc", "PROCEDURE")>
    <InlineData("BEGIN TRANSACTION", "TRANSACTION", "PROCEDURE")>
    <InlineData("{CALL p(?)}", "p", "PROCEDURE")>
    <InlineData("SELECT pkg.fn(1) FROM DUAL", "pkg.fn", "FUNCTION")>
    <InlineData("uspGetOrders", "uspGetOrders", "VIEW")>
    Public Sub CommandTextGivesItsQueryObjectAndType(commandText As String, queryObject As String, objectType As String)
        ' The expected query object drops brackets and backticks and keeps schema.name, as in
        ' "[dbo].[my proc]" giving "dbo.my proc". A join or a comma list of tables gives Nothing.
        ' "BEGIN TRANSACTION" is read as a procedure named TRANSACTION.
        Assert.Equal(queryObject, DbSqlParser.GetQueryObjectFromCommandText(commandText))
        ' EXEC, BEGIN blocks and {CALL} give PROCEDURE. A function call in the select list gives
        ' FUNCTION. A plain SELECT and a bare name give VIEW.
        Assert.Equal(objectType, DbSqlParser.GetObjectTypeFromCommandText(commandText))
    End Sub

    <Fact>
    Public Sub CommandTextGivesSqlKindValuesFieldsAndParameters()
        Assert.True(DbSqlParser.IsSqlCode("UPDATE t SET a = 1 WHERE b = 2"))
        ' The same UPDATE is accepted with a WHERE clause and rejected without one.
        Assert.False(DbSqlParser.IsSqlCode("UPDATE t SET a = 1"))
        Dim values As New Dictionary(Of String, String)
        ' Pairs from all four calls collect in one dictionary. Names lose "@", literals keep their
        ' quotes and doubled quotes, a comma inside quotes does not split, and NULL stays as text.
        DbSqlParser.ExtractQueryValues("EXEC dbo.p @a = 1, @b = 'x,y', @c = NULL", values)
        ' Named arguments written with "=>" in a PL/SQL call are read as well: d gets 2.
        DbSqlParser.ExtractQueryValues("BEGIN pkg.p(d => 2); END;", values)
        DbSqlParser.ExtractQueryValues("SELECT * FROM t WHERE e = 'it''s'", values)
        ' The name f appears twice, and the dictionary keeps the last value, 2.
        DbSqlParser.ExtractQueryValues("SELECT * FROM t WHERE f = 1 OR f = 2", values)
        Assert.Equal("a=1|b='x,y'|c=NULL|d=2|e='it''s'|f=2", String.Join("|", values.Select(Function(kv) kv.Key & "=" & kv.Value)))
        Dim fields As New List(Of String)
        ' DISTINCT is dropped and the list splits only at top-level commas. Commas inside
        ' parentheses, quotes or brackets stay in their field, and an alias stays with its field.
        DbSqlParser.ParseSelectFields("SELECT DISTINCT a, ISNULL(b, 0) AS c, 'x,y' d, [e,f] FROM t", fields)
        Assert.Equal({"a", "ISNULL(b, 0) AS c", "'x,y' d", "[e,f]"}, fields)
        ' A line feed between the mode and the name still separates them. Backticks are removed,
        ' and DECIMAL(18,2) splits into type, precision "18" and scale "2", all as strings.
        Dim declared = DbMySQL.ParseParamList("OUT" & vbLf & "`qty` DECIMAL(18,2)")(0)
        Assert.Equal({"OUT", "qty", "DECIMAL", "18", "2"}, {declared.PARAMETER_MODE, declared.PARAMETER_NAME, declared.DATA_TYPE, declared.NUMERIC_PRECISION, declared.NUMERIC_SCALE})
        Dim pattern = ServerOf("System.Data.SqlClient").SqlParameterPattern
        Dim format = "SELECT * FROM t WHERE a = @a AND b = @b OR c = @a"
        Dim names As New List(Of String)
        ' Each @name is listed once, in order of first use, so @a used twice gives {"a", "b"}.
        DbSqlParser.ExtractParameterNames(format, pattern, names)
        Assert.Equal({"a", "b"}, names)
        values.Clear()
        ' The format is matched against real text, and the text at each parameter's place is
        ' taken. a is 10, b is 'x y' with its quotes, and the extra space before it is skipped.
        ' The second @a meets the same 10 and adds nothing.
        DbSqlParser.ExtractParameterValues(format, pattern, "SELECT * FROM t WHERE a = 10 AND b =  'x y' OR c = 10", values)
        Assert.Equal("a=10|b='x y'", String.Join("|", values.Select(Function(kv) kv.Key & "=" & kv.Value)))
    End Sub

    <Fact>
    Public Sub NamesAreSplitBracketedAndFormattedForEachServer()
        Dim schema As String = Nothing, name As String = Nothing
        ' Only the last two dot-separated parts are kept, so the database name drops out. The dot
        ' inside "[a.b]" stays part of the name.
        DbSqlHelper.ParseQueryObject("Northwind.[dbo].[a.b]", schema, name)
        Assert.Equal({"dbo", "a.b"}, {schema, name})
        ' A dot inside double quotes does not split the schema.
        Assert.Equal("my.schema", DbSqlHelper.GetObjectSchema("""my.schema"".""t"""))
        ' A name ending in a dot has no object name and gives Nothing.
        Assert.Null(DbSqlHelper.GetObjectName("dbo."))
        ' SQL Server re-quotes a canonic name in brackets. GetQueryObject strips quotes from an
        ' already bracketed schema and quotes a plain name only when it holds a dot.
        Assert.Equal({"[dbo].[Orders]", "dbo.Orders", "[dbo].[a.b]"}, CanonicNames(ServerOf("System.Data.SqlClient")))
        ' MySQL uses backticks in the same places.
        Assert.Equal({"`dbo`.`Orders`", "dbo.Orders", "`dbo`.`a.b`"}, CanonicNames(ServerOf("MySql.Data.MySqlClient")))
        ' SQL Server CE drops the schema altogether.
        Assert.Equal({"[Orders]", "Orders", "[a.b]"}, CanonicNames(ServerOf("System.Data.SqlServerCe.4.0")))
        ' MySQL's PROCEDURE format takes the object as {0} and the arguments as {1}, and ends with
        ' ";" and a line end.
        Assert.Equal("CALL dbo.p(1);" & vbCrLf, String.Format(DbProviders.GetProvider("MySql.Data.MySqlClient").ExecuteFormat("PROCEDURE"), "dbo.p", "1"))
        ' Trailing spaces are trimmed before one ";" is added.
        Assert.Equal("SELECT 1;", DbSqlHelper.FormatSqlCommandEnd("SELECT 1 "))
        ' The Excel form removes a final ";" and a following GO line.
        Assert.Equal("SELECT 1", DbSqlHelper.FormatExcelSqlCommandEnd("SELECT 1;" & vbCrLf & "GO"))
        ' A name ending in "go" is no GO.
        Assert.Equal("SELECT * FROM cargo", DbSqlHelper.FormatExcelSqlCommandEnd("SELECT * FROM cargo"))
        ' The same text, outside the Excel form, gets a ";" appended instead.
        Assert.Equal("SELECT * FROM cargo;", DbSqlHelper.FormatSqlCommandEnd("SELECT * FROM cargo"))
        ' FormatSqlLineEnd adds vbNewLine after the ";".
        Assert.Equal("SELECT * FROM cargo;" & vbNewLine, DbSqlHelper.FormatSqlLineEnd("SELECT * FROM cargo"))
    End Sub

    Private Shared Function CanonicNames(server As DbServer) As String()
        ' There are three cases per server: a bracketed name made canonic, a bracketed schema with
        ' a plain name, and a plain schema with a name that holds a dot.
        Return {server.GetCanonicObject("[dbo].[Orders]"), server.GetQueryObject("[dbo]", "Orders"), server.GetQueryObject("dbo", "a.b")}
    End Function

    <Fact>
    Public Sub ValuesConvertBetweenSqlTextAndTypedValues()
        ' The outer quotes are removed and the doubled quote becomes one.
        Assert.Equal("O'Brien", DbSqlHelper.SqlValueToExcelValue("'O''Brien'"))
        ' Quoted text that reads as a date and time becomes a Date.
        Assert.Equal(New Date(2020, 1, 2, 3, 4, 5), DbSqlHelper.SqlValueToExcelValue("'2020-01-02 03:04:05'"))
        Assert.Equal(DbExcelType.TimeType, DbSqlHelper.GetValueExcelType(DbSqlHelper.SqlValueToExcelValue("'12:30:00'")))
        ' Unquoted text is trimmed and becomes the number 12.5.
        Assert.Equal(12.5, DbSqlHelper.SqlValueToExcelValue(" 12.5 "))
        ' A lowercase "null" becomes Nothing.
        Assert.Null(DbSqlHelper.SqlValueToExcelValue("null"))
        ' With BooleanType requested, 'Y' becomes True.
        Assert.Equal(True, DbSqlHelper.SqlValueToExcelValue("'Y'", DbExcelType.BooleanType))
        ' A comma is accepted as the decimal separator here: "1,5" gives 1.5.
        Assert.Equal(1.5, DbSqlHelper.CmdValueToObject("1,5"))
        ' Unquoted time text becomes a TimeSpan.
        Assert.Equal(New TimeSpan(12, 30, 0), DbSqlHelper.CmdValueToObject("12:30:00"))
        ' Outer double quotes are removed and the doubled double quote becomes one.
        Assert.Equal("a""b", DbSqlHelper.CmdValueToObject("""a""""b"""))
        ' RibbonValueToExcelValue converts by the requested type. IntegerType gives 42, and
        ' VariantType gives 1.5 for "1.5".
        Assert.Equal(42, DbSqlHelper.RibbonValueToExcelValue("42", DbExcelType.IntegerType))
        Assert.Equal(1.5, DbSqlHelper.RibbonValueToExcelValue("1.5", DbExcelType.VariantType))
        Assert.Equal(New Guid("0f8fad5b-d9cb-469f-a165-70867728950e"), DbSqlHelper.RibbonValueToExcelValue("0f8fad5b-d9cb-469f-a165-70867728950e", DbExcelType.GuidType))
        ' Text that is not a whole number fails IntegerType with a message meant for the user.
        Assert.Equal("Enter an integer value", Assert.Throws(Of InvalidCastException)(Function() DbSqlHelper.RibbonValueToExcelValue("3.5", DbExcelType.IntegerType)).Message)
        ' An ImageType value cannot be given as text.
        Assert.Throws(Of InvalidCastException)(Function() DbSqlHelper.RibbonValueToExcelValue("x", DbExcelType.ImageType))
        ' An OLE date of 0.25 is 6:00 on the OLE base day, a time with no date part, and so is
        ' classed as TimeType.
        Assert.Equal(DbExcelType.TimeType, DbSqlHelper.GetValueExcelType(Date.FromOADate(0.25)))
        ' A date at midnight is classed as DateType.
        Assert.Equal(DbExcelType.DateType, DbSqlHelper.GetValueExcelType(New Date(2020, 1, 2)))
        Dim b As Boolean = True
        ' "n" is accepted and sets b to False, although b started as True.
        Assert.True(DbSqlHelper.TryParseBoolean("n", b))
        Assert.False(b)
        ' The integer 2 is not read as a boolean, so the call returns False.
        Assert.False(DbSqlHelper.TryParseBoolean(2, b))
    End Sub

    <Fact>
    Public Sub ValuesBecomeSqlTextByEachServersDataTypes()
        Dim g As New Guid("0f8fad5b-d9cb-469f-a165-70867728950e")
        Dim oracle = ServerOf("Oracle.DataAccess.Client").DataTypes
        ' Oracle writes a Guid as HEXTORAW of its 32 hex digits, without dashes.
        Assert.Equal("HEXTORAW('0f8fad5bd9cb469fa16570867728950e')", oracle.ExcelValueToSqlValueByType(g))
        ' Long Oracle text is cut into literals of 4000 characters before its quotes are doubled.
        Assert.Equal("'" & New String("a"c, 3999) & "''' || 'b'", oracle.ExcelValueToSqlValueByType(New String("a"c, 3999) & "'b"))
        Dim mySql = ServerOf("MySql.Data.MySqlClient").DataTypes
        ' MySQL writes a Guid as quoted text with dashes.
        Assert.Equal("'0f8fad5b-d9cb-469f-a165-70867728950e'", mySql.ExcelValueToSqlValueByType(g))
        Assert.Equal("'it''s'", mySql.ExcelValueToSqlValueByType("it's"))
        ' Written by value, numeric text stays unquoted.
        Assert.Equal("1.5", mySql.ExcelValueToSqlValueByValue("1.5"))
        ' Text that is a lone quote is written as NULL.
        Assert.Equal("NULL", mySql.ExcelValueToSqlValueByType("'"))
        Dim guidType = mySql.GetDataTypeProperties(DbExcelType.GuidType)
        ' The MySQL Guid type is CHAR of the given length, and its select field is the name in
        ' backticks.
        Assert.Equal({"CHAR(36)", "`id`"}, {guidType.FormatDataType("36", Nothing, Nothing), guidType.FormatSelectField("id")})
        ' MySQL accepts a lowercase "char" of length 36 as able to hold a Guid.
        Assert.True(mySql.IsGuidSuitable("char", "36"))
        ' DB2 does not accept CHAR(36) for a Guid.
        Assert.False(ServerOf("IBM.Data.DB2").DataTypes.IsGuidSuitable("CHAR", "36"))
        ' An unregistered type is read-only and writes NULL.
        Dim unknown = mySql.GetDataTypeProperties("GEOMETRY", Nothing, Nothing, Nothing)
        Assert.True(unknown.IsReadOnly)
        Assert.Equal("NULL", mySql.ExcelValueToSqlValue(1, unknown))
        ' The Microsoft DB2 OLE DB provider reads long text through a cast, and cannot write it.
        Dim db2MS = DbProviders.GetProvider("Provider=DB2OLEDB;Data Source=x")
        Dim clob = DbDataTypes.GetDataTypeProperties(db2MS, "CLOB", "1000", Nothing, Nothing)
        ' A CLOB of length 1000 is selected as a CAST to VARCHAR(1000) in double quotes, with an
        ' alias giving back its column name.
        Assert.Equal("CAST(""c"" AS VARCHAR(1000)) AS ""c""", clob.FormatSelectField("c"))
        Assert.True(clob.IsReadOnly)
        ' With "max" as the length, the select format compares against 32672 and yields '<...>'
        ' past it.
        Assert.Contains("> 32672 THEN '<...>'", DbDataTypes.GetDataTypeProperties(db2MS, "CLOB", "max", Nothing, Nothing).SelectFieldFormat)
    End Sub

End Class

' Holds the catalogue of a server's column types, keyed both by type name and by Excel value kind,
' and uses it to turn Excel cell values into SQL literal text. AddDataType fills both lookups: the
' name lookup keeps the last entry added for a name, while the kind lookup keeps the first entry
' added for each kind, so registration order decides which type renders a value of that kind. The
' GetDataTypeProperties overloads resolve a column's properties and clone an entry before any
' per-column or per-provider change. ExcelValueToSqlValue renders by the column's Excel type and,
' on a parse failure, can fall back to rendering by the value's own kind.
Option Strict On

Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Text

''' <summary>
''' Specifies data types supported by database server.
''' </summary>
Public Class DbDataTypes
    ''' <summary>
    ''' Supplies the ServerType that selects server-specific GUID types and literal rules.
    ''' </summary>
    Private Server As DbServer

    Friend Sub New(server As DbServer)
        Me.Server = server
    End Sub

    ''' <summary>
    ''' When set before types are added, AddDataType folds each name to that case, and uppercase
    ''' wins if both flags are set; lookups ignore case anyway, so the flags only affect the stored
    ''' DataType text.
    ''' </summary>
    Friend Property IsDataTypeInUppercase() As Boolean = False
    Friend Property IsDataTypeInLowercase() As Boolean = False
    ''' <summary>
    ''' First registered type for each Excel value kind; used to pick a type for a value when no
    ''' column type is known.
    ''' </summary>
    Private ValueDataTypeDictionary As New Dictionary(Of DbExcelType, DbDataTypeProperties)()

    ''' <summary>
    ''' Keys compare without regard to case, so "VARCHAR" and "varchar" find the same entry.
    ''' </summary>
    Friend ReadOnly Property DataTypeDictionary As New Dictionary(Of String, DbDataTypeProperties)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Adds new data type.
    ''' </summary>
    Friend Sub AddDataType(dataType As String, excelType As DbExcelType, dbType As DbType, dataTypeNameFormat As String, selectFieldFormat As String,
                           isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String)
        ' A MaxSelectLength of 0 turns off the long-column select switch in GetDataTypeProperties,
        ' which requires a positive limit.
        Me.AddDataType(dataType, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat, toStringFormat, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Adds new data type.
    ''' </summary>
    Friend Sub AddDataType(dataType As String, excelType As DbExcelType, dbType As DbType, dataTypeNameFormat As String, selectFieldFormat As String,
                           isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String,
                           maxSelectLength As Integer, maxSelectFieldFormat As String)
        If Me.IsDataTypeInUppercase Then
            dataType = dataType.ToUpperInvariant()
        ElseIf Me.IsDataTypeInLowercase Then
            dataType = dataType.ToLowerInvariant()
        End If

        Dim dataTypeProperties As New DbDataTypeProperties(dataType, excelType, dbType, dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat,
                                                           toStringFormat, maxSelectLength, maxSelectFieldFormat)
        ' A later registration under the same name replaces the earlier entry.
        Me.DataTypeDictionary(dataType) = dataTypeProperties
        ' Only the first type registered for a kind is kept here, so later types of the same kind
        ' stay reachable by name only.
        If (Not Me.ValueDataTypeDictionary.ContainsKey(excelType)) Then
            Me.ValueDataTypeDictionary(excelType) = dataTypeProperties
        End If
    End Sub

    ''' <summary>
    ''' Gets data type properties.
    ''' </summary>
    Public Function GetDataTypeProperties(dataType As String, maxLength As String, precision As String, scale As String) As DbDataTypeProperties
        ' A column with no type name is looked up as "variant".
        If String.IsNullOrEmpty(dataType) Then
            dataType = "variant"
        End If

        Dim dataTypeProperties As DbDataTypeProperties = Nothing
        If Not Me.DataTypeDictionary.TryGetValue(dataType, dataTypeProperties) Then
            ' An unregistered name gets a fresh entry with Unknown kind and no select or value
            ' format, so it is read-only and its name format "{0}" just echoes the name; -1 keeps
            ' the long-column switch off.
            Return New DbDataTypeProperties(dataType, DbExcelType.Unknown, DbType.Object, "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
        End If

        ' Formatting with the column's sizes may produce the name of a more specific registered
        ' type. For example, with a name format of "{0}({1})", "varbinary" and length "-1" give
        ' "varbinary(max)", and if that name is registered its entry replaces the base one.
        Dim formatDataType As String = dataTypeProperties.FormatDataType(maxLength, precision, scale)
        If (Not String.Equals(dataType, formatDataType, StringComparison.OrdinalIgnoreCase)) Then
            Dim formatDataTypeProperties As DbDataTypeProperties = Nothing
            If (Me.DataTypeDictionary.TryGetValue(formatDataType, formatDataTypeProperties)) Then
                dataTypeProperties = formatDataTypeProperties
            End If
        End If

        Dim lengthValue As Integer
        ' Long-column switch: with MaxSelectLength 4000 and maxLength "8000", a clone is returned
        ' whose SelectFieldFormat is MaxSelectFieldFormat. A maxLength that does not parse as an
        ' integer keeps the normal format.
        If dataTypeProperties.MaxSelectLength > 0 AndAlso Integer.TryParse(maxLength, lengthValue) AndAlso lengthValue > dataTypeProperties.MaxSelectLength Then
            dataTypeProperties = dataTypeProperties.Clone()
            dataTypeProperties.SelectFieldFormat = dataTypeProperties.MaxSelectFieldFormat
        End If
        Return dataTypeProperties
    End Function

    ''' <summary>
    ''' Gets data type properties.
    ''' </summary>
    Public Function GetDataTypeProperties(dataType As String) As DbDataTypeProperties
        ' Unlike the sized overload, an empty name gives Nothing rather than the "variant" entry.
        If String.IsNullOrEmpty(dataType) Then
            Return Nothing
        End If

        Dim dataTypeProperties As DbDataTypeProperties = Nothing
        ' Entries found here are the stored ones, not copies, so changing a returned object
        ' changes the catalogue.
        If Me.DataTypeDictionary.TryGetValue(dataType, dataTypeProperties) Then
            Return dataTypeProperties
        ElseIf dataType.IndexOf("("c) > 0 AndAlso Me.DataTypeDictionary.TryGetValue(dataType.Substring(0, dataType.IndexOf("("c)).Trim(), dataTypeProperties) Then
            Return dataTypeProperties
        Else
            Return New DbDataTypeProperties(dataType, DbExcelType.Unknown, DbType.Object, "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Gets data type properties suitable for checked Excel type.
    ''' </summary>
    Public Function GetDataTypeProperties(valueType As DbExcelType) As DbDataTypeProperties
        ' A kind with its own registered type is answered directly; the fallbacks below apply only
        ' to unregistered kinds.
        Dim props As DbDataTypeProperties = Nothing
        If Me.ValueDataTypeDictionary.TryGetValue(valueType, props) Then
            Return props
        Else
            Select Case valueType
                ' Date, time and offset kinds without their own type borrow the DateTimeType
                ' entry; if that is missing too, the default below is used.
                Case DbExcelType.DateTimeType, DbExcelType.DateType, DbExcelType.TimeType, DbExcelType.DateTimeOffsetType
                    If Me.ValueDataTypeDictionary.TryGetValue(DbExcelType.DateTimeType, props) Then
                        Return props
                    End If
                Case DbExcelType.GuidType
                    ' An unregistered GUID kind maps to a fixed text or raw type whose name and
                    ' length match the pairs accepted by IsGuidSuitable; other servers get the
                    ' default below.
                    Select Case Me.Server.ServerType
                        Case DbServerType.Oracle
                            Return Me.GetDataTypeProperties("RAW", "16", Nothing, Nothing)
                        Case DbServerType.DB2
                            Return Me.GetDataTypeProperties("CHARACTER", "36", Nothing, Nothing)
                        Case DbServerType.MySql, DbServerType.NuoDB
                            Return Me.GetDataTypeProperties("CHAR", "36", Nothing, Nothing)
                    End Select
            End Select

            ' props is Nothing whenever no lookup succeeded. The default has an empty name and
            ' Unknown kind, so ExcelValueToSqlValue renders any value with it as NULL.
            If props Is Nothing Then
                Return New DbDataTypeProperties("", DbExcelType.Unknown, DbType.Object, "{0}", Nothing, False, Nothing, Nothing, -1, Nothing)
            Else
                Return props
            End If
        End If
    End Function

    ''' <summary>
    ''' Gets data type properties.
    ''' </summary>
    Public Shared Function GetDataTypeProperties(provider As DbProvider, dataType As String, maxLength As String, precision As String, scale As String) As DbDataTypeProperties
        ' Resolves through the provider's server catalogue and then applies provider-specific
        ' changes, always on a clone; a missing provider gives Nothing.
        If (Not provider Is Nothing) Then
            Dim dataTypeProperties As DbDataTypeProperties = provider.Server.DataTypes.GetDataTypeProperties(dataType, maxLength, precision, scale)
            ' An empty name returns the "variant"-based result without any provider changes.
            If (String.IsNullOrEmpty(dataType)) Then
                Return dataTypeProperties
            End If

            Select Case provider.ProviderType
                ' For the two SQL Server ODBC providers, max-length text and xml columns are
                ' selected as legacy text types, and values longer than 32767 characters are
                ' replaced by the marker '<...>'. The match uses the exact DataTypeNameFormat or
                ' DataType text.
                Case DbProviderType.SqlServerOdbc10, DbProviderType.SqlServerOdbc11
                    If (dataTypeProperties.DataTypeNameFormat = "varchar(max)") Then
                        dataTypeProperties = dataTypeProperties.Clone()
                        dataTypeProperties.SelectFieldFormat = "CASE WHEN LEN([{0}]) > 32767 THEN '<...>' ELSE CAST([{0}] AS TEXT) END AS [{0}]"
                    ElseIf (dataTypeProperties.DataTypeNameFormat = "nvarchar(max)") Then
                        dataTypeProperties = dataTypeProperties.Clone()
                        dataTypeProperties.SelectFieldFormat = "CASE WHEN LEN([{0}]) > 32767 THEN '<...>' ELSE CAST([{0}] AS NTEXT) END AS [{0}]"
                    ElseIf (dataTypeProperties.DataType = "xml") Then
                        dataTypeProperties = dataTypeProperties.Clone()
                        dataTypeProperties.SelectFieldFormat = "CASE WHEN LEN(CAST([{0}] AS NVARCHAR(MAX))) > 32767 THEN '<...>' ELSE CAST(CAST([{0}] AS NVARCHAR(MAX)) AS NTEXT) END AS [{0}]"
                    End If
                Case DbProviderType.DB2OleDbMS
                    Dim numericValue As Integer
                    ' DB2 through this OLE DB provider: DECIMAL is read as DECFLOAT(16), and
                    ' character and large text types are marked NotSupported, which also makes
                    ' them read-only.
                    Select Case dataType.ToUpperInvariant()
                        Case "DECIMAL"
                            dataTypeProperties = dataTypeProperties.Clone()
                            dataTypeProperties.SelectFieldFormat = "CAST(""{0}"" AS DECFLOAT(16)) AS ""{0}"""
                        Case "CHARACTER", "VARCHAR", "GRAPHIC", "VARGRAPHIC"
                            dataTypeProperties = dataTypeProperties.Clone()
                            dataTypeProperties.ExcelType = DbExcelType.NotSupported
                        Case "CLOB"
                            dataTypeProperties = dataTypeProperties.Clone()
                            dataTypeProperties.ExcelType = DbExcelType.NotSupported

                            ' A known CLOB length from 1 to 32671 is cast to VARCHAR of that
                            ' length, so "1000" gives CAST("col" AS VARCHAR(1000)). A missing or
                            ' unparsable length, zero, or 32672 and above uses VARCHAR(32672),
                            ' with longer values, measured in octets, shown as '<...>'.
                            If Integer.TryParse(maxLength, numericValue) AndAlso numericValue > 0 AndAlso numericValue < 32672 Then
                                dataTypeProperties.SelectFieldFormat = "CAST(""{0}"" AS VARCHAR(" & maxLength & ")) AS ""{0}"""
                            Else
                                dataTypeProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", OCTETS) > 32672 THEN '<...>' ELSE CAST(""{0}"" AS VARCHAR(32672)) END AS ""{0}"""
                            End If
                        Case "DBCLOB"
                            dataTypeProperties = dataTypeProperties.Clone()
                            dataTypeProperties.ExcelType = DbExcelType.NotSupported

                            ' Same rule as CLOB, but with VARGRAPHIC, a limit of 16336 and length
                            ' counted in CODEUNITS16.
                            If Integer.TryParse(maxLength, numericValue) AndAlso numericValue > 0 AndAlso numericValue < 16336 Then
                                dataTypeProperties.SelectFieldFormat = "CAST(""{0}"" AS VARGRAPHIC(" & maxLength & ")) AS ""{0}"""
                            Else
                                dataTypeProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", CODEUNITS16) > 16336 THEN '<...>' ELSE CAST(""{0}"" AS VARGRAPHIC(16336)) END AS ""{0}"""
                            End If
                        ' LONG types have no usable length here, so they always use the marker
                        ' form.
                        Case "LONG VARCHAR"
                            dataTypeProperties = dataTypeProperties.Clone()
                            dataTypeProperties.ExcelType = DbExcelType.NotSupported
                            dataTypeProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", OCTETS) > 32672 THEN '<...>' ELSE CAST(""{0}"" AS VARCHAR(32672)) END AS ""{0}"""
                        Case "LONG VARGRAPHIC"
                            dataTypeProperties = dataTypeProperties.Clone()
                            dataTypeProperties.ExcelType = DbExcelType.NotSupported
                            dataTypeProperties.SelectFieldFormat = "CASE WHEN CHARACTER_LENGTH(""{0}"", CODEUNITS16) > 16336 THEN '<...>' ELSE CAST(""{0}"" AS VARGRAPHIC(16336)) END AS ""{0}"""
                    End Select
            End Select

            Return dataTypeProperties
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Determines whether specified data type is suitable for GUID.
    ''' </summary>
    Public Function IsGuidSuitable(dataType As String, maxLength As String) As Boolean
        ' maxLength is compared as exact text, so "16" matches but " 16" or "016" do not. Oracle
        ' accepts both RAW(16) and CHAR(36), while the GUID fallback in GetDataTypeProperties
        ' chooses RAW for Oracle.
        Select Case Me.Server.ServerType
            Case DbServerType.SqlServer, DbServerType.SqlServerCE
                Return String.Equals(dataType, "uniqueidentifier", StringComparison.OrdinalIgnoreCase)
            Case DbServerType.Oracle
                Return (String.Equals(dataType, "RAW", StringComparison.OrdinalIgnoreCase) AndAlso (maxLength = "16")) OrElse
                    (String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso (maxLength = "36"))
            Case DbServerType.DB2
                Return String.Equals(dataType, "CHARACTER", StringComparison.OrdinalIgnoreCase) AndAlso (maxLength = "36")
            Case DbServerType.MySql
                Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso (maxLength = "36")
            Case DbServerType.NuoDB
                Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso (maxLength = "36")
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Converts Excel value to SQL string.
    ''' </summary>
    Public Function ExcelValueToSqlValue(excelValue As Object, dataTypeProperties As DbDataTypeProperties) As String
        ' Non-strict: a value that fails to parse for the column's type is rendered by its own
        ' kind instead of throwing.
        Return Me.ExcelValueToSqlValue(excelValue, dataTypeProperties, False)
    End Function

    ''' <summary>
    ''' Removes the Excel text prefix from a string.
    ''' </summary>
    Friend Shared Function GetExcelString(excelValue As String) As String
        ' Strips the leading apostrophe Excel uses to mark text. "'abc" gives "abc"; "'abc'" is
        ' kept whole; "''abc" gives "'abc"; "'it's" is kept whole because it has two quotes, does
        ' not end with one and does not start with two.
        If String.IsNullOrEmpty(excelValue) Then
            Return excelValue
        ElseIf (Not excelValue.StartsWith("'", StringComparison.Ordinal)) Then
            Return excelValue
        Else
            Dim countOfQuotes As Integer = excelValue.Length - excelValue.Replace("'", String.Empty).Length
            If (countOfQuotes = 1) Then
                Return excelValue.Substring(1)
            ElseIf (countOfQuotes = 2 AndAlso excelValue.EndsWith("'", StringComparison.Ordinal)) Then
                Return excelValue
            ElseIf (excelValue.StartsWith("''", StringComparison.Ordinal)) Then
                Return excelValue.Substring(1)
            Else
                Return excelValue
            End If
        End If
    End Function

    ''' <summary>
    ''' Converts value according specified data type.
    ''' </summary>
    Public Function ExcelValueToSqlValue(excelValue As Object, dataTypeProperties As DbDataTypeProperties, strong As Boolean) As String
        ' Strings first lose the Excel text prefix, and an empty result is written as NULL, so a
        ' cell holding only the apostrophe writes NULL.
        If dataTypeProperties Is Nothing Then
            Throw New ArgumentNullException("dataTypeProperties")
        End If

        If excelValue Is Nothing Then
            Return "NULL"
        End If

        Dim stringValue = TryCast(excelValue, String)
        If Not stringValue Is Nothing Then
            excelValue = DbDataTypes.GetExcelString(stringValue)
            If String.IsNullOrEmpty(CType(excelValue, String)) Then
                Return "NULL"
            End If
        End If

        Dim integerValue As Integer
        Dim doubleValue As Double
        Dim dateValue As DateTime
        Dim timeValue As DateTime
        Dim dateTimeOffsetValue As DateTime
        Dim booleanValue As Boolean

        ' Each branch returns on success. A failed parse leaves the Select, and one of the four
        ' caught exceptions ends the Try; both reach the strong check below.
        Try
            Select Case dataTypeProperties.ExcelType
                Case DbExcelType.IntegerType
                    ' A failed integer parse falls through to the strong or fallback handling at
                    ' the end.
                    If DbSqlHelper.TryParseInteger(excelValue, integerValue) Then
                        Return integerValue.ToString("G", CultureInfo.InvariantCulture)
                    End If

                Case DbExcelType.DoubleType
                    If DbSqlHelper.TryParseDouble(excelValue, doubleValue) Then
                        ' "G" with the invariant culture always writes "." as the decimal
                        ' separator.
                        Return doubleValue.ToString("G", CultureInfo.InvariantCulture)
                    End If

                Case DbExcelType.StringType
                    ' A Guid stored in a string column is written as text in its default
                    ' hyphenated form.
                    If TypeOf excelValue Is Guid Then
                        excelValue = DirectCast(excelValue, Guid).ToString()
                    End If

                    Dim textValue As String
                    Select Case Me.Server.ServerType
                        Case DbServerType.Oracle
                            ' Single quotes are doubled in each piece after the cut, so no cut
                            ' falls inside a doubled quote and the value cannot end the literal.
                            textValue = CStr(excelValue)
                            Dim builder As New StringBuilder()
                            Dim i As Integer = 0
                            Dim count As Integer

                            ' The value is cut into pieces of at most 4000 characters, each its
                            ' own literal, joined with " || ". For example, 9000 characters give
                            ' pieces of 4000, 4000 and 1000.
                            While i < textValue.Length
                                count = textValue.Length - i
                                If count > 4000 Then
                                    count = 4000
                                End If

                                ' If the cut would split a CR LF pair, the piece is shortened by
                                ' one so the pair stays together in the next piece. For example,
                                ' with CR at i+3999 and LF at i+4000, the piece has 3999
                                ' characters.
                                If ((i + count) < textValue.Length AndAlso textValue.Substring(i + count, 1) = vbLf AndAlso textValue.Substring(i + count - 1, 1) = vbCr) Then
                                    count -= 1
                                End If

                                If builder.Length > 0 Then
                                    builder.Append(" || ")
                                End If

                                ' SqlValueFormat wraps each piece, so every piece becomes its own
                                ' literal.
                                builder.AppendFormat(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, textValue.Substring(i, count).Replace("'", "''"))
                                i += count
                            End While

                            Return builder.ToString()

                        Case Else
                            ' Other servers get a single literal with single quotes doubled.
                            Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, CStr(excelValue).Replace("'", "''"))
                    End Select

                Case DbExcelType.GuidType
                    Select Case Me.Server.ServerType
                        Case DbServerType.Oracle
                            ' Oracle gets the GUID text with hyphens removed; ToString lets both
                            ' Guid and string values pass.
                            Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, excelValue.ToString().Replace("-", ""))
                        Case Else
                            Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, excelValue.ToString)
                    End Select

                Case DbExcelType.DateTimeType, DbExcelType.DateType
                    If DbSqlHelper.TryParseDateTime(excelValue, dateValue) Then
                        ' On MySQL, a parsed date equal to the literal in the code is sent as
                        ' MySQL's zero date or zero date-time instead of the formatted value.
                        If (Me.Server.ServerType = DbServerType.MySql AndAlso dateValue = #12/30/1899#) Then
                            If dataTypeProperties.ExcelType = DbExcelType.DateType Then
                                Return "'0000-00-00'"
                            Else
                                Return "'0000-00-00 00:00:00'"
                            End If
                        End If
                        ' ToStringFormat turns the value into text, and SqlValueFormat then wraps
                        ' that text into the literal.
                        Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, dateValue.ToString(dataTypeProperties.ToStringFormat, CultureInfo.InvariantCulture))
                    End If

                Case DbExcelType.TimeType
                    ' Time and offset kinds parse into a DateTime on the same path and differ only
                    ' in their format strings.
                    If DbSqlHelper.TryParseDateTime(excelValue, timeValue) Then
                        Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, timeValue.ToString(dataTypeProperties.ToStringFormat, CultureInfo.InvariantCulture))
                    End If

                Case DbExcelType.DateTimeOffsetType
                    If DbSqlHelper.TryParseDateTime(excelValue, dateTimeOffsetValue) Then
                        Return String.Format(CultureInfo.InvariantCulture, dataTypeProperties.SqlValueFormat, dateTimeOffsetValue.ToString(dataTypeProperties.ToStringFormat, CultureInfo.InvariantCulture))
                    End If

                Case DbExcelType.BooleanType
                    If DbSqlHelper.TryParseBoolean(excelValue, booleanValue) Then
                        ' Booleans are written as 1 or 0.
                        Return If(booleanValue = True, "1", "0")
                    End If

                Case DbExcelType.VariantType
                    ' Variant columns defer entirely to the value's own kind.
                    Return ExcelValueToSqlValueByType(excelValue)

                Case Else
                    ' Unknown, NotSupported and any other kinds write NULL directly, with no
                    ' fallback.
                    Return "NULL"
            End Select
        Catch ex As InvalidCastException
        Catch ex As FormatException
        Catch ex As OverflowException
        Catch ex As ArgumentOutOfRangeException
        End Try

        ' Reached after a failed parse or one of the caught exceptions. Strong mode throws with
        ' the type name and value; otherwise the value is rendered by its own kind, which itself
        ' runs strictly, so the fallback happens only once.
        If (strong) Then
            Throw New InvalidCastException(String.Format(CultureInfo.InvariantCulture, "Data type: {0} value: {1}", dataTypeProperties.DataType, excelValue))
        Else
            Return ExcelValueToSqlValueByType(excelValue)
        End If
    End Function

    ''' <summary>
    ''' Converts Excel value to SQL string.
    ''' </summary>
    Public Function ExcelValueToSqlValueByType(excelValue As Object) As String
        ' Looks up the value's own kind and renders strictly. A kind with no registered type gets
        ' the Unknown default and so writes NULL.
        If excelValue Is Nothing Then
            Return "NULL"
        End If

        Dim excelType = DbSqlHelper.GetValueExcelType(excelValue)
        Dim dbDataTypeProperties As DbDataTypeProperties = Me.GetDataTypeProperties(excelType)
        Return Me.ExcelValueToSqlValue(excelValue, dbDataTypeProperties, True)
    End Function

    ''' <summary>
    ''' Converts Excel value to SQL string.
    ''' </summary>
    Public Function ExcelValueToSqlValueByValue(excelValue As Object) As String
        If excelValue Is Nothing Then
            Return "NULL"
        End If

        Dim excelType = DbSqlHelper.GetValueExcelType(excelValue)
        Dim dbDataTypeProperties As DbDataTypeProperties = Me.GetDataTypeProperties(excelType)
        ' Only string values are reinterpreted; a parsed Double or DateTime is rendered through
        ' ExcelValueToSqlValueByType with that kind's formats.
        Select Case dbDataTypeProperties.ExcelType
            Case DbExcelType.StringType
                Dim dateTimeValue As New DateTime()
                Dim doubleValue As Double = 0
                ' A number is tried before a date, because the lenient date parsing would take
                ' a number such as "1.5" as a date.
                If DbSqlHelper.TryParseDouble(excelValue, doubleValue) Then
                    Return Me.ExcelValueToSqlValueByType(doubleValue)
                ElseIf DbSqlHelper.TryParseDateTime(excelValue, dateTimeValue) Then
                    Return Me.ExcelValueToSqlValueByType(dateTimeValue)
                End If
        End Select

        ' Strings that parse as neither number nor date, and all other kinds, are rendered
        ' strictly with their kind's properties.
        Return Me.ExcelValueToSqlValue(excelValue, dbDataTypeProperties, True)
    End Function
End Class

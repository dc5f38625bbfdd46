' Converts values between SQL literal text, ribbon input strings and typed cell values, and splits
' qualified object names into schema and name. GetValueExcelType is the hub: it classifies a boxed
' value through a dictionary keyed by type name, and TryParseInteger, TryParseDouble,
' TryParseBoolean, the ribbon conversions and the typed SqlValueToExcelValue overload depend on
' its result. String parsing falls back to the shared AppCultureInfo when its first culture fails,
' so setting that property changes every later parse in the process. Name handling runs
' SplitQueryObject up to twice inside ParseQueryObject and then strips quoting with
' RemoveNameBrackets.
Imports System.Globalization

Public NotInheritable Class DbSqlHelper

    ''' <summary>
    ''' One value shared by every caller in the process; a set through AppCultureInfo affects all
    ''' later calls. It is always the second attempt: TryParseInteger and TryParseDouble try the
    ''' invariant culture first, and TryParseDateTime tries the current culture first and the
    ''' invariant culture after it.
    ''' </summary>
    Private Shared _AppCultureInfo As New CultureInfo("en-US")

    ''' <summary>
    ''' Private constructor: every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Application cultureinfo: influences decimal separators
    ''' </summary>
    ''' <example>
    ''' Germany:    CultureInfo = "de-DE":
    ''' decimal separator is the comma, eg 3.5 = 3,5
    '''
    ''' US:    CultureInfo = "en-US":
    ''' decimal separator is the point, eg 3,5 = 3.5
    ''' </example>
    ''' <value>
    '''Default value is en-US
    ''' to change this is not recommended (in theory, as Excel does not allow different cultures).
    ''' However, in some Excel versions this can be changed.
    ''' </value>
    ''' <returns>The current AppCultureInfo</returns>
    Public Shared Property AppCultureInfo As CultureInfo
        Get
            Return _AppCultureInfo
        End Get
        Set(ByVal value As CultureInfo)
            _AppCultureInfo = value
        End Set
    End Property

#Region "Sql Identifiers"

    ''' <summary>
    ''' Splits at the first separator only and keeps any quote characters on both parts. The
    ''' separator is the closing quote plus a dot when the text starts with [, a double quote or a
    ''' backtick, otherwise a bare dot. Starting the search at schemaClose.Length - 1 (1 for the
    ''' quoted forms) means the opening character can never begin a match. "Orders" finds no
    ''' separator and gives only a name.
    ''' </summary>
    Friend Shared Sub SplitQueryObject(queryObject As String, ByRef schema As String, ByRef name As String)
        ' Extract schema & name from query object
        schema = Nothing
        name = Nothing
        If (String.IsNullOrEmpty(queryObject)) Then
            Return
        End If
        Dim schemaIndex As Integer
        Dim schemaClose As String
        If (queryObject.StartsWith("[", StringComparison.Ordinal)) Then
            schemaClose = "]."
        ElseIf (queryObject.StartsWith("""", StringComparison.Ordinal)) Then
            schemaClose = """."
        ElseIf (queryObject.StartsWith("`", StringComparison.Ordinal)) Then
            schemaClose = "`."
        Else
            ' Without this return a lone dot would reach the index-0 branch below and yield an
            ' empty name instead of Nothing.
            If (queryObject = ".") Then
                Return
            Else
                schemaClose = "."
            End If
        End If
        schemaIndex = queryObject.IndexOf(schemaClose, (schemaClose.Length - 1), StringComparison.Ordinal)
        If (schemaIndex < 0) Then
            name = queryObject
        ElseIf (schemaIndex = 0) Then
            name = queryObject.Substring(schemaClose.Length)
        ElseIf ((schemaIndex + schemaClose.Length) = queryObject.Length) Then
            schema = queryObject.Substring(0, (schemaIndex + schemaClose.Length - 1))
        Else
            ' The schema ends just before the dot, so the closing bracket stays: "[dbo].[Orders]"
            ' finds "]." at 4, giving schema "[dbo]" (length 4 + 2 - 1 = 5) and name "[Orders]"
            ' from index 6; "dbo.Orders" gives "dbo" and "Orders".
            schema = queryObject.Substring(0, (schemaIndex + schemaClose.Length - 1))
            name = queryObject.Substring(schemaIndex + schemaClose.Length)
        End If
    End Sub

    ''' <summary>
    ''' Removes the first and last character whenever the name starts with [, a double quote or a
    ''' backtick, e.g. "[dbo]" becomes "dbo". Nothing, empty and one-character names come back
    ''' unchanged, which also keeps a lone "[" from reaching Substring with a negative length.
    ''' </summary>
    Friend Shared Function RemoveNameBrackets(ByVal name As String) As String
        If String.IsNullOrEmpty(name) Then
            Return name
        ElseIf name.Length = 1 Then
            Return name
        ElseIf name.StartsWith("[", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("""", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        ElseIf name.StartsWith("`", StringComparison.Ordinal) Then
            Return name.Substring(1, name.Length - 2)
        Else
            Return name
        End If
    End Function

    ''' <summary>
    ''' Resolves one-, two- and three-part names to an unquoted schema and name. The first split
    ''' separates the leading part; when both halves exist, the remainder is split again. Parts
    ''' beyond the third stay inside the name.
    ''' </summary>
    Public Shared Sub ParseQueryObject(queryObject As String, ByRef schema As String, ByRef name As String)
        schema = Nothing
        name = Nothing
        If String.IsNullOrEmpty(queryObject) Then
            Return
        End If
        Dim firstpart As String = Nothing
        Dim secondpart As String = Nothing
        Dim thirdpart As String = Nothing
        SplitQueryObject(queryObject, firstpart, secondpart)
        ' Either half missing: "Orders" gives only a name and "dbo." only a schema;
        ' RemoveNameBrackets passes Nothing through unchanged.
        If (firstpart Is Nothing) OrElse (secondpart Is Nothing) Then
            'no separator "." found: e.g. name only: "Publisher" 
            schema = RemoveNameBrackets(firstpart)
            name = RemoveNameBrackets(secondpart)
        Else
            'Separator found: e.g. 2 part name: "Northwind.dbo.Publisher" 
            SplitQueryObject(secondpart, secondpart, thirdpart)
            ' secondpart is both the input and an output of SplitQueryObject; the input is ByVal,
            ' so its value is taken before the Sub resets it. Empty here means no second
            ' separator: "dbo.Publisher" leaves thirdpart "Publisher" and the schema comes from
            ' firstpart, while "Northwind.dbo.Publisher" sets secondpart to "dbo" and the leading
            ' part is dropped.
            If String.IsNullOrEmpty(secondpart) Then
                schema = RemoveNameBrackets(firstpart)
            Else
                schema = RemoveNameBrackets(secondpart)
            End If
            name = RemoveNameBrackets(thirdpart)
        End If
    End Sub

    ''' <summary>
    ''' Gives Nothing for empty input and for a bare name such as "Orders", which has no schema
    ''' part.
    ''' </summary>
    Public Shared Function GetObjectSchema(queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then
            Return Nothing
        End If
        Dim schema As String = Nothing
        Dim name As String = Nothing
        ParseQueryObject(queryObject, schema, name)
        Return schema
    End Function

    ''' <summary>
    ''' Gives the unquoted last part, e.g. "[dbo].[Orders]" gives "Orders"; Nothing for empty input
    ''' or for a schema-only value such as "dbo.".
    ''' </summary>
    Public Shared Function GetObjectName(queryObject As String) As String
        If String.IsNullOrEmpty(queryObject) Then
            Return Nothing
        End If
        Dim schema As String = Nothing
        Dim name As String = Nothing
        ParseQueryObject(queryObject, schema, name)
        Return name
    End Function

#End Region

#Region "SQL Commands"

    ''' <summary>
    ''' Strips at most one trailing GO and then at most one trailing semicolon, in that order:
    ''' "SELECT 1; GO" becomes "SELECT 1", while "SELECT 1 GO;" becomes "SELECT 1 GO" because the
    ''' semicolon still follows GO during the GO check. Nothing and empty pass through unchanged.
    ''' </summary>
    Public Shared Function FormatExcelSqlCommandEnd(command As String) As String
        If String.IsNullOrEmpty(command) Then
            Return command
        End If
        command = command.TrimEnd
        ' Don't leave GO and semicolon in cell; GO counts only as a word of its own, not as
        ' the end of a name such as "cargo".
        If command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) AndAlso (command.Length = 2 OrElse Char.IsWhiteSpace(command, command.Length - 3)) Then
            command = command.Substring(0, command.Length - 2).TrimEnd
        End If
        If command.EndsWith(";", StringComparison.Ordinal) Then
            command = command.Substring(0, command.Length - 1).TrimEnd
        End If
        Return command
    End Function

    Public Shared Function FormatSqlCommandEnd(command As String) As String
        If String.IsNullOrEmpty(command) Then
            Return command
        End If
        command = command.TrimEnd
        ' A statement that already ends in ";" or a word GO is returned unchanged apart from
        ' trailing whitespace. Anything else gets ";" appended, e.g. "SELECT 1 " becomes
        ' "SELECT 1;".
        If command.EndsWith(";", StringComparison.Ordinal) Then
            Return command
        End If
        If command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) AndAlso (command.Length = 2 OrElse Char.IsWhiteSpace(command, command.Length - 3)) Then
            Return command
        End If
        Return String.Concat(command, ";")
    End Function

    ''' <summary>
    ''' Follows the same end rules as FormatSqlCommandEnd and adds vbNewLine after the terminator,
    ''' so successive results join one statement per line: "SELECT 1" becomes "SELECT 1;" plus a new
    ''' line, and "x GO" keeps its GO plus a new line. Nothing and empty come back without a new
    ''' line.
    ''' </summary>
    Public Shared Function FormatSqlLineEnd(command As String) As String
        If String.IsNullOrEmpty(command) Then
            Return command
        End If
        command = command.TrimEnd
        If command.EndsWith(";", StringComparison.Ordinal) Then
            Return String.Concat(command, vbNewLine)
        End If
        If command.EndsWith("GO", StringComparison.OrdinalIgnoreCase) AndAlso (command.Length = 2 OrElse Char.IsWhiteSpace(command, command.Length - 3)) Then
            Return String.Concat(command, vbNewLine)
        End If
        Return String.Concat(command, ";", vbNewLine)
    End Function

    ''' <summary>
    ''' True only for a String exactly equal to "&lt;...&gt;" (case-sensitive); Nothing and every
    ''' other type give False.
    ''' </summary>
    Public Shared Function IsLongTextValue(value As Object) As Boolean
        If (value Is Nothing) Then Return False
        If Not (TypeOf value Is String) Then Return False
        Return (CType(value, String) = "<...>")
    End Function

    ''' <summary>
    ''' Keys are full type names as GetType().ToString returns them, e.g. "System.Int32", so a
    ''' lookup needs only the value's runtime type name. Unlisted types such as DateTimeOffset or
    ''' Byte() make GetValueExcelType return Unknown. DateTime maps to DateTimeType first and is
    ''' refined there; Char counts as text.
    ''' </summary>
    Private Shared ExcelTypeDictionary As New Dictionary(Of String, DbExcelType)(StringComparer.OrdinalIgnoreCase) From
            {
            {GetType(Byte).ToString, DbExcelType.IntegerType},
            {GetType(SByte).ToString, DbExcelType.IntegerType},
            {GetType(Int16).ToString, DbExcelType.IntegerType},
            {GetType(Int32).ToString, DbExcelType.IntegerType},
            {GetType(Int64).ToString, DbExcelType.IntegerType},
            {GetType(UInt16).ToString, DbExcelType.IntegerType},
            {GetType(UInt32).ToString, DbExcelType.IntegerType},
            {GetType(UInt64).ToString, DbExcelType.IntegerType},
            {GetType(Single).ToString, DbExcelType.DoubleType},
            {GetType(Double).ToString, DbExcelType.DoubleType},
            {GetType(Decimal).ToString, DbExcelType.DoubleType},
            {GetType(Date).ToString, DbExcelType.DateTimeType},
            {GetType(TimeSpan).ToString, DbExcelType.TimeType},
            {GetType(Boolean).ToString, DbExcelType.BooleanType},
            {GetType(Char).ToString, DbExcelType.StringType},
            {GetType(String).ToString, DbExcelType.StringType},
            {GetType(Guid).ToString, DbExcelType.GuidType}
            }

    ''' <summary>
    ''' The day on which OLE Automation value 0 falls; a time taken from a fraction of a day, e.g.
    ''' FromOADate(0.5), lands on it, so it is tested next to DateTime.MinValue's day when
    ''' recognising time-only values.
    ''' </summary>
    Private Shared OleMinDate As Date = Date.FromOADate(0)

    ''' <summary>
    ''' Classifies a boxed value by its runtime type and refines only DateTime values further. It
    ''' never returns VariantType, so the recursive calls in TryRibbonValueToExcelValue always end.
    ''' </summary>
    Public Shared Function GetValueExcelType(value As Object) As DbExcelType
        If (value Is Nothing) Then
            Return DbExcelType.NullType
        End If
        Dim excelType As DbExcelType = DbExcelType.Unknown
        If Not ExcelTypeDictionary.TryGetValue(value.GetType.ToString, excelType) Then
            Return DbExcelType.Unknown
        End If
        ' Check GetType mapping for specific values
        Dim dt As Date
        ' Traces: midnight on any day, the OLE zero day included, gives DateType; 12:00 on the OLE
        ' zero day or on DateTime.MinValue's day gives TimeType; a time on any other day gives
        ' DateTimeType.
        Select Case excelType
            Case DbExcelType.DateTimeType
                dt = CType(value, Date)
                If dt = Nothing Then
                    ' Empty datetime value keeps its type
                    Return excelType
                End If
                If dt.Date = dt Then
                    ' Date without time: "2000-01-01"
                    Return DbExcelType.DateType
                Else
                    If (dt.Date = Nothing) OrElse (dt.Date = OleMinDate) Then
                        ' Map time-only values to DbExcelType.Time
                        Return DbExcelType.TimeType
                    End If
                End If
        End Select
        ' No mapping
        Return excelType
    End Function

    ''' <summary>
    ''' Maps only YES, TRUE, 1 and Y (in any case) to True; every other string, including Nothing,
    ''' empty and NO, gives False. TryParseBoolean instead returns False for unrecognised text, so a
    ''' caller can tell it apart from a false value.
    ''' </summary>
    Public Shared Function GetBooleanValue(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        Select Case UCase(value)
            Case "YES", "TRUE", "1", "Y"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The first success wins: typed values convert directly, and any other value is turned to text
    ''' and tried in the current culture, then AppCultureInfo, then the invariant culture, then
    ''' fixed formats. An ambiguous day/month string therefore follows the current culture whenever
    ''' it parses there. NoCurrentDateDefault puts a time-only string on DateTime.MinValue's day
    ''' instead of today, which GetValueExcelType reports as TimeType. Nothing throws
    ''' ArgumentNullException, and after a False result dt is DateTime.MinValue from the last
    ''' TryParseExact.
    ''' </summary>
    Public Shared Function TryParseDateTime(excelValue As Object, ByRef dt As DateTime) As Boolean
        'This function serves for source where input is not as expected for example because of different cultures
        Dim str As String
        Dim valueType As String

        If (excelValue Is Nothing) Then
            Throw New ArgumentNullException("excelValue")
        End If
        valueType = excelValue.GetType().ToString()
        If valueType = "System.DateTime" Then
            dt = CType(excelValue, DateTime)
            Return True
        ElseIf valueType = "System.Double" Then
            ' A Double is read as an OLE Automation date, e.g. 0.5 becomes 12:00 on the OLE zero
            ' day; values outside the OLE range make FromOADate throw ArgumentException.
            dt = DateTime.FromOADate(CDbl(excelValue))
            Return True
        ElseIf valueType = "System.TimeSpan" Then
            ' A TimeSpan is added to DateTime.MinValue, so 1:30 becomes 01:30 on day one and later
            ' classifies as TimeType.
            dt = New DateTime().Add(CType(excelValue, TimeSpan))
            Return True
        End If
        str = excelValue.ToString

        'current culture
        If DateTime.TryParse(str, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
            Return True
        End If

        ' "en-US" as common language
        If DateTime.TryParse(str, AppCultureInfo, DateTimeStyles.NoCurrentDateDefault, dt) Then
            Return True
        End If

        ' "invariant" as last chance
        If DateTime.TryParse(str, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
            Return True
        End If

        ' check common formats
        If DateTime.TryParseExact(str, New String() {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss.fffffff",
                      "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff", "yyyyMMdd HH:mm:ss.fffffff",
                      "yyyy-MM-dd",
                      "yyyyMMdd",
                      "HH:mm:ss", "HH:mm:ss.fff", "HH:mm:ss.fffffff"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Branches on GetValueExcelType. A Double counts only when whole: 3.0 gives 3 and True, while
    ''' 2.5 rounds to even as 2, which differs from 2.5, so the result is False with [int] left at
    ''' 2. Strings are tried in the invariant culture, then AppCultureInfo, both with
    ''' NumberStyles.Number, so "1,000" gives 1000. Booleans give 1 or 0; dates, Nothing and unknown
    ''' types give False. Values outside the Int32 range make the conversion throw OverflowException
    ''' instead of returning False.
    ''' </summary>
    Public Shared Function TryParseInteger(excelValue As Object, ByRef [int] As Integer) As Boolean
        Dim d As Double
        Dim s As String

        Select Case GetValueExcelType(excelValue)
            Case DbExcelType.IntegerType
                [int] = CType(excelValue, Integer)
                Return True
            Case DbExcelType.DoubleType
                d = CType(excelValue, Double)
                [int] = CType(Math.Round(d, 0), Integer)
                If [int] = d Then Return True
            Case DbExcelType.StringType
                s = CType(excelValue, String)
                If Int32.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, [int]) Then
                    Return True
                ElseIf Int32.TryParse(s, NumberStyles.Number, AppCultureInfo, [int]) Then
                    Return True
                End If
            Case DbExcelType.BooleanType
                [int] = If(CType(excelValue, Boolean), 1, 0)
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Same dispatch as TryParseInteger without the whole-number rule: integer, Single and Decimal
    ''' values are converted, booleans give 1 or 0, and strings try the invariant culture before
    ''' AppCultureInfo, so "3.5" is read as 3.5 whichever culture is set, and AppCultureInfo only
    ''' decides strings the invariant culture rejects.
    ''' </summary>
    Public Shared Function TryParseDouble(excelValue As Object, ByRef value As Double) As Boolean

        Select Case GetValueExcelType(excelValue)
            Case DbExcelType.IntegerType
                value = CType(excelValue, Double)
                Return True
            Case DbExcelType.DoubleType
                value = CType(excelValue, Double)
                Return True
            Case DbExcelType.StringType
                Dim s As String
                s = CType(excelValue, String)
                If Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, value) Then
                    Return True
                ElseIf Double.TryParse(s, NumberStyles.Number, AppCultureInfo, value) Then
                    Return True
                End If
            Case DbExcelType.BooleanType
                value = If(CType(excelValue, Boolean), 1, 0)
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' bool is written only on success; every False path leaves the caller's value as it was.
    ''' Integers and doubles count only when exactly 1 or 0, e.g. 2 or 0.5 give False; strings
    ''' accept YES/TRUE/1/Y and NO/FALSE/0/N in any case. Dates, GUIDs, Nothing and unknown types
    ''' give False, and an Int64 beyond the Int32 range throws OverflowException in the Integer
    ''' conversion.
    ''' </summary>
    Public Shared Function TryParseBoolean(excelValue As Object, ByRef bool As Boolean) As Boolean

        Select Case GetValueExcelType(excelValue)
            Case DbExcelType.BooleanType
                bool = CType(excelValue, Boolean)
            Case DbExcelType.IntegerType
                Select Case CType(excelValue, Integer)
                    Case 1
                        bool = True
                    Case 0
                        bool = False
                    Case Else
                        Return False
                End Select
            Case DbExcelType.DoubleType
                Dim d As Double
                d = CType(excelValue, Double)
                If d = 1.0 Then
                    bool = True
                ElseIf d = 0.0 Then
                    bool = False
                Else
                    Return False
                End If
            Case DbExcelType.StringType
                Dim s As String
                s = CType(excelValue, String).ToUpperInvariant
                Select Case s
                    Case "YES", "TRUE", "1", "Y"
                        bool = True
                    Case "NO", "FALSE", "0", "N"
                        bool = False
                    Case Else
                        Return False
                End Select
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Converts ribbon text to a value of the requested type and reports a message for the user
    ''' instead of throwing. Empty or Nothing text succeeds with excelValue Nothing whatever the
    ''' type. The input is a String, so each TryParse helper takes its string branch.
    ''' </summary>
    Friend Shared Function TryRibbonValueToExcelValue(ribbonValue As String, excelType As DbExcelType, ByRef excelValue As Object, ByRef errorMessage As String) As Boolean
        excelValue = Nothing
        errorMessage = Nothing
        If String.IsNullOrEmpty(ribbonValue) Then
            Return True
        End If
        Select Case excelType
            Case DbExcelType.StringType
                excelValue = ribbonValue
                Return True
            Case DbExcelType.DoubleType
                Dim d As Double
                If Not TryParseDouble(ribbonValue, d) Then
                    errorMessage = "Enter a double value"
                    Return False
                End If
                excelValue = d
                Return True
            Case DbExcelType.IntegerType
                Dim i As Integer
                If Not TryParseInteger(ribbonValue, i) Then
                    errorMessage = "Enter an integer value"
                    Return False
                End If
                excelValue = i
                Return True
            ' DateTimeOffsetType also yields a plain Date, not a DateTimeOffset.
            Case DbExcelType.DateTimeType, DbExcelType.DateTimeOffsetType
                Dim dt As Date
                If Not TryParseDateTime(ribbonValue, dt) Then
                    errorMessage = "Enter a datetime value"
                    Return False
                End If
                excelValue = dt
                Return True
            Case DbExcelType.DateType
                Dim dateValue As Date
                If Not TryParseDateTime(ribbonValue, dateValue) Then
                    errorMessage = "Enter a date value"
                    Return False
                End If
                ' Text that parses but carries a time of day fails here, so only midnight values
                ' pass as dates.
                If dateValue.Date <> dateValue Then
                    'Date-Type!
                    errorMessage = "Enter a date value"
                    Return False
                End If
                excelValue = dateValue
                Return True
            Case DbExcelType.TimeType
                Dim timeValue As Date
                If Not TryParseDateTime(ribbonValue, timeValue) Then
                    errorMessage = "Enter a time value"
                    Return False
                End If
                ' Accepts only values on DateTime.MinValue's day or the OLE zero day: "10:30"
                ' parses onto MinValue's day because of NoCurrentDateDefault and passes, whereas a
                ' full date with a time fails.
                If (timeValue.Date <> Nothing) AndAlso (timeValue.Date <> OleMinDate) Then
                    errorMessage = "Enter a time value"
                    Return False
                End If
                excelValue = timeValue
                Return True
            Case DbExcelType.BooleanType
                Dim bool As Boolean = False
                If Not TryParseBoolean(ribbonValue, bool) Then
                    errorMessage = "Enter a boolean value (0/1, Y/N, Yes/No, True/False)"
                    Return False
                End If
                excelValue = bool
                Return True
            Case DbExcelType.GuidType
                Dim g As Guid = Nothing
                If Not Guid.TryParse(ribbonValue, g) Then
                    errorMessage = "Enter a GUID value"
                    Return False
                End If
                excelValue = g
                Return True
            Case DbExcelType.VariantType
                ' Try double, datetime, or keep string value. The double comes first, because the
                ' lenient date parsing would take a number such as "1.5" as a date.
                Dim d As Double
                If TryParseDouble(ribbonValue, d) Then
                    ' GetValueExcelType(d) is always DoubleType, so the recursion parses the text
                    ' again as a double; for a date it gives DateType, TimeType or DateTimeType,
                    ' whose checks the same value passes. Neither call returns VariantType, so the
                    ' recursion is one level deep.
                    Return TryRibbonValueToExcelValue(ribbonValue, GetValueExcelType(d), excelValue, errorMessage)
                End If
                Dim dt As Date
                If TryParseDateTime(ribbonValue, dt) Then
                    Return TryRibbonValueToExcelValue(ribbonValue, GetValueExcelType(dt), excelValue, errorMessage)
                End If
                excelValue = ribbonValue
                Return True
            ' NullType succeeds with Nothing even for non-empty text.
            Case DbExcelType.NullType
                Return True
            Case DbExcelType.RefCursor
                errorMessage = "Datatype not supported"
                Return False
            Case DbExcelType.ImageType
                errorMessage = "Datatype not supported"
                Return False
            Case DbExcelType.Unknown
                errorMessage = "Datatype is unknown"
                Return False
            Case DbExcelType.NotSupported
                errorMessage = "Datatype not supported"
                Return False
            Case Else 'all other DB-Types
                errorMessage = "Invalid value for datatype"
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Get Excel value from ribbon string value
    ''' </summary>
    Public Shared Function RibbonValueToExcelValue(ribbonValue As String, excelType As DbExcelType) As Object
        If String.IsNullOrEmpty(ribbonValue) Then
            Return Nothing
        End If
        Dim errormessage As String = Nothing
        Dim excelValue As Object = Nothing
        ' Throwing counterpart of TryRibbonValueToExcelValue: the error message becomes the
        ' InvalidCastException message.
        If Not TryRibbonValueToExcelValue(ribbonValue, excelType, excelValue, errormessage) Then
            Throw New InvalidCastException(errormessage)
        End If
        Return excelValue
    End Function

    ''' <summary>
    ''' Converts database value to string for display in ribbon (MS-Access)  
    ''' </summary>
    ''' <param name="excelValue">Database value read by ODBC</param>
    ''' <returns>String to be displayed in Ribbon</returns>
    Public Shared Function ExcelValueToRibbonValue(excelValue As Object) As String
        If (excelValue Is Nothing) Then
            Return String.Empty
        End If
        Dim dt As DateTime
        ' Integer and Double text follows the current culture, so 3.5 shows as "3,5" when the
        ' current culture uses a decimal comma.
        Select Case GetValueExcelType(excelValue)
            Case DbExcelType.StringType
                Return CType(excelValue, String)
            Case DbExcelType.IntegerType
                Return excelValue.ToString
            Case DbExcelType.DoubleType
                Return excelValue.ToString
            Case DbExcelType.DateTimeOffsetType
                Return CType(excelValue, DateTime).ToString(CultureInfo.CurrentCulture)
            Case DbExcelType.DateTimeType
                Return CType(excelValue, DateTime).ToString(CultureInfo.CurrentCulture)
            Case DbExcelType.DateType
                Return CType(excelValue, Date).ToShortDateString
            Case DbExcelType.TimeType
                ' TimeType covers both TimeSpan values and time-only Dates; TryParseDateTime
                ' returns True for both, so this branch never falls through to the throw.
                If TryParseDateTime(excelValue, dt) Then
                    Return dt.ToShortTimeString
                End If
            Case DbExcelType.BooleanType
                Return excelValue.ToString
            Case DbExcelType.GuidType
                Return CType(excelValue, Guid).ToString
            Case DbExcelType.NullType
                Return String.Empty
        End Select
        ' Reached by Unknown types, e.g. DateTimeOffset or Byte(), whose type name goes into the
        ' message.
        Throw New InvalidCastException(String.Format(CultureInfo.InvariantCulture, "Data type {0} not supported", excelValue.GetType.ToString))
    End Function

    ''' <summary>
    ''' Parses the literal with the untyped overload and coerces only for BooleanType: "'Y'" unwraps
    ''' to "Y" and gives True, while NULL gives Nothing, which TryParseBoolean rejects, so the
    ''' result is False. Every other type gets the untyped result unchanged, e.g. a Double for an
    ''' IntegerType column.
    ''' </summary>
    Public Shared Function SqlValueToExcelValue(sqlValue As String, excelType As DbExcelType) As Object
        Dim excelValue As Object

        ' Translate sql value to Excel value
        excelValue = SqlValueToExcelValue(sqlValue)

        ' Translate to typed value if available
        Dim bool As Boolean
        Select Case excelType
            Case DbExcelType.BooleanType
                If TryParseBoolean(excelValue, bool) Then
                    Return bool
                Else
                    Return False
                End If
            Case Else
                Return excelValue
        End Select
    End Function

    ''' <summary>
    ''' Reads one SQL literal: unquoted text becomes a Double when TryParseDouble accepts it and
    ''' otherwise stays text; N'...' literals are only unwrapped; plain '...' literals are unwrapped
    ''' and then tried as date-time, date and time, in that order. Unwrapping drops the first two or
    ''' one characters and the last one and turns doubled quotes back into one, e.g. 'it''s' becomes
    ''' it's.
    ''' </summary>
    Public Shared Function SqlValueToExcelValue(sqlValue As String) As Object
        Dim dt As Date
        If String.IsNullOrEmpty(sqlValue) Then
            Return Nothing
        End If
        sqlValue = sqlValue.Trim

        If String.Equals(sqlValue, "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        ' Handle string values
        If (Not sqlValue.StartsWith("'", StringComparison.Ordinal)) AndAlso (Not sqlValue.StartsWith("N'", StringComparison.Ordinal)) Then
            Dim d As Double
            If TryParseDouble(sqlValue, d) Then
                Return d
            Else
                Return sqlValue
            End If
        ElseIf sqlValue.StartsWith("N'", StringComparison.Ordinal) Then
            Return sqlValue.Substring(2, sqlValue.Length - 3).Replace("''", "'")
        Else
            sqlValue = sqlValue.Substring(1, sqlValue.Length - 2).Replace("''", "'")
            If DateTime.TryParseExact(sqlValue, {"yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            End If
            If DateTime.TryParseExact(sqlValue, {"yyyyMMdd", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            End If
            ' A time-only literal such as '12:30:00' lands on DateTime.MinValue's day because of
            ' NoCurrentDateDefault, so GetValueExcelType reports it as TimeType.
            If DateTime.TryParseExact(sqlValue, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return dt
            End If
            Return sqlValue
        End If
    End Function

    ''' <summary>
    ''' Gets the object in a suitable form for use in command
    ''' </summary>
    ''' <param name="cmdValue">Input object</param>
    ''' <returns>Object as suitable for command or supported datatype for command value</returns>
    Public Shared Function CmdValueToObject(cmdValue As String) As Object
        Dim dd As Double = Nothing
        Dim dt As DateTime = Nothing
        If String.IsNullOrEmpty(cmdValue) Then
            Return Nothing
        End If
        cmdValue = cmdValue.Trim

        If String.Equals(cmdValue, "NULL", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        ' Single-quoted and N-quoted values go through SqlValueToExcelValue; double-quoted text is
        ' unwrapped here with doubled double quotes turned into one, and text with an opening but
        ' no closing double quote comes back as it is.
        If cmdValue.StartsWith("'", StringComparison.Ordinal) OrElse cmdValue.StartsWith("N'", StringComparison.Ordinal) Then
            Return SqlValueToExcelValue(cmdValue)
        ElseIf cmdValue.StartsWith(ControlChars.Quote, StringComparison.Ordinal) Then
            If cmdValue.EndsWith(ControlChars.Quote, StringComparison.Ordinal) Then
                Return cmdValue.Substring(1, cmdValue.Length - 2).Replace(ControlChars.Quote & ControlChars.Quote, ControlChars.Quote)
            End If
            Return cmdValue
        Else
            ' NumberStyles.Float allows a sign, an exponent and one decimal point but no group
            ' separators, so "3,5" fails with the point format and succeeds with the comma format
            ' as 3.5, and "1e3" gives 1000. Because this runs before the date checks, an unquoted
            ' 8-digit value comes back as a Double.
            If (Double.TryParse(cmdValue, NumberStyles.Float, New NumberFormatInfo With {.NumberDecimalSeparator = "."}, dd)) _
                OrElse (Double.TryParse(cmdValue, NumberStyles.Float, New NumberFormatInfo With {.NumberDecimalSeparator = ","}, dd)) Then
                Return dd
            End If
            If (DateTime.TryParseExact(cmdValue, {"yyyyMMdd HH:mm:ss", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt)) Then
                Return dt
            End If
            If DateTime.TryParseExact(cmdValue, {"yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            End If
            ' Unlike the quoted path, an unquoted time comes back as a TimeSpan, e.g. 12:30:00
            ' gives its TimeOfDay.
            If (DateTime.TryParseExact(cmdValue, "HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, dt)) Then
                Return dt.TimeOfDay
            End If
            Return cmdValue
        End If
    End Function

#End Region

End Class

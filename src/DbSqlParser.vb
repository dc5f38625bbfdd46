' Pulls identifying details out of raw SQL command text with string searches rather than a full
' parser: the object a statement targets and its kind, whether text looks like a statement, values
' passed to procedure calls and WHERE equality tests, select-list expressions, and parameter names
' and values matched by a caller-supplied regular expression. Each public method first turns line
' breaks, and usually tabs, into spaces so its keyword searches can rely on space-delimited words.
' ExtractQueryValues routes by leading keyword to the SQL Server, Oracle-style or SELECT readers,
' which share the ParseState values and the positional reader. ParseSelectFields uses
' CalculateBrackets to keep commas inside brackets and quotes, and ExtractParameterValues uses
' TakeCommandTextFragment to recover the original spacing. No shared state exists beyond the
' BracketChars table; callers supply the collections that receive results.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public NotInheritable Class DbSqlParser
    ''' <summary>
    ''' Reader states for the argument parsers: Name while reading a parameter name, Value after its
    ''' separator, Comma after a plain separator in positional lists, and EndValue after a closing
    ''' quote until the next comma.
    ''' </summary>
    Private Enum ParseState
        Name = 1
        Value = 2
        Comma = 3
        EndValue = 4
    End Enum
    ''' <summary>
    ''' Characters CalculateBrackets looks for; the closers are listed so nesting depth can fall as
    ''' well as rise.
    ''' </summary>
    Private Shared ReadOnly BracketChars() As Char = {""""c, "'"c, "`"c, "("c, ")"c, "["c, "]"c}

    ''' <summary>
    ''' Every member is Shared, so construction is blocked.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the name of the single object a statement targets, or Nothing when it cannot pick
    ''' one.
    ''' </summary>
    Public Shared Function GetQueryObjectFromCommandText(commandText As String) As String

        ' Null or empty text yields Nothing rather than an empty name.
        If String.IsNullOrEmpty(commandText) Then Return Nothing

        ' Flattening line breaks and tabs lets every later search assume words are separated by
        ' plain spaces.
        Dim cmdText As String = commandText.Replace(ControlChars.Cr, " ") _
            .Replace(ControlChars.Lf, " ") _
            .Replace(ControlChars.Tab, " ").Trim()

        ' Return command text when command has no space (ex, stored procedure or table name)
        If cmdText.IndexOf(" "c) < 0 Then
            ' A single token is the name itself, cut before a slash found past its first
            ' character: "orders/x" becomes "orders", while "/x" is kept whole. It is returned
            ' here, so brackets and schema prefixes in a one-word command are kept.
            If cmdText.IndexOf("/"c) > 0 Then Return cmdText.Substring(0, cmdText.IndexOf("/"c))
            Return cmdText
        End If

        cmdText = cmdText.Replace(ControlChars.CrLf, " ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Cr, " ")

        ' For SELECT statements with only one column, or word count check column and table.
        ' Return table name if selecting from one table, otherwise return null
        If cmdText.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) AndAlso _
           (cmdText.IndexOf(" SYS.DUAL", StringComparison.OrdinalIgnoreCase) < 0) AndAlso _
           (cmdText.IndexOf(" DUAL", StringComparison.OrdinalIgnoreCase) < 0) AndAlso _
           (cmdText.IndexOf(" SYSIBM.SYSDUMMY1", StringComparison.OrdinalIgnoreCase) < 0) Then
            ' In this branch (no dummy-table marker), grouping, joins, unions and DISTINCT all
            ' give up with Nothing.
            If (cmdText.IndexOf(" GROUP BY ", StringComparison.OrdinalIgnoreCase) > 0) _
                OrElse (cmdText.IndexOf(" JOIN ", StringComparison.OrdinalIgnoreCase) > 0) _
                OrElse (cmdText.IndexOf(" UNION ", StringComparison.OrdinalIgnoreCase) > 0) _
                OrElse (cmdText.IndexOf(" DISTINCT ", StringComparison.OrdinalIgnoreCase) > 0) Then Return Nothing

            ' The table text runs from after " FROM " (6 characters) up to " WHERE ", or else "
            ' ORDER BY "; a SELECT without FROM returns Nothing. Example: "SELECT a FROM Orders o
            ' WHERE id = 1" leaves "Orders o".
            If cmdText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) > 0 Then
                cmdText = cmdText.Substring(cmdText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) + 6).TrimStart()
                If cmdText.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) > 0 Then
                    cmdText = cmdText.Substring(0, cmdText.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
                ElseIf cmdText.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase) > 0 Then
                    cmdText = cmdText.Substring(0, cmdText.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
                End If

                ' If more than one table
                If (cmdText.IndexOf(","c) > 0) Then Return Nothing
            Else
                Return Nothing
            End If

            ' Ignore table alias
            If (cmdText.IndexOf(" AS ", StringComparison.OrdinalIgnoreCase) > 0) Then
                ' Anything from " AS " onward is an alias: "Orders AS o" becomes "Orders".
                cmdText = cmdText.Substring(0, cmdText.IndexOf(" AS ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
            End If

            ' Table alias didn't use AS format; the name ends at the first space after its last
            ' "]", so a bracketed name keeps its spaces.
            If (cmdText.LastIndexOf(" "c) > cmdText.LastIndexOf("]"c)) Then
                ' With no "]", LastIndexOf gives -1, so the search starts at 0 and the name ends
                ' at its first space: "Orders o" becomes "Orders". For "[My Table] t" the search
                ' starts after "]" and gives "[My Table]".
                cmdText = cmdText.Substring(0, cmdText.IndexOf(" "c, cmdText.LastIndexOf("]"c) + 1)).TrimEnd()
            End If

            ' Remove ending semicolon
            If (cmdText.IndexOf(";"c) > 0) Then
                ' Only a semicolon past the first character cuts the text.
                cmdText = cmdText.Substring(0, cmdText.IndexOf(";"c)).TrimEnd()
            End If

        ElseIf cmdText.StartsWith("EXEC", StringComparison.OrdinalIgnoreCase) Then  ' Get stored procedure executing
            ' Drops the first word and the spaces after it, leaving the procedure name and its
            ' arguments.
            cmdText = cmdText.Substring(cmdText.IndexOf(" "c) + 1).TrimStart()
            Dim index As Integer = cmdText.IndexOf(" "c)
            ' A "[" before the first space with a "]" after it means the space lies inside a
            ' bracketed name, so the name ends at the next space after that "]". Example: "[My
            ' Proc] 1" gives index 9 and "[My Proc]", later unbracketed to "My Proc".
            If (cmdText.IndexOf("["c) < index) AndAlso (cmdText.IndexOf("]"c, index) > index) Then
                index = cmdText.IndexOf(" "c, cmdText.IndexOf("]"c, index))
            End If
            ' index is -1 when the name is the last word, or a bracketed name has nothing after
            ' it, and then the whole remainder is kept.
            If index > 0 Then
                cmdText = cmdText.Substring(0, index)
            End If

        ElseIf cmdText.StartsWith("BEGIN ", StringComparison.OrdinalIgnoreCase) Then  ' Get stored procedure executing
            ' The name follows the first word and stops at "(" or, failing that, at the first
            ' "END" found case-insensitively anywhere after it. Example: "BEGIN pkg.proc(:a);
            ' END;" gives "pkg.proc".
            cmdText = cmdText.Substring(cmdText.IndexOf(" "c) + 1).TrimStart()
            If cmdText.IndexOf("("c) > 0 Then
                cmdText = cmdText.Substring(0, cmdText.IndexOf("("c)).TrimEnd()
            ElseIf cmdText.IndexOf("END", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' Without '(' the name runs up to END, if there is one.
                cmdText = cmdText.Substring(0, cmdText.IndexOf("END", StringComparison.OrdinalIgnoreCase)).TrimEnd()
            End If

        ElseIf cmdText.StartsWith("CALL", StringComparison.OrdinalIgnoreCase) Then
            ' A CALL name ends at "(" or else at ";"; with neither, everything after the first
            ' space is kept.
            cmdText = cmdText.Substring(cmdText.IndexOf(" "c) + 1).TrimStart()
            If cmdText.IndexOf("("c) > 0 Then
                cmdText = cmdText.Substring(0, cmdText.IndexOf("("c)).TrimEnd()
            ElseIf cmdText.IndexOf(";"c) > 0 Then
                cmdText = cmdText.Substring(0, cmdText.IndexOf(";"c)).TrimEnd()
            End If

        ElseIf cmdText.StartsWith("{CALL", StringComparison.OrdinalIgnoreCase) Then
            ' The "{CALL" form needs its own branch because it does not start with "CALL"; the
            ' name ends at "(" or else at the closing brace.
            cmdText = cmdText.Substring(cmdText.IndexOf(" "c) + 1).TrimStart()
            If cmdText.IndexOf("("c) > 0 Then
                cmdText = cmdText.Substring(0, cmdText.IndexOf("("c)).TrimEnd()
            ElseIf cmdText.IndexOf("}"c) > 0 Then
                cmdText = cmdText.Substring(0, cmdText.IndexOf("}"c)).TrimEnd()
            End If

        ElseIf cmdText.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then        ' Get object of function
            ' Reached only for SELECT text containing a dummy-table marker, which the first branch
            ' excludes.
            If (cmdText.IndexOf(" SYS.DUAL", StringComparison.OrdinalIgnoreCase) > 0) _
               OrElse (cmdText.IndexOf(" DUAL", StringComparison.OrdinalIgnoreCase) > 0) _
               OrElse (cmdText.IndexOf(" SYSIBM.SYSDUMMY1", StringComparison.OrdinalIgnoreCase) > 0) Then
                ' Besides grouping, joins and DISTINCT, a missing " FROM " also returns Nothing
                ' here.
                If (cmdText.IndexOf(" GROUP BY ", StringComparison.OrdinalIgnoreCase) > 0) _
                    OrElse (cmdText.IndexOf(" JOIN ", StringComparison.OrdinalIgnoreCase) > 0) _
                    OrElse (cmdText.IndexOf(" DISTINCT ", StringComparison.OrdinalIgnoreCase) > 0) OrElse
                    (cmdText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) < 0) Then Return Nothing
                ' The text between the first word and " FROM " must end with ")" to count as a
                ' call, and the name is what precedes its first "(". Example: "SELECT pkg.fn(1)
                ' FROM DUAL" returns "pkg.fn" directly, skipping the schema and bracket steps
                ' below.
                cmdText = cmdText.Substring(cmdText.IndexOf(" "c) + 1).TrimStart()
                cmdText = cmdText.Substring(0, cmdText.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
                If (cmdText.IndexOf("("c) >= 0) AndAlso cmdText.EndsWith(")", StringComparison.Ordinal) Then
                    cmdText = cmdText.Substring(0, cmdText.IndexOf("("c)).TrimEnd()
                    Return cmdText
                End If
                Return Nothing
            End If
        End If


        ' Ignore schema name
        If (cmdText.IndexOf("."c) <> cmdText.LastIndexOf("."c)) Then
            ' Reached by the SELECT, EXEC, BEGIN and CALL paths and by any other multi-word
            ' statement, which arrives whole. The text before the first dot is dropped only when
            ' there are two or more dots: "db.dbo.Orders" becomes "dbo.Orders", while "dbo.Orders"
            ' stays as is.
            cmdText = cmdText.Substring(cmdText.IndexOf("."c) + 1)
        End If

        ' Remove [], quotation mark etc.
        Return cmdText.Replace("[", "").Replace("]", "").Replace("""", "").Replace("`", "")

    End Function

    ''' <summary>
    ''' Classifies text as "PROCEDURE", "FUNCTION" or "VIEW" with the same keyword tests as
    ''' GetQueryObjectFromCommandText; plain table selects and every other statement fall to "VIEW".
    ''' </summary>
    Public Shared Function GetObjectTypeFromCommandText(commandText As String) As String
        If String.IsNullOrEmpty(commandText) Then Return Nothing


        Dim cmdText As String = commandText.Replace(ControlChars.Cr, " ") _
            .Replace(ControlChars.Lf, " ") _
            .Replace(ControlChars.Tab, " ").Trim()

        ' Any text starting with these prefixes counts as a procedure, including BEGIN with no
        ' space after it, which GetQueryObjectFromCommandText does not treat as a procedure block.
        If cmdText.StartsWith("EXEC", StringComparison.OrdinalIgnoreCase) OrElse _
            cmdText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) OrElse _
            cmdText.StartsWith("CALL", StringComparison.OrdinalIgnoreCase) OrElse _
            cmdText.StartsWith("{CALL", StringComparison.OrdinalIgnoreCase) Then
            Return "PROCEDURE"

        ElseIf cmdText.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
            ' A function call needs a dummy-table marker plus "(" and ")" past the first
            ' character, as in "SELECT fn(1) FROM DUAL".
            If ((cmdText.IndexOf(" SYS.DUAL", StringComparison.OrdinalIgnoreCase) > 0) OrElse _
                (cmdText.IndexOf(" DUAL", StringComparison.OrdinalIgnoreCase) > 0) OrElse _
                (cmdText.IndexOf(" SYSIBM.SYSDUMMY1", StringComparison.OrdinalIgnoreCase) > 0)) AndAlso _
                (cmdText.IndexOf("("c) > 0) AndAlso (cmdText.IndexOf(")"c) > 0) Then
                Return "FUNCTION"
            End If
        End If

        Return "VIEW"

    End Function

    ''' <summary>
    ''' Keyword-pair test, not a syntax check: INSERT with VALUES, UPDATE with SET and WHERE, DELETE
    ''' with WHERE, or SELECT with FROM.
    ''' </summary>
    Public Shared Function IsSqlCode(commandText As String) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return False

        ' A space at each end lets a keyword at the very start or end still match its
        ' space-delimited search. Example: "select * from t" matches " select " and " from ";
        ' "DELETE FROM t" lacks " where " and gives False.
        Dim cmdText As String = " " & commandText.Replace(ControlChars.Cr, " ") _
                    .Replace(ControlChars.Lf, " ") _
                    .Replace(ControlChars.Tab, " ") & " "

        If (cmdText.IndexOf(" insert ", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso (cmdText.IndexOf(" values ", StringComparison.OrdinalIgnoreCase) >= 0) Then
            Return True

        ElseIf (cmdText.IndexOf(" update ", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso (cmdText.IndexOf(" set ", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso (cmdText.IndexOf(" where ", StringComparison.OrdinalIgnoreCase) >= 0) Then
            Return True

        ElseIf (cmdText.IndexOf(" delete ", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso (cmdText.IndexOf(" where ", StringComparison.OrdinalIgnoreCase) >= 0) Then
            Return True

        ElseIf (cmdText.IndexOf(" select ", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso (cmdText.IndexOf(" from ", StringComparison.OrdinalIgnoreCase) >= 0) Then
            Return True

        End If

        Return False
    End Function

    ''' <summary>
    ''' Rewrites each "= NULL" (exact case, one space) to "IS NULL" unless it looks like a SET
    ''' assignment; text without any match is returned unchanged.
    ''' </summary>
    Friend Shared Function ReplaceSqlIsNull(command As String) As String
        If String.IsNullOrEmpty(command) Then Return command

        Dim index As Integer = command.IndexOf("= NULL", StringComparison.Ordinal)
        If index < 0 Then Return command

        Dim start As Integer = 0
        Dim sb As New StringBuilder()
        Dim canReplace As Boolean

        While index >= 0
            sb.Append(command.Substring(start, index - start))

            ' An occurrence counts as an assignment when a SET appears before it and no WHERE,
            ' FROM or SELECT appears after that SET; all are case-insensitive substring searches.
            ' Example: "UPDATE t SET a = NULL WHERE b = NULL" keeps the first and makes the second
            ' "IS NULL".
            Dim setIndex As Integer = command.LastIndexOf("SET", index, StringComparison.OrdinalIgnoreCase)
            canReplace = setIndex >= 0
            If canReplace Then
                For Each clause As String In New String() {"WHERE", "FROM", "SELECT"}
                    If command.LastIndexOf(clause, index, StringComparison.OrdinalIgnoreCase) > setIndex Then
                        canReplace = False
                        Exit For
                    End If
                Next
            End If

            If canReplace Then
                sb.Append("= NULL")
            Else
                sb.Append("IS NULL")
            End If

            ' Resumes after the six characters just handled, so a match is never revisited.
            start = index + "= NULL".Length
            index = command.IndexOf("= NULL", start, StringComparison.Ordinal)
        End While

        ' Adds the text after the last match, if any.
        If start < command.Length Then sb.Append(command.Substring(start))

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Reads a comma-separated argument list into keys "1", "2" and so on in order. A quoted value
    ''' keeps its quotes, and commas inside it are skipped because the state is Value then. Example:
    ''' "1, 'a,b', x" gives 1="1", 2="'a,b'" and 3="x".
    ''' </summary>
    Private Shared Sub ParsePositionParameters(s As String, values As IDictionary(Of String, String))
        Dim position As Integer = 1
        Dim start As Integer = 0
        Dim state As ParseState = ParseState.Comma
        Dim quote As Boolean = False

        ' The appended comma closes the last argument and guarantees a character after any quote,
        ' so the doubled-quote look-ahead stays in range.
        s &= ","
        For i As Integer = 0 To s.Length - 1
            Select Case s.Chars(i)
                Case "'"c
                    If Not quote Then
                        quote = True
                        state = ParseState.Value
                    Else    ' if this is second quote
                        ' Two quotes in a row are an escaped quote inside the value, so both are
                        ' skipped and the value goes on.
                        If s.Chars(i + 1) = "'"c Then  ' ignore escape quote
                            i += 1
                            Continue For
                        End If
                        Dim value As String = s.Substring(start, i - start + 1).TrimStart()
                        ' Add is used, so a key already present in values makes it throw.
                        values.Add(position.ToString("G", CultureInfo.InvariantCulture), value)
                        position += 1
                        state = ParseState.EndValue
                        quote = False
                    End If
                Case ","c
                    ' After a closing quote the comma only moves start past it; the value was
                    ' already stored.
                    If state = ParseState.EndValue Then
                        start = i + 1
                        state = ParseState.Comma
                    ElseIf state = ParseState.Comma Then
                        Dim value As String = s.Substring(start, i - start).Trim()
                        values.Add(position.ToString("G", CultureInfo.InvariantCulture), value)
                        position += 1
                        start = i + 1
                        state = ParseState.Comma
                        quote = False
                    End If
            End Select
        Next
    End Sub

    Private Shared Sub ParseSqlServerNamedParameters(s As String, values As IDictionary(Of String, String))
        Dim name As String = Nothing
        Dim start As Integer = 0
        Dim state As ParseState = ParseState.Name
        Dim quote As Boolean = False

        s &= ","
        For i As Integer = 1 To s.Length - 1
            Dim c As Char = s.Chars(i)
            If c = "'"c Then
                If Not quote Then
                    quote = True
                Else    ' if this is second quote
                    If s.Chars(i + 1) = "'"c Then  ' ignore escape quote

                        i += 1
                        Continue For
                    End If
                    Dim value As String = s.Substring(start, i - start + 1).TrimStart()
                    values.Add(name, value)
                    state = ParseState.EndValue
                    quote = False
                End If
            ElseIf c = ","c Then
                If state = ParseState.EndValue Then
                    state = ParseState.Name
                    start = i + 1
                ElseIf Not quote AndAlso state = ParseState.Value Then
                    Dim value As String = s.Substring(start, i - start).Trim()
                    values.Add(name, value)
                    state = ParseState.Name
                    start = i + 1
                    quote = False
                End If
            ElseIf c = "="c AndAlso state = ParseState.Name Then
                name = s.Substring(start, i - start).Trim().Replace("@", "")
                state = ParseState.Value
                quote = False
                start = i + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops a trailing semicolon, the first word and the procedure name, then hands the argument
    ''' text to the named or positional reader; nothing is added when no arguments follow.
    ''' </summary>
    Private Shared Sub ParseSqlServerCommandText(s As String, values As IDictionary(Of String, String))
        If s.EndsWith(";", StringComparison.Ordinal) Then
            s = s.Substring(0, s.Length - 1).TrimEnd()
        End If

        Dim index As Integer = s.IndexOf(" "c)
        If index < 0 Then Return
        s = s.Substring(index + 1).TrimStart()

        index = s.IndexOf(" "c)
        If index < 0 Then Return
        ' A space between "[" and the first "]" belongs to a bracketed name, so the name ends at
        ' the first space after that "]". Example: "[My Proc] @a=1" moves index to 9 and leaves
        ' "@a=1".
        If (s.IndexOf("["c) < index) AndAlso (s.IndexOf("]"c) > index) Then
            index = s.IndexOf(" "c, s.IndexOf("]"c))
        End If
        ' A bracketed name with spaces and nothing after it has no arguments either.
        If index < 0 Then Return

        s = s.Substring(index + 1).TrimStart()
        If s.Length = 0 Then Return
        ' A leading "@" marks named arguments; anything else is read positionally.
        If s.Chars(0) = "@"c Then
            ParseSqlServerNamedParameters(s, values)
        Else
            ParsePositionParameters(s, values)
        End If
    End Sub

    ''' <summary>
    ''' Like the SQL Server named reader, but a name ends at "=&gt;" and keeps all its characters.
    ''' Starting at 1 still leaves the first character in the first name because start is 0.
    ''' Example: "a =&gt; 1, b =&gt; 'x'" gives a="1" and b="'x'".
    ''' </summary>
    Private Shared Sub ParseOracleNamedParameters(s As String, values As IDictionary(Of String, String))
        Dim name As String = Nothing
        Dim start As Integer = 0
        Dim state As ParseState = ParseState.Name
        Dim quote As Boolean = False

        s &= ","
        For i As Integer = 1 To s.Length - 1
            Dim c As Char = s.Chars(i)
            If c = "'"c Then
                If Not quote Then
                    quote = True
                Else    ' if this is second quote
                    If s.Chars(i + 1) = "'"c Then  ' ignore escape quote

                        i += 1
                        Continue For
                    End If
                    Dim value As String = s.Substring(start, i - start + 1).TrimStart()
                    values.Add(name, value)
                    state = ParseState.EndValue
                    quote = False
                End If
            ElseIf c = ","c Then
                If state = ParseState.EndValue Then
                    state = ParseState.Name
                    start = i + 1
                ElseIf Not quote AndAlso state = ParseState.Value Then
                    Dim value As String = s.Substring(start, i - start).Trim()
                    values.Add(name, value)
                    state = ParseState.Name
                    start = i + 1
                    quote = False
                End If
            ElseIf c = "="c AndAlso state = ParseState.Name AndAlso s.Chars(i + 1) = ">"c Then
                name = s.Substring(start, i - start).Trim()
                state = ParseState.Value
                quote = False
                i += 1
                start = i + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the arguments between the first "(" and the last ")"; without either, nothing is
    ''' added. The named form is chosen when "=&gt;" appears past the first character and before any
    ''' quote, so an arrow inside a string does not count. Example: "p(a =&gt; 1)" reads "a =&gt; 1"
    ''' as named; "p('x=&gt;y')" is read positionally.
    ''' </summary>
    Private Shared Sub ParseOracleCommandText(s As String, values As IDictionary(Of String, String))

        Dim start As Integer = s.IndexOf("("c)
        Dim [end] As Integer = s.LastIndexOf(")"c)
        If start < 0 OrElse [end] < 0 Then Return

        s = s.Substring(start + 1, [end] - start - 1).Trim()

        start = s.IndexOf("=>", StringComparison.Ordinal)
        [end] = s.IndexOf("'"c)
        If start > 0 AndAlso (([end] < 0) OrElse (start < [end])) Then
            ParseOracleNamedParameters(s, values)
        Else
            ParsePositionParameters(s, values)
        End If

    End Sub

    ''' <summary>
    ''' Reads "column = value" or "column IS value" pairs after the first " WHERE ", cut at GROUP BY
    ''' or else at ORDER BY. BETWEEN anywhere there stops all extraction. Splitting on " AND " and "
    ''' OR " is case-sensitive. Example: "WHERE [Id] = 5 AND Name IS NULL" gives Id="5" and
    ''' Name="NULL". A column tested twice keeps its last value.
    ''' </summary>
    Private Shared Sub ParseSelectCommandText(s As String, values As IDictionary(Of String, String))
        ' Uses the first " WHERE " in the text; 7 is its length.
        Dim index As Integer = s.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase)
        If index < 0 Then Return

        s = s.Substring(index + 7).TrimStart()
        If s.IndexOf(" BETWEEN ", StringComparison.OrdinalIgnoreCase) > 0 Then
        Else
            Dim pos As Integer
            If s.IndexOf(" GROUP BY ", StringComparison.OrdinalIgnoreCase) > 0 Then
                s = s.Substring(0, s.IndexOf(" GROUP BY ", StringComparison.OrdinalIgnoreCase))
            ElseIf s.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase) > 0 Then
                s = s.Substring(0, s.IndexOf(" ORDER BY ", StringComparison.OrdinalIgnoreCase))
            End If
            Dim conditions() As String = s.Split(New String() {" AND ", " OR "}, StringSplitOptions.None)
            For i As Integer = 0 To conditions.Length - 1
                Dim condition As String = conditions(i)
                ' An "=" anywhere in the condition wins over " IS ", and pos must be past 0, so a
                ' condition starting with its separator is skipped.
                pos = condition.IndexOf("="c)
                Dim separatorLength As Integer = 1
                If pos < 0 Then
                    pos = condition.IndexOf(" IS ", StringComparison.OrdinalIgnoreCase)
                    ' separatorLength is the length of the separator skipped before the value.
                    separatorLength = 4
                End If
                If pos > 0 Then
                    Dim key As String = condition.Substring(0, pos).Trim()
                    If key.StartsWith("[", StringComparison.Ordinal) OrElse key.StartsWith("""", StringComparison.Ordinal) OrElse key.StartsWith("`", StringComparison.Ordinal) Then
                        ' Drops the first and last characters, taking the quoting to close at the
                        ' end of the key: "[Id]" becomes "Id".
                        key = key.Substring(1, key.Length - 2)
                    End If
                    values(key) = condition.Substring(pos + separatorLength).Trim()
                End If
                condition = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' Fills values from command text: SQL Server EXEC arguments, CALL, BEGIN and dummy-table calls
    ''' using "=&gt;", or SELECT WHERE tests. A null values throws; null text or any other statement
    ''' adds nothing.
    ''' </summary>
    Public Shared Sub ExtractQueryValues(commandText As String, values As IDictionary(Of String, String))
        If values Is Nothing Then
            Throw New ArgumentNullException("values")
        End If
        If commandText Is Nothing Then Return

        ' Only line breaks become spaces here; tabs are left as they are.
        Dim cmd As String = commandText.Replace(ControlChars.Lf, " ").Replace(ControlChars.Cr, " ").Trim()
        ' Order matters: EXEC is tested first, and a dummy-table SELECT using "=>" goes to the
        ' Oracle-style reader before the SELECT branch is reached.
        If cmd.StartsWith("EXEC", StringComparison.OrdinalIgnoreCase) Then
            ' sql server style procedure
            ParseSqlServerCommandText(cmd, values)
        ElseIf cmd.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) OrElse _
            cmd.StartsWith("CALL ", StringComparison.OrdinalIgnoreCase) OrElse _
            cmd.StartsWith("{CALL", StringComparison.OrdinalIgnoreCase) OrElse _
            ((cmd.IndexOf(" DUAL", StringComparison.OrdinalIgnoreCase) > 0) AndAlso _
             (cmd.IndexOf("=>", StringComparison.Ordinal) > 0)) OrElse _
            ((cmd.IndexOf(" SYSIBM.SYSDUMMY1", StringComparison.OrdinalIgnoreCase) > 0) AndAlso _
             (cmd.IndexOf("=>", StringComparison.Ordinal) > 0)) Then
            ' firebird/interbase style procedure
            ' db2 stored procedure
            ' oracle style procedure or function
            ParseOracleCommandText(cmd, values)
        ElseIf cmd.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
            ParseSelectCommandText(cmd, values)
        End If
    End Sub

    ''' <summary>
    ''' Adds each select-list expression between SELECT and the first " FROM ", splitting on commas
    ''' but rejoining pieces while a bracket, parenthesis or quote is open. Example: "SELECT a,
    ''' ISNULL(b, 0) AS c FROM t" adds "a" and "ISNULL(b, 0) AS c"; a bare "*" adds nothing.
    ''' </summary>
    Public Shared Sub ParseSelectFields(commandText As String, fields As ICollection(Of String))
        ' Empty text returns before fields is checked, so a null fields is accepted then.
        If String.IsNullOrEmpty(commandText) Then Return
        If fields Is Nothing Then
            Throw New ArgumentNullException("fields")
        End If
        Dim cmd As String = commandText.Trim().Replace(ControlChars.CrLf, " ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace(ControlChars.Tab, " "c)
        If Not cmd.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then Return
        If cmd.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase) < 0 Then Return
        cmd = cmd.Substring(0, cmd.IndexOf(" FROM ", StringComparison.OrdinalIgnoreCase)).TrimEnd()
        cmd = cmd.Substring("SELECT ".Length).TrimStart()

        ' Only a leading DISTINCT is dropped; other modifiers stay part of the first field.
        If cmd.StartsWith("DISTINCT ", StringComparison.OrdinalIgnoreCase) Then cmd = cmd.Substring("DISTINCT ".Length)
        If cmd = "*" Then Return

        Dim pieces() As String = cmd.Split(","c)
        ' openCount and the openBrackets counts carry over between pieces, which lets a piece
        ' ending inside parentheses join the next one with its comma restored.
        Dim openCount As Integer = 0, fragment As String = String.Empty

        Dim openBrackets As Dictionary(Of Char, Integer) = New Dictionary(Of Char, Integer)
        openBrackets.Add(""""c, 0)
        openBrackets.Add("'"c, 0)
        openBrackets.Add("`"c, 0)
        openBrackets.Add("("c, 0)
        openBrackets.Add("["c, 0) 'SQL Server and MS Access

        For Each s As String In pieces
            If Not String.IsNullOrEmpty(fragment) Then fragment = fragment & "," & s Else fragment = s
            CalculateBrackets(s, openBrackets, openCount)
            If openCount <= 0 Then
                fields.Add(fragment.Trim())
                fragment = String.Empty
            End If
        Next

        ' Text still open at the end, such as after an unclosed quote, is added anyway, untrimmed.
        If Not String.IsNullOrEmpty(fragment) Then fields.Add(fragment)
    End Sub

    ''' <summary>
    ''' Updates the open counts for one piece. While a single or double quote is open, every other
    ''' character is ignored until the matching quote. Quotes and backticks toggle; parentheses and
    ''' square brackets nest, and bracketCount changes only when the outermost one opens or closes,
    ''' so "((a)" leaves it at 1. A closer with nothing open is ignored.
    ''' </summary>
    Private Shared Sub CalculateBrackets(s As String, brackets As IDictionary(Of Char, Integer), ByRef bracketCount As Integer)
        Dim pos As Integer = s.IndexOfAny(BracketChars)
        Dim c As Char
        While pos >= 0
            c = s.Substring(pos, 1)
            ' pos moves on before the checks below, so Continue While goes to the next candidate
            ' character.
            pos = s.IndexOfAny(BracketChars, pos + 1)

            If brackets("'"c) > 0 AndAlso c <> "'"c Then Continue While

            If brackets(""""c) > 0 AndAlso c <> """"c Then Continue While

            Select Case c
                Case """"c
                    If brackets(""""c) > 0 Then
                        brackets(""""c) -= 1
                        bracketCount -= 1
                    Else
                        brackets(""""c) += 1
                        bracketCount += 1
                    End If
                Case "'"c
                    If brackets("'"c) > 0 Then
                        brackets("'"c) -= 1
                        bracketCount -= 1
                    Else
                        brackets("'"c) += 1
                        bracketCount += 1
                    End If
                Case "`"c
                    If brackets("`"c) > 0 Then
                        brackets("`"c) -= 1
                        bracketCount -= 1
                    Else
                        brackets("`"c) += 1
                        bracketCount += 1
                    End If
                Case "("c
                    If brackets("("c) > 0 Then
                        brackets("("c) += 1
                    Else
                        brackets("("c) = 1
                        bracketCount += 1
                    End If
                Case ")"c
                    If brackets("("c) > 0 Then
                        brackets("("c) -= 1
                        If brackets("("c) = 0 Then bracketCount -= 1
                    End If
                Case "["c
                    If brackets("["c) > 0 Then
                        brackets("["c) += 1
                    Else
                        brackets("["c) = 1
                        bracketCount += 1
                    End If
                Case "]"c
                    If brackets("["c) > 0 Then
                        brackets("["c) -= 1
                        If brackets("["c) = 0 Then bracketCount -= 1
                    End If
            End Select
        End While
    End Sub

    ''' <summary>
    ''' Same as ExtractParameters without collecting defaults.
    ''' </summary>
    Public Shared Sub ExtractParameterNames(commandFormat As String, parameterPattern As String, parameterNames As IList(Of String))
        ExtractParameters(commandFormat, parameterPattern, parameterNames, Nothing)
    End Sub

    Public Shared Sub ExtractParameters(commandFormat As String, parameterPattern As String, parameterNames As IList(Of String), defaultValues As IDictionary(Of String, String))
        If commandFormat Is Nothing Then Throw New ArgumentNullException("commandFormat")
        If parameterPattern Is Nothing Then Throw New ArgumentNullException("parameterPattern")
        If parameterNames Is Nothing Then Throw New ArgumentNullException("parameterNames")

        Dim declaredNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim parser As Regex = New Regex(parameterPattern)
        '' add one space char to make sure final word is extracted correctly
        Dim name, parameterText As String
        Dim seenParameters As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In parser.Matches(commandFormat & " "c)
            parameterText = m.Groups(1).Value.Replace("@", "").Replace(":", "").Replace("{", "").Replace("}", "")
            If declaredNames.Contains(parameterText) Then Continue For
            ' A parameter preceded, apart from spaces and the one character just before it, by
            ' DECLARE is a local variable; remembering it in declaredNames skips its later uses
            ' too. Index > 7 leaves room for the seven letters.
            If m.Groups(1).Index > 7 AndAlso _
                commandFormat.Substring(0, m.Groups(1).Index - 1).TrimEnd().EndsWith("DECLARE", StringComparison.OrdinalIgnoreCase) Then
                ' ignore variable declaration in packages
                declaredNames.Add(parameterText)
                Continue For
            End If
            ' Duplicates are judged on the whole cleaned text, so "id=1" and "id=2" both add "id".
            If Not seenParameters.Contains(parameterText) Then
                seenParameters.Add(parameterText)
                Dim pos As Integer = parameterText.IndexOf("="c)
                If pos < 0 Then
                    name = parameterText
                ElseIf pos = parameterText.Length - 1 Then
                    name = parameterText.Substring(0, parameterText.Length - 1)
                Else
                    name = parameterText.Substring(0, parameterText.IndexOf("="c))
                    If defaultValues IsNot Nothing Then
                        defaultValues(name) = parameterText.Substring(parameterText.IndexOf("="c) + 1)
                    End If
                End If
                parameterNames.Add(name)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recovers each parameter's value by lining commandText up with commandFormat: the format is
    ''' cut into the literal text between parameter matches, each literal is found in turn in the
    ''' command text, and what lies between two literals becomes the value of the parameter between
    ''' them, with the command text's own spacing.
    ''' </summary>
    Public Shared Sub ExtractParameterValues(commandFormat As String, parameterPattern As String, commandText As String, values As IDictionary(Of String, String))
        If values Is Nothing Then Throw New ArgumentNullException("values")
        If commandFormat Is Nothing Then Throw New ArgumentNullException("commandFormat")

        Dim blocks As New List(Of String)
        ' Both strings get " //" appended, so the last literal is never empty and must still be
        ' found at the end of the text.
        commandFormat = commandFormat.Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace(ControlChars.Tab, " ") & " //"
        commandText = commandText.Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace(ControlChars.Tab, " ") & " //"
        ' Space runs are collapsed for matching only; the uncollapsed commandText is what
        ' TakeCommandTextFragment reads from.
        Dim cmd As String = Regex.Replace(commandFormat, " {2,}", " ")
        Dim src As String = Regex.Replace(commandText, " {2,}", " ")
        Dim charPadding As Integer = 0

        Dim parser As Regex = New Regex(parameterPattern)
        For Each m As Match In parser.Matches(cmd)
            ' When a whole match differs from group 1, the pattern is taken to consume one extra
            ' character on each side, and those characters go back to the neighbouring literals;
            ' one such match turns padding on for every block.
            If Not String.Equals(m.Groups(0).Value, m.Groups(1).Value) Then charPadding = 1
            blocks.Add(m.Groups(0).Value)
        Next

        If blocks.Count = 0 Then Return

        Dim literals As New List(Of String)

        Dim index As Integer
        For Each s As String In blocks
            index = cmd.IndexOf(s, StringComparison.Ordinal)
            ' Each block is searched in what remains of cmd, so blocks are consumed left to right.
            ' Example with pattern "(@\w+)" and format "WHERE id = @id AND n = @n": literals are
            ' "WHERE id = ", " AND n = " and " //".
            literals.Add(cmd.Substring(0, index + charPadding))
            cmd = cmd.Substring(index + s.Length - charPadding)
        Next
        literals.Add(cmd)

        ' The text must begin with the first literal exactly, after space collapsing, or no values
        ' are added.
        If Not src.StartsWith(literals(0), StringComparison.Ordinal) Then Return

        Dim fragment As String = Nothing
        src = src.Substring(literals(0).Length)
        ' This call only moves commandText past the first literal; its fragment is overwritten
        ' before use.
        TakeCommandTextFragment(commandText, literals(0), fragment)

        Dim name As String
        For i As Integer = 1 To literals.Count - 1
            ' A literal missing from the rest of the text stops extraction; values already found
            ' are kept.
            index = src.IndexOf(literals(i), StringComparison.Ordinal)
            If index < 0 Then Return

            ' The name is the block without its padding characters and sigils, cut at any "="
            ' default. Continuing the example, "WHERE id = 42 AND n = 'x'" gives id="42" and
            ' n="'x'".
            name = blocks(i - 1).Substring(charPadding, blocks(i - 1).Length - 2 * charPadding).Replace("@", "").Replace(":", "").Replace("{", "").Replace("}", "")
            If name.IndexOf("="c) > 0 Then name = name.Substring(0, name.IndexOf("="c))

            ' Values and literals are taken alternately to keep commandText aligned with src;
            ' leaving out a literal call would shift every later value.
            TakeCommandTextFragment(commandText, src.Substring(0, index), fragment)
            values(name) = fragment

            src = src.Substring(index + literals(i).Length)
            TakeCommandTextFragment(commandText, literals(i), fragment)
        Next
    End Sub

    ''' <summary>
    ''' Maps a fragment whose space runs were collapsed back onto the original text. Each non-space
    ''' character consumes one character, and each space consumes every consecutive space at that
    ''' point, possibly none. The matched prefix goes to fragment and is cut from commandText, so
    ''' calls must follow the order of the text. Example: collapsedFragment "a b" on "a   b c"
    ''' yields "a b" and leaves " c".
    ''' </summary>
    Private Shared Sub TakeCommandTextFragment(ByRef commandText As String, collapsedFragment As String, ByRef fragment As String)
        Dim index As Integer = 0
        For Each c As Char In collapsedFragment.ToCharArray()
            If c = " "c Then
                While index < commandText.Length AndAlso commandText.Substring(index, 1) = " "
                    index += 1
                End While
            Else
                index += 1
            End If
        Next
        fragment = commandText.Substring(0, index)
        commandText = commandText.Substring(index)
    End Sub

End Class

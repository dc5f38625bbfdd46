''' <summary>
''' Shared helpers only; the private constructor keeps the class from being instantiated.
''' </summary>
Friend NotInheritable Class DbMySQL

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Returns the text between the first "(" and its matching ")", e.g. "p(a INT, b DECIMAL(10,2))
    ''' BEGIN" gives "a INT, b DECIMAL(10,2)". Returns False when there is no pair or the first ")"
    ''' comes before the first "(". With too few closing parentheses, the partial text may still be
    ''' set while False is returned.
    ''' </summary>
    Friend Shared Function GetParameterSectionFromDeclaration(ByVal s As String, ByRef parameterSection As String) As Boolean
        Dim bo As Integer
        Dim bc As Integer
        Dim lastBc As Integer
        Dim level As Integer

        parameterSection = Nothing

        ' find first opening and closing parentheses
        bo = s.IndexOf("("c)
        bc = s.IndexOf(")"c)
        If (bo >= 0 AndAlso bc >= 0 AndAlso bc < bo) OrElse bo < 0 OrElse bc < 0 Then
            Return False
        End If

        ' remember start of parameter section
        Dim paramStartPos As Integer = bo

        ' reset parantheses counter and remember
        ' the end of the paramter section
        lastBc = -1
        ' Level starts at 1 for the opening parenthesis at paramStartPos.
        level = 1

        ' search all closing paranthes
        bo = s.IndexOf("("c, bo + 1)
        ' Stops once level reaches zero, so lastBc is then the parenthesis matching the first "(".
        Do While level > 0 AndAlso bc >= 0
            ' if there are no further opening parantheses
            ' the closing ones also must end
            If bo < 0 AndAlso bc < 0 Then
                Exit Do
            ElseIf bo < 0 Then
                ' there are no more opening parantheses, decrement the counter
                level -= 1
                lastBc = bc
                bc = s.IndexOf(")"c, bc + 1)
            ElseIf bc < 0 Then
                ' hm, there should be at least one closing parenthesis for every
                ' opening one, return error
                Exit Do
            ElseIf bc < bo Then
                ' closing parenthesis is before the next opening one, decrement
                ' counter and remember position
                level -= 1
                lastBc = bc

                ' search next closing parenthesis
                bc = s.IndexOf(")"c, bc + 1)
            Else
                ' opening parenthesis is before the next closing one,
                ' increment the level and search the next opening and closing
                ' parentheses
                level += 1
                bo = s.IndexOf("("c, bo + 1)

            End If
        Loop

        ' if lastBc is less than zero there are not enough closing parantheses,
        ' return error
        If lastBc < 0 Then
            Return False
        Else
            ' lastBc always lies after paramStartPos, so the length is never negative; "f()"
            ' yields an empty section.
            parameterSection = s.Substring(paramStartPos + 1, lastBc - paramStartPos - 1)
            ' if level is greater zero there are still some noncolsed paranthes,
            ' return an error
            Return level <= 0
        End If

    End Function

    ''' <summary>
    ''' Builds a derived table "(SELECT ... UNION SELECT ...)" with one row per parameter. An empty
    ''' or blank list yields an empty string.
    ''' </summary>
    Friend Shared Function ParamListParser(ByVal schema As String, ByVal name As String, ByVal paramList As String) As String
        Dim parameters As IList(Of ParameterData) = ParseParamList(paramList)
        Dim sb As New System.Text.StringBuilder
        For Each parameter As ParameterData In parameters
            AppendParameter(sb, schema, name, parameter)
        Next

        ' Close the subquery only when a row has opened it.
        If sb.Length > 0 Then
            sb.Append(")")
        End If

        Return sb.ToString

    End Function

    Private Shared Sub AppendParameter(ByVal sb As System.Text.StringBuilder, ByVal schema As String, ByVal name As String, ByVal parameter As ParameterData)
        ' Only ordinal 1 opens the subquery; ParseParamList numbers from 1, so the first row
        ' always does.
        sb.Append(If(parameter.ORDINAL_POSITION = 1, "(SELECT" & ControlChars.NewLine, "UNION SELECT"))
        ' A Nothing value is formatted as an empty literal ''.
        sb.AppendFormat(" '{0}' AS SPECIFIC_SCHEMA", SqlLiteral(schema))
        sb.AppendFormat(", '{0}' AS SPECIFIC_NAME", SqlLiteral(name))
        sb.AppendFormat(", {0} AS ORDINAL_POSITION", parameter.ORDINAL_POSITION)
        sb.AppendFormat(", '{0}' AS PARAMETER_MODE", SqlLiteral(parameter.PARAMETER_MODE))
        sb.AppendFormat(", '{0}' AS PARAMETER_NAME", SqlLiteral(parameter.PARAMETER_NAME))
        sb.AppendFormat(", '{0}' AS DATA_TYPE", SqlLiteral(parameter.DATA_TYPE))
        ' Sizes are inserted as written in the declaration, without quotes; empty or Nothing
        ' becomes NULL.
        sb.AppendFormat(", {0} AS CHARACTER_MAXIMUM_LENGTH", If(String.IsNullOrEmpty(parameter.CHARACTER_MAXIMUM_LENGTH), "NULL", parameter.CHARACTER_MAXIMUM_LENGTH))
        sb.AppendFormat(", {0} AS NUMERIC_PRECISION", If(String.IsNullOrEmpty(parameter.NUMERIC_PRECISION), "NULL", parameter.NUMERIC_PRECISION))
        sb.AppendFormat(", {0} AS NUMERIC_SCALE", If(String.IsNullOrEmpty(parameter.NUMERIC_SCALE), "NULL", parameter.NUMERIC_SCALE))
        sb.AppendLine()

    End Sub

    ' doubles single quotes so the value stays inside its string literal
    Private Shared Function SqlLiteral(ByVal value As String) As String
        If value Is Nothing Then
            Return Nothing
        End If
        Return value.Replace("'", "''")
    End Function

#Region " Parse parameter list "

    ''' <summary>
    ''' Line breaks and tabs become spaces first, so later parsing only has to split on spaces.
    ''' </summary>
    Friend Shared Function ParseParamList(ByVal paramList As String) As IList(Of ParameterData)
        Dim result As New List(Of ParameterData)

        ' reformat parameter declaration
        Dim s As String = paramList.Trim.Replace(ControlChars.CrLf, " ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Replace(ControlChars.Tab, " ")

        ' position for start of parameter string
        Dim startP As Integer = 0

        ' position of next opening paranthes
        Dim nextNb As Integer = s.IndexOf("("c)

        ' position of next closing paranthese
        Dim nextNe As Integer = s.IndexOf(")"c)

        ' position of next comma
        Dim nextComma As Integer = s.IndexOf(","c)

        Do While nextComma > 0
            ' The comma follows both the next "(" and ")", or neither exists, so it separates two
            ' parameters. A comma between "(" and ")" belongs to a modifier such as NUMERIC(18,2)
            ' and is skipped.
            If nextComma > nextNb AndAlso nextComma > nextNe Then
                ' there is no opening paranthese before the comma
                ' it is the seperator between two parameter
                result.Add(ParseDeclaration(s.Substring(startP, nextComma - startP).Trim, result.Count + 1))

                ' set startP to position after the comma
                startP = nextComma + 1

                ' search next comma and parenthesis
                nextComma = s.IndexOf(","c, nextComma + 1)
                nextNb = s.IndexOf("("c, nextComma + 1)
                nextNe = s.IndexOf(")"c, nextComma + 1)
            ElseIf nextComma > nextNb AndAlso nextComma < nextNe Then
                ' set point to next comma after the closing parentheses
                nextComma = s.IndexOf(","c, nextNe + 1)
            Else
                ' The comma lies before the next "(", so it also ends a parameter; nextNb and
                ' nextNe stay ahead and are reused.
                result.Add(ParseDeclaration(s.Substring(startP, nextComma - startP).Trim, result.Count + 1))
                startP = nextComma + 1
                nextComma = s.IndexOf(","c, nextComma + 1)
            End If
        Loop

        ' The last parameter has no trailing comma. After a trailing comma, startP equals the
        ' length and nothing is added.
        If startP < s.Length Then
            result.Add(ParseDeclaration(s.Substring(startP).Trim, result.Count + 1))
        End If

        Return result

    End Function

    ''' <summary>
    ''' Field names match the column aliases AppendParameter emits; sizes stay text so they go into
    ''' the query unchanged.
    ''' </summary>
    Friend Structure ParameterData
        Friend PARAMETER_NAME As String
        Friend ORDINAL_POSITION As Integer
        Friend PARAMETER_MODE As String
        Friend DATA_TYPE As String
        Friend CHARACTER_MAXIMUM_LENGTH As String
        Friend NUMERIC_PRECISION As String
        Friend NUMERIC_SCALE As String
    End Structure

    ''' <summary>
    ''' Expects "[mode] name type[(size)]", e.g. "INOUT `qty` DECIMAL(18,2)" gives mode INOUT, name
    ''' qty, type DECIMAL, precision "18", scale "2".
    ''' </summary>
    Private Shared Function ParseDeclaration(ByVal s As String, ByVal ordinalPosition As Integer) As ParameterData
        ' seperator before parameter type
        Dim typeSep As Integer

        Dim result As New ParameterData
        result.ORDINAL_POSITION = ordinalPosition

        ' search for type modifiere e.g. VARCHAR(20) or NUMERIC(18, 2) or
        ' NUMERIC(18,2)
        typeSep = s.IndexOf("("c)
        ' A "(" at position 0 is not taken as a type modifier.
        If typeSep > 0 Then
            ' left by first parameter of type
            result.CHARACTER_MAXIMUM_LENGTH = s.Substring(typeSep + 1, s.IndexOf(")"c) - typeSep - 1)
            s = s.Substring(0, typeSep).Trim

            If result.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) > 0 Then
                result.NUMERIC_SCALE = result.CHARACTER_MAXIMUM_LENGTH.Substring(result.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) + 1)
                result.NUMERIC_PRECISION = result.CHARACTER_MAXIMUM_LENGTH.Substring(0, result.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c))
                result.CHARACTER_MAXIMUM_LENGTH = Nothing
            End If

        End If
        ' The type is the last space-separated word. Without a space, typeSep is -1 and
        ' Substring(0, -1) throws.
        typeSep = s.LastIndexOf(" "c)
        result.DATA_TYPE = s.Substring(typeSep + 1)
        s = s.Substring(0, typeSep).Trim

        typeSep = s.IndexOf(" "c)
        ' Without a mode word, the parameter defaults to IN.
        If typeSep >= 0 Then
            result.PARAMETER_NAME = s.Substring(typeSep + 1).Trim
            result.PARAMETER_MODE = s.Substring(0, typeSep)
        Else
            result.PARAMETER_NAME = s
            result.PARAMETER_MODE = "IN"
        End If
        result.PARAMETER_NAME = result.PARAMETER_NAME.Replace("`", "")
        Return result
    End Function

#End Region

End Class

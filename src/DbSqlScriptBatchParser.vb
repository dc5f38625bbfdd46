''' <summary>
''' Splits a db script into commands at "go" commands (or a specified terminator)
''' </summary>
Friend Class DbSqlScriptBatchParser
    Private ReadOnly Script As String
    Private ReadOnly Terminator As String
    Private ReadOnly ComparisonType As StringComparison
    Private ScriptLength As Integer
    Private TerminatorLength As Integer
    ''' <summary>
    ''' Only these characters drive the scan. A quote toggles the in-string state, a double dash
    ''' skips a comment up to its line end, and a terminator is checked only at a CR or LF.
    ''' </summary>
    Private SearchChars As Char() = {"'"c, ControlChars.Cr, ControlChars.Lf, "-"c}
    Private LineEndChars As Char() = {ControlChars.Cr, ControlChars.Lf}

    ''' <summary>
    ''' Position where the next call resumes. Each call moves it past the returned batch and its
    ''' line end, so the script is read once from start to end.
    ''' </summary>
    Private Current As Integer = 0

    Public Sub New(script As String, terminator As String)
        Me.Script = script
        Me.Terminator = terminator
        ' A ";" terminator is matched case-sensitively. Any other terminator, such as a word, is
        ' matched ignoring case.
        ComparisonType = If(terminator = ";", StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        ScriptLength = Len(script)
        TerminatorLength = Len(terminator)
    End Sub

    Public Function GetNextCommand() As String
        If Current >= ScriptLength Then
            Return Nothing
        End If

        Dim ch As Char
        Dim batchStart = Current

        Dim pos = Script.IndexOfAny(SearchChars, Current)

        Dim inString = False

        While pos >= 0
            ch = Script.Substring(pos, 1)
            If ch = "'" Then
                inString = Not inString
            Else
                If Not inString Then
                    If ch = "-" Then
                        If pos < ScriptLength - 1 AndAlso Script.Substring(pos + 1, 1) = "-" Then
                            'comment. search for line end
                            pos = Script.IndexOfAny(LineEndChars, pos + 1)
                            If pos < 0 Then
                                Exit While
                            End If
                            If pos < ScriptLength - 1 AndAlso Script.Substring(pos + 1, 1) = ControlChars.Lf Then
                                pos = pos + 1
                            End If
                        End If
                    Else
                        ' A line end right at the batch start moves the start forward, so blank
                        ' lines never begin a batch.
                        If pos = batchStart Then
                            batchStart = pos + 1
                        Else

                            If pos - TerminatorLength >= batchStart Then
                                ' A batch ends only when the terminator sits just before a line
                                ' end. With ";" and "select 1;\r\nselect 2", the CR is at 9 and
                                ' the character at 8 is ";", so "select 1" is returned and Current
                                ' becomes 11, after the LF.
                                If String.Equals(Script.Substring(pos - TerminatorLength, TerminatorLength), Terminator, ComparisonType) Then
                                    'command found
                                    If pos < ScriptLength - 1 AndAlso Script.Substring(pos + 1, 1) = ControlChars.Lf Then
                                        Current = pos + 2
                                    Else
                                        Current = pos + 1
                                    End If
                                    Return Script.Substring(batchStart, pos - TerminatorLength - batchStart)
                                End If

                                ' A short line that trims to GO is skipped as a separator instead
                                ' of being returned, so the next batch starts after it.
                                If pos - batchStart <= 5 AndAlso String.Equals(Script.Substring(batchStart, pos - batchStart).Trim(), "GO", StringComparison.OrdinalIgnoreCase) Then
                                    'GO
                                    batchStart = pos + 1
                                End If
                            End If
                        End If
                    End If

                End If
            End If
            pos = Script.IndexOfAny(SearchChars, pos + 1)
        End While

        ' This is reached when no terminator was found before a line end. With at most one
        ' character left, or only blank lines and spaces after the skipped line ends, there is
        ' nothing to return.
        If Current >= ScriptLength - 1 OrElse Script.Substring(batchStart).Trim().Length = 0 Then
            Return Nothing
        End If

        ' After this, the next call returns Nothing, because the rest of the script is used up
        ' here.
        Current = ScriptLength

        ' The remainder becomes the last batch. A terminator just before the final character is
        ' stripped, and a remainder that is only GO yields nothing.
        If ScriptLength - 1 - TerminatorLength >= batchStart AndAlso String.Equals(Script.Substring(ScriptLength - 1 - TerminatorLength, TerminatorLength), Terminator, ComparisonType) Then
            'command found
            Return Script.Substring(batchStart, ScriptLength - 1 - TerminatorLength - batchStart)
        Else
            If String.Equals(Script.Substring(batchStart).Trim(), "GO", StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            Else
                Return Script.Substring(batchStart)
            End If

        End If
    End Function
End Class

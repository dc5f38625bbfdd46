Imports System.Text

''' <summary>
''' Represents a sql command that is ready for execution
''' </summary>
Public Class DbExecuteCommand
    ''' <summary>
    ''' Is the command internal as opposed to being SQL to be sent to the server
    ''' </summary>
    Public Property IsInternal As Boolean
    Private _CommandText As String
    ''' <summary>
    ''' Command to execute.
    ''' </summary>
    Public Property CommandText As String
        Set(value As String)
            ' A SELECT followed directly by a line break gets a space, so "SELECT\r\n* FROM t"
            ' becomes "SELECT \r\n* FROM t" and checks for "SELECT " still match. Values of
            ' eight characters or fewer are kept as they are.
            If Not String.IsNullOrEmpty(value) AndAlso value.Length > 8 AndAlso value.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                If value.Substring(6, 1) = ControlChars.Cr OrElse value.Substring(6, 1) = ControlChars.Lf Then
                    _CommandText = value.Substring(0, 6) & " " & value.Substring(6)
                Else
                    _CommandText = value
                End If
            Else
                _CommandText = value
            End If
        End Set
        Get
            Return _CommandText
        End Get
    End Property

    ''' <summary>
    ''' Only INSERT, UPDATE, DELETE and DROP followed by a space count as non-queries.
    ''' Everything else returns False. CommandText must not be Nothing.
    ''' </summary>
    Public ReadOnly Property IsNonQuery As Boolean
        Get
            If CommandText.StartsWith("INSERT ", StringComparison.OrdinalIgnoreCase) OrElse
                CommandText.StartsWith("UPDATE ", StringComparison.OrdinalIgnoreCase) OrElse
                CommandText.StartsWith("DELETE ", StringComparison.OrdinalIgnoreCase) OrElse
                CommandText.StartsWith("DROP ", StringComparison.OrdinalIgnoreCase) Then
                Return True
            ElseIf CommandText.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) OrElse
                CommandText.IndexOf("SELECT ", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return False
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Returns true if the query is nothing but sql comments.
    ''' </summary>
    Public Function IsCommentOnly() As Boolean
        Return IsCommentOnly(CommandText)
    End Function

    ''' <summary>
    ''' Nothing or empty text counts as comment-only. Every non-empty line must start with "-- "
    ''' after leading whitespace, so "--x" or a line of spaces gives False.
    ''' </summary>
    Public Shared Function IsCommentOnly(commandText As String) As Boolean
        If String.IsNullOrEmpty(commandText) Then Return True

        Dim lines As String() = commandText.Split(New String() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)

        For Each line As String In lines
            If Not line.TrimStart().StartsWith("-- ", StringComparison.Ordinal) Then Return False
        Next

        Return True
    End Function
End Class

''' <summary>
''' no-instantiate class intended to parse SQL scripts for Db providers
''' </summary>
Public NotInheritable Class DbSqlScriptParser
    Private Sub New()    ' no instantiation
    End Sub

    ''' <summary>
    ''' Looks for sql statements that are terminated in "GO" and returns the commands.
    ''' </summary>
    ''' <param name="query">Text to be parsed</param>
    ''' <param name="batchTerminator">Default terminator is ";", but a different one can be specified in a MYSQL script by having "DELIMITER xyz" or "--#SET TERMINATOR xyz" set.</param>
    ''' <param name="internalMessageCommand">Called before a print command. This bypasses sending it to the database server and returns it as an "internal" message.</param>
    ''' <returns>List of commands to be sent to the server.</returns>
    Public Shared Function ParseStandardScriptToCommands(query As String, batchTerminator As String, internalMessageCommand As String) As IList(Of DbExecuteCommand)
        ' Empty input returns Nothing, while the Oracle parser returns an empty list.
        If String.IsNullOrEmpty(query) Then Return Nothing

        If String.IsNullOrEmpty(internalMessageCommand) Then internalMessageCommand = "-- print"

        ' The batch parser needs a line end after a final terminator to split it off.
        If Not query.EndsWith(ControlChars.Lf, StringComparison.Ordinal) Then query &= ControlChars.CrLf

        Dim cmdList = New List(Of String)()

        Dim sqlBatch = New DbSqlScriptBatchParser(query, batchTerminator)
        ' Collects every piece until the batch parser returns Nothing. A piece may hold
        ' several lines.
        While True
            cmdList.Add(sqlBatch.GetNextCommand())
            If cmdList(cmdList.Count - 1) Is Nothing Then
                cmdList.RemoveAt(cmdList.Count - 1)
                Exit While
            End If
        End While

        Dim savedTerminator As String = Nothing
        ' A directive keyword counts only at the script start or after a line feed, which also
        ' ends a CR LF. When several are found, the last one in this array wins, so "SET
        ' DELIMITER" takes precedence.
        For Each t As String In New String() {"DELIMITER", "--#SET TERMINATOR", "SET DELIMITER"}
            If query.IndexOf(ControlChars.Lf + t, StringComparison.OrdinalIgnoreCase) >= 0 Then
                savedTerminator = t
            ElseIf query.StartsWith(t, StringComparison.OrdinalIgnoreCase) Then
                savedTerminator = t
            End If
        Next

        Dim cmdTerminator As String = Nothing
        Dim addingToCmd As Boolean = False
        Dim seekTerminator As Boolean = Not String.IsNullOrEmpty(savedTerminator)
        Dim finalCmds = New List(Of DbExecuteCommand)()
        Dim currentCommand = New StringBuilder()

        Dim lineEndChars As Char() = {ControlChars.Cr, ControlChars.Lf}
        Dim pos As Integer
        Dim ln As Integer = 0
        Dim singleLine As String
        Dim message As String
        ' ln advances only when a piece is used up. Otherwise the rest of the piece after the
        ' handled line is written back and parsed again.
        While ln < cmdList.Count
            ' Pieces are trimmed only outside a delimiter block.
            If Not addingToCmd Then
                cmdList(ln) = cmdList(ln).Trim()
            End If
            singleLine = cmdList(ln)
            If singleLine.Length = 0 Then
                ln += 1
                Continue While
            End If

            pos = singleLine.IndexOfAny(lineEndChars)

            ' The character after the prefix is treated as a separator and dropped. "-- print
            ' hello\r\nselect 1" gives the message "hello" and leaves "select 1" to parse. A
            ' prefix with no text after it gives an empty message.
            If singleLine.StartsWith(internalMessageCommand, StringComparison.OrdinalIgnoreCase) Then
                If pos >= internalMessageCommand.Length Then
                    message = If(pos > internalMessageCommand.Length, singleLine.Substring(internalMessageCommand.Length + 1, pos - internalMessageCommand.Length - 1), String.Empty)
                    finalCmds.Add(New DbExecuteCommand() With {.IsInternal = True, .CommandText = message})
                    cmdList(ln) = singleLine.Substring(pos + 1).TrimStart()
                Else
                    message = If(cmdList(ln).Length > internalMessageCommand.Length, cmdList(ln).Substring(internalMessageCommand.Length + 1), String.Empty)
                    finalCmds.Add(New DbExecuteCommand() With {.IsInternal = True, .CommandText = message})
                    ln += 1
                End If
            ElseIf seekTerminator AndAlso singleLine.StartsWith(savedTerminator, StringComparison.OrdinalIgnoreCase) Then
                ' A directive with no space after the keyword resets to default batching.
                If singleLine.Length = savedTerminator.Length OrElse singleLine.IndexOf(" "c, savedTerminator.Length) < 0 Then
                    'single line command
                    cmdTerminator = Nothing
                    addingToCmd = False
                    ln += 1
                ElseIf pos > 0 Then
                    ' The new terminator is the text after the first space, up to the line
                    ' end, so "DELIMITER $$" gives "$$". A terminator of ";" means default
                    ' batching, because the batch parser already split on it.
                    cmdTerminator = singleLine.Substring(0, pos).TrimEnd().Substring(singleLine.IndexOf(" "c, savedTerminator.Length)).TrimStart()
                    If String.Equals(cmdTerminator, ";", StringComparison.Ordinal) Then
                        addingToCmd = False
                    Else
                        addingToCmd = True
                    End If
                    cmdList(ln) = singleLine.Substring(pos + 1).TrimStart()
                Else
                    cmdTerminator = singleLine.Substring(singleLine.IndexOf(" "c, savedTerminator.Length)).TrimStart()
                    If String.IsNullOrEmpty(cmdTerminator) Then
                        cmdTerminator = Nothing
                        addingToCmd = False
                    Else
                        addingToCmd = True
                    End If
                    ln += 1
                End If
            ElseIf addingToCmd AndAlso singleLine.StartsWith(cmdTerminator, StringComparison.Ordinal) Then
                ' addingToCmd is tested first because cmdTerminator is Nothing outside a
                ' block. A line starting with the terminator closes the accumulated command.
                If currentCommand.Length > 0 Then
                    finalCmds.Add(New DbExecuteCommand() With {.CommandText = currentCommand.ToString()})
                    currentCommand.Clear()
                End If
                If pos >= 0 Then
                    cmdList(ln) = singleLine.Substring(pos + 1).TrimStart()
                Else
                    ln += 1
                End If
            Else
                'add to current command
                pos = singleLine.IndexOf(cmdTerminator & ControlChars.Cr, StringComparison.OrdinalIgnoreCase)
                If pos < 0 Then
                    pos = singleLine.IndexOf(cmdTerminator & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                End If
                If pos < 0 AndAlso addingToCmd AndAlso singleLine.EndsWith(cmdTerminator, StringComparison.OrdinalIgnoreCase) Then
                    pos = singleLine.Length - cmdTerminator.Length
                End If
                ' Outside a block cmdTerminator is Nothing, so the search only finds a line
                ' end and its result is unused. Inside a block with "$$", "END$$\r\nSELECT 1"
                ' emits a command ending in "END" and reparses "SELECT 1"; a piece that ends in
                ' "END$$", whose line end the trim took, emits it too. A terminator at the
                ' start of the piece was already handled above.
                If addingToCmd AndAlso pos > 0 Then
                    currentCommand.Append(singleLine.Substring(0, pos).TrimEnd())
                    finalCmds.Add(New DbExecuteCommand() With {.CommandText = currentCommand.ToString()})
                    currentCommand.Clear()
                    cmdList(ln) = singleLine.Substring(Math.Min(pos + cmdTerminator.Length + 1, singleLine.Length)).TrimStart()
                Else
                    If addingToCmd Then
                        ' The batch parser removed the ";" at this split, so it is restored
                        ' together with a line break.
                        currentCommand.Append(cmdList(ln))
                        currentCommand.AppendLine(";")
                        ln += 1
                    Else
                        ' Outside a block every piece is a command on its own.
                        finalCmds.Add(New DbExecuteCommand() With {.CommandText = cmdList(ln)})
                        ln += 1
                    End If
                End If

                singleLine = Nothing
            End If
        End While

        ' A block still open at the end of the script is emitted without a terminator.
        If currentCommand.Length > 0 Then
            finalCmds.Add(New DbExecuteCommand() With {.CommandText = currentCommand.ToString()})
            currentCommand.Clear()
        End If

        ' Only the last command is checked for being nothing but comments.
        If finalCmds.Count > 0 AndAlso finalCmds(finalCmds.Count - 1).IsCommentOnly() Then
            finalCmds.RemoveAt(finalCmds.Count - 1)
        End If

        Return finalCmds

    End Function

    ''' <summary>
    ''' Returns sql commands to execute in Oracle based on a file obtained from SQL Developer export option. Preserves
    ''' state commands.
    ''' </summary>
    ''' <param name="query">Text script to parse</param>
    ''' <returns>List of commands with a flag if the command is an internal "state" command as opposed to an sql command to be sent to the server</returns>
    Public Shared Function ParseOracleScriptToCommands(query As String) As IList(Of DbExecuteCommand)
        Dim finalCmds = New List(Of DbExecuteCommand)()
        ' Empty input returns an empty list, not Nothing.
        If String.IsNullOrEmpty(query) Then Return finalCmds

        ' The batch parser needs a character after a final ";" to split it off.
        If query.EndsWith(";", StringComparison.Ordinal) Then query += (ControlChars.CrLf)

        Dim cmdList = New List(Of String)()

        Dim sqlBatch = New DbSqlScriptBatchParser(query, ";")
        While True
            cmdList.Add(sqlBatch.GetNextCommand())
            If cmdList(cmdList.Count - 1) Is Nothing Then
                cmdList.RemoveAt(cmdList.Count - 1)
                Exit While
            End If
        End While

        Dim currentCommand As StringBuilder

        Dim lineEndChars As Char() = {ControlChars.Cr, ControlChars.Lf}
        Dim pos As Integer
        Dim ln As Integer = 0
        Dim singleLine As String

        While ln < cmdList.Count

            cmdList(ln) = cmdList(ln).Trim()

            singleLine = cmdList(ln)
            If singleLine.Length = 0 Then
                ln += 1
                Continue While
            End If

            pos = singleLine.IndexOfAny(lineEndChars)

            ' SQL*Plus lines "/", "set" and "column" are dropped. The rest of the piece is
            ' parsed again.
            If singleLine.StartsWith("/", StringComparison.OrdinalIgnoreCase) Then
                If pos > 0 Then
                    cmdList(ln) = singleLine.Substring(pos + 1).TrimStart()
                Else
                    ln += 1
                End If
            ElseIf singleLine.StartsWith("set ", StringComparison.OrdinalIgnoreCase) Then
                If pos > 0 Then
                    cmdList(ln) = singleLine.Substring(pos + 1).TrimStart()
                Else
                    ln += 1
                End If
            ElseIf singleLine.StartsWith("column ", StringComparison.OrdinalIgnoreCase) Then
                If pos > 0 Then
                    cmdList(ln) = singleLine.Substring(pos + 1).TrimStart()
                Else
                    ln += 1
                End If
            ElseIf singleLine.StartsWith("prompt", StringComparison.OrdinalIgnoreCase) Then
                ' Text starts after "prompt" and one separator, so "prompt Creating table\r\n"
                ' gives "Creating table". A prompt with nothing after it gives an empty
                ' internal command.
                If pos > 0 Then
                    If pos < 8 Then
                        finalCmds.Add(New DbExecuteCommand() With {.IsInternal = True, .CommandText = String.Empty})
                    Else
                        finalCmds.Add(New DbExecuteCommand() With {.IsInternal = True, .CommandText = cmdList(ln).Substring(7, pos - 7)})
                    End If
                    cmdList(ln) = singleLine.Substring(pos + 1).TrimStart()
                Else
                    If singleLine.Length < 8 Then
                        finalCmds.Add(New DbExecuteCommand() With {.IsInternal = True, .CommandText = String.Empty})
                        ln += 1
                    Else
                        finalCmds.Add(New DbExecuteCommand() With {.IsInternal = True, .CommandText = cmdList(ln).Substring(7)})
                        ln += 1
                    End If
                End If
            Else
                ' PL/SQL blocks contain inner ";" that the batch parser split on, so their
                ' pieces are rejoined up to a "/". PROCEDURE, TRIGGER or FUNCTION must appear
                ' before the first line end. A single-line piece (pos = -1) never matches
                ' these.
                If singleLine.StartsWith("CREATE ", StringComparison.OrdinalIgnoreCase) _
                        AndAlso ((singleLine.IndexOf(" PROCEDURE ", StringComparison.OrdinalIgnoreCase) > 0 AndAlso singleLine.IndexOf(" PROCEDURE ", StringComparison.OrdinalIgnoreCase) < pos) _
                            OrElse (singleLine.IndexOf(" TRIGGER ", StringComparison.OrdinalIgnoreCase) > 0 AndAlso singleLine.IndexOf(" TRIGGER ", StringComparison.OrdinalIgnoreCase) < pos) _
                            OrElse (singleLine.IndexOf(" FUNCTION ", StringComparison.OrdinalIgnoreCase) > 0 AndAlso singleLine.IndexOf(" FUNCTION ", StringComparison.OrdinalIgnoreCase) < pos)) _
                        OrElse singleLine.StartsWith("DECLARE", StringComparison.OrdinalIgnoreCase) OrElse singleLine.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) Then
                    currentCommand = New StringBuilder()
                    currentCommand.Append(cmdList(ln))
                    currentCommand.AppendLine(";")
                    ln += 1

                    While ln < cmdList.Count
                        ' The "/" stays in the list for the outer loop to discard.
                        If cmdList(ln).StartsWith("/", StringComparison.Ordinal) Then Exit While
                        ' A "/" at the start of a later line ends the block. The text before
                        ' it gets no ";" because it did not end at a split point. The text
                        ' after the "/" is parsed again.
                        pos = cmdList(ln).IndexOf(ControlChars.CrLf & "/", StringComparison.Ordinal)
                        If pos < 0 Then
                            pos = cmdList(ln).IndexOf(ControlChars.Cr & "/", StringComparison.Ordinal)
                        End If
                        If pos < 0 Then
                            pos = cmdList(ln).IndexOf(ControlChars.Lf & "/", StringComparison.Ordinal)
                        End If
                        If pos >= 0 Then
                            currentCommand.Append(cmdList(ln).Substring(0, pos).TrimEnd())
                            cmdList(ln) = cmdList(ln).Substring(cmdList(ln).IndexOf("/", pos + 1, StringComparison.Ordinal) + 1)
                            Exit While
                        End If
                        currentCommand.Append(cmdList(ln))
                        currentCommand.AppendLine(";")
                        ln += 1
                    End While
                    ' A block with no closing "/" runs to the end of the script.
                    finalCmds.Add(New DbExecuteCommand() With {.CommandText = currentCommand.ToString()})
                Else
                    finalCmds.Add(New DbExecuteCommand() With {.CommandText = cmdList(ln)})
                    ln += 1
                End If

                singleLine = Nothing
            End If
        End While

        ' A BEGIN block whose text ends in uppercase "END" with no ";" gets ";" and a "/" line
        ' appended. Blocks rejoined above end in ";" and are left unchanged.
        For Each item In finalCmds
            If item.IsInternal Then
            ElseIf item.CommandText.StartsWith("BEGIN", StringComparison.OrdinalIgnoreCase) _
                        AndAlso item.CommandText.TrimEnd().EndsWith("END", StringComparison.Ordinal) Then
                item.CommandText &= (";" & ControlChars.CrLf & "/")
            End If
        Next

        Return finalCmds

    End Function

End Class

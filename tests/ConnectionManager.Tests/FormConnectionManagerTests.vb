' P1, P2, P3, P5, P6, P12 and P13 through the main window, and the clipboard and protection box
' rules they rest on. Message boxes and the open dialog are answered from a timer.
Public Class FormConnectionManagerTests

    ''' <summary>
    ''' The window is shown first, and the file is then read through the Reopen command, so each
    ''' test starts from a shown form with the file loaded by a menu command.
    ''' </summary>
    Private Shared Function NewForm(ByVal file As String) As FormConnectionManager
        Dim form As New FormConnectionManager()
        form.Show()
        form.FileName = file
        form.MenuItemFileReopen.PerformClick()
        Return form
    End Function

    ''' <summary>
    ''' This is a depth-first search: the children of a control are searched before its next
    ''' sibling. The first match wins, and Nothing is returned when none matches.
    ''' </summary>
    Private Shared Function FindControl(Of T As Control)(ByVal parent As Control, ByVal match As Func(Of T, Boolean)) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso match(DirectCast(c, T)) Then Return DirectCast(c, T)
            Dim found As T = FindControl(c, match)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ' Each modal window that opens, in turn, gets the next answer: a button's text, or for the
    ' open dialog the file to open; Finish in the connection wizard first picks MariaDB. The
    ' answers left over are returned.
    Private Shared Function Answer(ByVal ParamArray answers As String()) As Queue(Of String)
        Dim queue As New Queue(Of String)(answers)
        ' Answers must be armed before the menu click, because PerformClick returns only after the
        ' modal window closes. The timer keeps ticking inside that window's message loop every 300
        ' ms.
        Dim timer As New Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms
                    ' Only modal windows still open take an answer. A window whose DialogResult is
                    ' already set is closing, and skipping it keeps it from using up the next
                    ' answer.
                    If Not f.Modal OrElse f.DialogResult <> DialogResult.None OrElse queue.Count = 0 Then Continue For
                    Dim text As String = queue.Dequeue()
                    ' A .config answer is a path. It goes into the dialog's editable combo box,
                    ' and the button to press becomes Save in a save dialog or Open otherwise.
                    Dim name As ComboBox = If(text.EndsWith(".config"), FindControl(Of ComboBox)(f, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown), Nothing)
                    If name IsNot Nothing Then
                        name.Text = text
                        text = If(FindControl(Of Button)(f, Function(b) b.Text = "Save") IsNot Nothing, "Save", "Open")
                    End If
                    If TypeOf f Is FormConnect AndAlso text = "Finish" Then WizardTests.ChooseMariaDb(DirectCast(f, FormConnect))
                    ' Ampersands are removed before comparing, so a button captioned "&Yes"
                    ' matches the answer "Yes".
                    FindControl(Of Button)(f, Function(b) b.Text.Replace("&", "") = text).PerformClick()
                    ' Only one window is answered per tick, so nested windows get their answers in
                    ' the order they open.
                    Exit For
                Next
                ' The timer disposes itself once every answer is used; while answers remain it
                ' keeps ticking.
                If queue.Count = 0 Then timer.Dispose()
            End Sub
        timer.Start()
        ' The caller can check the returned queue: an empty queue means every expected window
        ' appeared.
        Return queue
    End Function

    ' Types a name in the empty last row (row 3 of the sample) and moves to that row's check box.
    Private Shared Sub TypeNameInTheNewRowAndMoveWithinIt(ByVal form As FormConnectionManager)
        Dim grid = form.TableConnections
        grid.CurrentCell = grid(form.ColumnName.Index, grid.NewRowIndex)
        grid.BeginEdit(True)
        ' The text goes into the editing control, so the value is committed only when the current
        ' cell moves.
        grid.EditingControl.Text = "Typed"
        ' Moving to the check box of the same row commits the name but keeps the user inside the
        ' still incomplete new row.
        grid.CurrentCell = grid(form.ColumnEnable.Index, 3)
        ' DoEvents lets the messages posted by the cell change be processed before the test goes
        ' on.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub P1ListsBothSectionsEnabledAndDisabled()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            Dim grid = form.TableConnections
            ' Three loaded rows put the empty new row at index 3.
            Assert.Equal(3, grid.NewRowIndex)
            Assert.Equal({"Main", "Lite", "Old"}, Enumerable.Range(0, 3).Select(Function(i) CStr(grid(form.ColumnName.Index, i).Value)))
            ' Main and Lite come from the enabled section, and Old comes from the disabled one,
            ' shown unchecked.
            Assert.Equal({True, True, False}, Enumerable.Range(0, 3).Select(Function(i) CBool(grid(form.ColumnEnable.Index, i).Value)))
            ' Index 0 of the protection box is what an empty provider name selects, as the mapping
            ' test below shows.
            Assert.Equal(0, form.ToolStripComboBoxProtection.SelectedIndex)
        End Using
    End Sub

    <Fact>
    Public Sub P2OpenAsksToSaveThenOpensTheChosenFile()
        Dim first As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        Dim second As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample.Replace("Main", "Other"))
        Using form = NewForm(first)
            ' Deleting a row marks the document as changed, so Open first asks whether to save.
            form.ConnectionStrings.Rows(1).Delete()
            ' No discards the change, and then the open dialog gets the second file's path.
            Answer("No", second)
            form.MenuItemFileOpen.PerformClick()
            Assert.Equal(second, form.FileName)
            Assert.Equal("Other", form.TableConnections(form.ColumnName.Index, 0).Value)
            Assert.Equal(3, form.TableConnections.NewRowIndex)
            ' The first file still holds Lite, so the deletion was not written.
            Assert.Contains("Lite", IO.File.ReadAllText(first))
        End Using
    End Sub

    <Fact>
    Public Sub P3EditsInTheGridAreSavedAndSaveAsWritesANewFile()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        Using form = NewForm(file)
            Dim grid = form.TableConnections
            ' Three edits are made: Lite is renamed, Main is unchecked, and Old is deleted through
            ' its DataRowView.
            grid(form.ColumnName.Index, 1).Value = "Lite2"
            grid(form.ColumnEnable.Index, 0).Value = False
            DirectCast(grid.Rows(2).DataBoundItem, DataRowView).Delete()
            form.MenuItemFileSave.PerformClick()
            ' After saving, enabled rows come before disabled ones, so Lite2 now precedes Main;
            ' each string reads enabled, name, provider, connection string.
            Dim expected As String() = {"True Lite2 Mono.Data.Sqlite Data Source=b.db", "False Main System.Data.SqlClient Server=a"}
            Assert.Equal(expected, ConnectionConfigurationTests.Rows(form.ConnectionStrings))
            ' Two rows are left, which puts the new row at index 2.
            Assert.Equal(2, grid.NewRowIndex)

            Dim copy As String = Path.Combine(Path.GetTempPath(), "saveas-" & Guid.NewGuid().ToString("N") & ".config")
            ' The .config path is typed into the save dialog, and Answer closes that dialog with
            ' Save.
            Answer(copy)
            form.MenuItemFileSaveAs.PerformClick()
            Assert.Equal(copy, form.FileName)
            ' Save As makes the copy the current file, and the grid keeps the same rows.
            Assert.Equal(expected, ConnectionConfigurationTests.Rows(form.ConnectionStrings))
        End Using
    End Sub

    <Fact>
    Public Sub P3SaveThatFailsKeepsTheEditsAndTheWindow()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        Using form = NewForm(file)
            form.TableConnections(form.ColumnName.Index, 0).Value = "Main2"
            ' The file can no longer be written: a folder has taken its name.
            IO.File.Delete(file)
            Directory.CreateDirectory(file)
            ' A single OK closes the error message, and the empty queue shows that the message
            ' appeared.
            Dim left = Answer("OK")
            form.MenuItemFileSave.PerformClick()
            Assert.Empty(left)
            ' The failed save leaves the edit in the grid.
            Assert.Equal("Main2", form.TableConnections(form.ColumnName.Index, 0).Value)
            ' Exit asks whether to save. Yes tries again and fails, and after OK the window stays
            ' open.
            left = Answer("Yes", "OK")
            form.MenuItemFileExit.PerformClick()
            Assert.Empty(left)
            Assert.True(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub P5NewAndExitAskYesNoCancel()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        Using form = NewForm(file)
            form.TableConnections(form.ColumnName.Index, 0).Value = "Main2"
            ' Cancel on New keeps the document and its file name.
            Answer("Cancel")
            form.MenuItemFileNew.PerformClick()
            Assert.Equal(file, form.FileName)
            ' Yes on Exit saves before closing, so the file holds the edit and also the untouched
            ' disabled row.
            Answer("Yes")
            form.MenuItemFileExit.PerformClick()
            Assert.Contains("Main2", IO.File.ReadAllText(file))
            Assert.Contains("Old", IO.File.ReadAllText(file))
        End Using
        Using form = NewForm(file)
            form.TableConnections(form.ColumnName.Index, 0).Value = "Main3"
            ' Cancel on Exit keeps the window and the row being typed.
            Dim grid = form.TableConnections
            ' The row being typed is still incomplete when Exit is chosen.
            TypeNameInTheNewRowAndMoveWithinIt(form)
            Answer("Cancel")
            form.MenuItemFileExit.PerformClick()
            Assert.True(form.Visible)
            ' Cancel also keeps the typed name in row 3.
            Assert.Equal("Typed", grid(form.ColumnName.Index, 3).Value)
            ' No on New discards everything: the file name is cleared, no rows remain, and Main3
            ' never reached the file.
            Answer("No")
            form.MenuItemFileNew.PerformClick()
            Assert.Null(form.FileName)
            Assert.Equal(0, form.ConnectionStrings.Rows.Count)
            Assert.DoesNotContain("Main3", IO.File.ReadAllText(file))
        End Using
    End Sub

    <Fact>
    Public Sub P5YesWithoutAFileAsksForANameAndSaves()
        Dim file As String = Path.Combine(Path.GetTempPath(), "new-" & Guid.NewGuid().ToString("N") & ".config")
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            ' New leaves no file name, so Yes on Exit has to ask for one.
            form.MenuItemFileNew.PerformClick()
            ' The row is added straight to the table: Nothing for the first column, then enabled,
            ' name, provider and connection string.
            form.ConnectionStrings.Rows.Add(Nothing, True, "Added", "System.Data.Odbc", "Dsn=x")
            ' Yes answers the save question, and the new path then goes into the save dialog.
            Answer("Yes", file)
            form.MenuItemFileExit.PerformClick()
        End Using
        ' The file is read after the form is disposed, so the save is complete.
        Assert.Contains("Added", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub P6PastedRowsWithAnEmptyNameGetNewNames()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            ' There are two lines of four tab-separated fields, each with an empty Name field.
            Clipboard.SetText("True" & vbTab & vbTab & "System.Data.SqlClient" & vbTab & "Data Source=x1" & vbCrLf & "True" & vbTab & vbTab & "System.Data.SqlClient" & vbTab & "Data Source=x2" & vbCrLf)
            form.TableConnections.ClearSelection()
            ' Paste starts at the selected cell and overwrites rows downward, here rows 0 and 1
            ' from the check box column.
            form.TableConnections(form.ColumnEnable.Index, 0).Selected = True
            form.MenuItemEditPaste.PerformClick()
            ' Empty names are replaced by New1 and New2 in order. Old lies below the pasted lines
            ' and is unchanged.
            Assert.Equal({"True New1 System.Data.SqlClient Data Source=x1", "True New2 System.Data.SqlClient Data Source=x2", "False Old System.Data.SqlClient Server=c"}, ConnectionConfigurationTests.Rows(form.ConnectionStrings))
        End Using
    End Sub

    <Fact>
    Public Sub P6CopyCutAndPasteWholeRows()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            Dim grid = form.TableConnections
            form.MenuItemSelectAll.PerformClick()
            ' Select All covers four rows, the empty last one included, across five columns: 4 × 5
            ' = 20.
            Assert.Equal(20, grid.SelectedCells.Count)
            grid.ClearSelection()
            ' Rows 0 to 3 include the empty last row, yet the copy gives only three lines.
            For i As Integer = 0 To 3
                grid.Rows(i).Selected = True
            Next
            form.MenuItemEditCopy.PerformClick()
            Assert.Equal(3, Clipboard.GetText().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)

            grid.ClearSelection()
            grid.Rows(2).Selected = True
            ' Cut removes the selected row and puts its four fields on the clipboard as one line
            ' ending in NewLine.
            form.MenuItemEditCut.PerformClick()
            Assert.Equal({"Main", "Lite"}, form.ConnectionStrings.Select().Select(Function(r) CStr(r("Name"))))
            Assert.Equal("False" & vbTab & "Old" & vbTab & "System.Data.SqlClient" & vbTab & "Server=c" & Environment.NewLine, Clipboard.GetText())

            ' Each line has two fields: provider and connection string only.
            Clipboard.SetText("System.Data.Odbc" & vbTab & "Dsn=a" & vbCrLf & "System.Data.Odbc" & vbTab & "Dsn=b" & vbCrLf)
            grid.ClearSelection()
            ' Starting from the provider column, the paste replaces those two fields in rows 0 and
            ' 1 and keeps the names.
            grid(form.ColumnProviderName.Index, 0).Selected = True
            form.MenuItemEditPaste.PerformClick()
            Assert.Equal({"True Main System.Data.Odbc Dsn=a", "True Lite System.Data.Odbc Dsn=b"}, ConnectionConfigurationTests.Rows(form.ConnectionStrings))
        End Using
    End Sub

    ' Issue 9: the grid's empty last row, check boxes and Select All, driven as keys and clicks do.
    <Fact>
    Public Sub P3NameTypedInTheEmptyRowThenTabOpensTheWizard()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            Dim grid = form.TableConnections
            ' There are two rounds on the new row's name cell. The first is answered Cancel and
            ' then OK, and the second Finish, which picks MariaDB in the wizard.
            For Each buttons In {({"Cancel", "OK"}), ({"Finish"})}
                grid.CurrentCell = grid(form.ColumnName.Index, grid.NewRowIndex)
                grid.BeginEdit(True)
                grid.EditingControl.Text = "Typed"
                Answer(buttons)
                ' Leaving the name cell for the provider cell of the same row opens the connection
                ' wizard.
                grid.CurrentCell = grid(form.ColumnProviderName.Index, grid.CurrentCell.RowIndex)
                ' The row itself is then left for row 0.
                grid.CurrentCell = grid(form.ColumnName.Index, 0)
                Application.DoEvents()
            Next
            Dim rows = ConnectionConfigurationTests.Rows(form.ConnectionStrings)
            ' Only the second round adds a row; the cancelled first round leaves no row behind.
            Assert.Equal(4, rows.Length)
            ' Finish filled the provider and connection string for MariaDB, which go through the
            ' MySQL client.
            Assert.StartsWith("True Typed MySql.Data.MySqlClient Server=localhost", rows(3))
            Assert.Equal(4, grid.NewRowIndex)
        End Using
    End Sub

    <Fact>
    Public Sub P3IncompleteNewRowStaysWithinItsRowAndGoesWhenLeft()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            Dim grid = form.TableConnections
            TypeNameInTheNewRowAndMoveWithinIt(form)
            Assert.Equal("Typed", grid(form.ColumnName.Index, 3).Value)
            Dim left = Answer("OK")
            ' Leaving the incomplete row shows one message, answered OK.
            grid.CurrentCell = grid(form.ColumnName.Index, 0)
            Application.DoEvents()
            Assert.Empty(left)
            form.MenuItemFileSave.PerformClick()
            ' The incomplete row is gone: three rows are saved, and the new row is back at index
            ' 3.
            Assert.Equal(3, form.ConnectionStrings.Rows.Count)
            Assert.Equal(3, grid.NewRowIndex)
        End Using
    End Sub

    ' Issue 14: an emptied cell is refused with the handler's message, and Esc takes it back.
    <Fact>
    Public Sub P3EmptiedCellIsRefusedAndNotSaved()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        Using form = NewForm(file)
            Dim grid = form.TableConnections
            ' Each required column is tested in turn on row 1.
            For Each column In {form.ColumnName, form.ColumnProviderName, form.ColumnConnectionString}
                grid.CurrentCell = grid(column.Index, 1)
                grid.BeginEdit(True)
                grid.EditingControl.Text = ""
                Dim left = Answer("OK")
                ' Leaving the emptied cell for row 0 is refused with one message, answered OK.
                grid.CurrentCell = grid(column.Index, 0)
                Application.DoEvents()
                Assert.Empty(left)
                ' CancelEdit, which is what Esc does, restores the old value before the next
                ' column.
                grid.CancelEdit()
            Next
            form.MenuItemFileSave.PerformClick()
        End Using
        ' The literal is two double quotes in a row, so no attribute in the file was saved empty.
        Assert.DoesNotContain("""""", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub P7WizardFromTheEmptyRowAddsOneRowAndOpensOnce()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            Dim grid = form.TableConnections
            ' Three answers are armed for what should be two windows; the leftover Cancel proves
            ' that only two opened.
            Dim left = Answer("Cancel", "Finish", "Cancel")
            For Each i In {1, 2}
                ' Each round moves into the new row's provider cell, which opens the wizard, and
                ' then back to row 0.
                grid.CurrentCell = grid(form.ColumnProviderName.Index, grid.NewRowIndex)
                grid.CurrentCell = grid(form.ColumnName.Index, 0)
                Application.DoEvents()
            Next
            ' The first round was cancelled and the second finished. The third answer was never
            ' used, so the wizard opened once per round.
            Assert.Equal({"Cancel"}, left)
            ' Emptying the queue lets the timer dispose itself on its next tick.
            left.Clear()
            form.MenuItemFileSave.PerformClick()
            ' The finished row is named New1; being enabled, it is saved before Old.
            Assert.Equal({"Main", "Lite", "New1", "Old"}, Enumerable.Range(0, grid.NewRowIndex).Select(Function(r) CStr(grid(form.ColumnName.Index, r).Value)))
        End Using
    End Sub

    <Fact>
    Public Sub P3LastRowEditedThenEnter()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        Using form = NewForm(file)
            Dim grid = form.TableConnections
            grid.CurrentCell = grid(form.ColumnName.Index, 2)
            grid.BeginEdit(True)
            grid.EditingControl.Text = "Old2"
            ' Passing through the empty last row on the way to row 0 commits the rename without
            ' adding a row.
            grid.CurrentCell = grid(form.ColumnName.Index, 3)
            grid.CurrentCell = grid(form.ColumnName.Index, 0)
            Application.DoEvents()
            form.MenuItemFileSave.PerformClick()
            Assert.Equal(3, form.ConnectionStrings.Rows.Count)
        End Using
        Assert.Contains("""Old2""", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub P5RowAddedToAnEmptyGridIsSavedAs()
        Dim file As String = Path.Combine(Path.GetTempPath(), "empty-" & Guid.NewGuid().ToString("N") & ".config")
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            ' New empties the grid, so row 0 is the new row.
            form.MenuItemFileNew.PerformClick()
            ' This answer is armed first because moving into row 0 opens the wizard, and its
            ' Finish fills the row.
            Answer("Finish")
            form.TableConnections.CurrentCell = form.TableConnections(form.ColumnConnectionString.Index, 0)
            Answer(file)
            form.MenuItemFileSaveAs.PerformClick()
        End Using
        ' The row from the wizard is named New1 and carries the MariaDB details.
        Assert.Contains("name=""New1"" providerName=""MySql.Data.MySqlClient"" connectionString=""Server=localhost", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub P6RowsPastedIntoTheEmptyRowSelectedByItsHeader()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            Dim grid = form.TableConnections
            grid.ClearSelection()
            grid.Rows(0).Selected = True
            grid.Rows(1).Selected = True
            form.MenuItemEditCopy.PerformClick()
            grid.ClearSelection()
            ' Selecting the empty last row by its header makes the paste append rows instead of
            ' overwriting.
            grid.Rows(grid.NewRowIndex).Selected = True
            form.MenuItemEditPaste.PerformClick()
            ' Both copied rows are appended after the existing three, and the duplicate names are
            ' kept.
            Assert.Equal({"Main", "Lite", "Old", "Main", "Lite"}, form.ConnectionStrings.Select().Select(Function(r) CStr(r("Name"))))
            Assert.Equal(5, grid.NewRowIndex)
        End Using
    End Sub

    <Fact>
    Public Sub P5CheckBoxChangeIsAskedForOnExit()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        Using form = NewForm(file)
            form.TableConnections.CurrentCell = form.TableConnections(form.ColumnEnable.Index, 0)
            ' This calls the protected OnCellContentClick through reflection, as a click on the
            ' check box of row 0 would.
            GetType(DataGridView).GetMethod("OnCellContentClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.TableConnections, {New DataGridViewCellEventArgs(form.ColumnEnable.Index, 0)})
            Answer("Yes")
            form.MenuItemFileExit.PerformClick()
        End Using
        Dim text As String = IO.File.ReadAllText(file)
        ' Main now appears after the disabled section starts, so the check box change alone
        ' counted as a change to save.
        Assert.True(text.IndexOf("""Main""") > text.IndexOf("<disabledConnectionStrings>"))
    End Sub

    <Fact>
    Public Sub P6SelectAllThenCopyOrCutTakesEveryRow()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            form.MenuItemSelectAll.PerformClick()
            form.MenuItemEditCopy.PerformClick()
            ' Three lines result, because the empty last row is not copied.
            Assert.Equal(3, Clipboard.GetText().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
            form.MenuItemSelectAll.PerformClick()
            form.MenuItemEditCut.PerformClick()
            ' Cut after Select All removes every row.
            Assert.Equal(0, form.ConnectionStrings.Select().Length)
            ' With no rows left, row 0 is the empty new row, where the paste appends the three
            ' rows again.
            form.TableConnections.Rows(0).Selected = True
            form.MenuItemEditPaste.PerformClick()
            Assert.Equal(3, form.ConnectionStrings.Select().Length)
        End Using
    End Sub

    <Fact>
    Public Sub P12AFileThatCannotBeOpenedForWritingIsStillOpened()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        ' A file that can be written, or one that does not exist, needs no admin rights.
        Assert.False(AdminHelper.IsAdminRequired(file))
        Assert.False(AdminHelper.IsAdminRequired(file & ".missing"))
        ' Holding the file open with FileShare.Read refuses any other writer, so admin rights are
        ' now reported as required.
        Using lock As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.True(AdminHelper.IsAdminRequired(file))
            ' As root no prompt shows; as a user the prompt is answered No, which opens the file.
            If Not AdminHelper.IsRunAsAdmin() Then Answer("No")
            Using form = NewForm(file)
                Assert.Equal(3, form.ConnectionStrings.Rows.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub P13SizeAndPlaceAreKeptBetweenRuns()
        Dim file As String = ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample)
        ' The random Left makes the expected bounds differ between runs, so a match can only come
        ' from the bounds kept by the first window.
        Dim bounds As New Drawing.Rectangle(130 + New Random().Next(50), 90, 640, 420)
        Using form = NewForm(file)
            form.Bounds = bounds
            ' Closing stores the window's bounds, and the next window opens with them.
            form.Close()
        End Using
        Using form = NewForm(file)
            Assert.Equal(bounds, form.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub ParseClipboardTextSplitsLinesAndTabs()
        Dim columns As Integer = 0
        ' The input is "a", an empty field and "c", then CRLF, a bare LF, "d" and a bare CR.
        Dim lines = FormConnectionManager.ParseClipboardText("a" & vbTab & vbTab & "c" & vbCrLf & vbLf & "d" & vbCr, columns)
        ' columns receives the field count of the widest line, three here.
        Assert.Equal(3, columns)
        Assert.Equal({"a", "", "c"}, lines(0))
        Assert.Equal({"d"}, lines(1))
        ' The empty line between the CRLF and the LF is dropped, so two lines remain.
        Assert.Equal(2, lines.Count)
    End Sub

    <Fact>
    Public Sub GetTextForClipboardWritesSelectedRowsWithoutTheButtonColumnOrNewRow()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            form.TableConnections.ClearSelection()
            form.TableConnections.Rows(3).Selected = True
            ' The empty last row alone yields an empty string.
            Assert.Equal("", FormConnectionManager.GetTextForClipboard(form.TableConnections))
            form.TableConnections.Rows(0).Selected = True
            form.TableConnections.Rows(2).Selected = True
            Dim text As String = FormConnectionManager.GetTextForClipboard(form.TableConnections)
            Assert.Contains("True" & vbTab & "Main" & vbTab & "System.Data.SqlClient" & vbTab & "Server=a" & Environment.NewLine, text)
            Assert.Contains("False" & vbTab & "Old" & vbTab & "System.Data.SqlClient" & vbTab & "Server=c" & Environment.NewLine, text)
            ' Two selected rows give two lines, each holding the four data fields and not the
            ' button column.
            Assert.Equal(2, text.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length)
        End Using
    End Sub

    <Fact>
    Public Sub ProtectionBoxMapsProviderNamesAndIndexes()
        Using form = NewForm(ConnectionConfigurationTests.NewFile(ConnectionConfigurationTests.Sample))
            Dim box = form.ToolStripComboBoxProtection
            ' Setting both the current and the at-open name to a custom provider adds it as a
            ' fourth item and selects it.
            form.ProtectionProviderName = "MyProvider"
            form.ProtectionProviderNameAtOpen = "MyProvider"
            Assert.Equal(3, box.SelectedIndex)
            Assert.Equal("MyProvider", box.Items(3))
            ' Standard names select their fixed items and an empty name selects 0. The custom item
            ' is removed again, so three items remain.
            For Each pair In {Tuple.Create("DataProtectionConfigurationProvider", 2), Tuple.Create("UserDataProtectionConfigurationProvider", 1), Tuple.Create("", 0)}
                form.ProtectionProviderName = pair.Item1
                form.ProtectionProviderNameAtOpen = pair.Item1
                Assert.Equal(pair.Item2, box.SelectedIndex)
                Assert.Equal(3, box.Items.Count)
            Next
            ' This is the private shared GetProtectionProviderName, invoked through reflection
            ' with an index and the custom name.
            Dim getName = GetType(FormConnectionManager).GetMethod("GetProtectionProviderName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
            ' Index 0, and any index past 3, gives Nothing; index 3 returns the custom name passed
            ' in.
            Assert.Equal({Nothing, "UserDataProtectionConfigurationProvider", "DataProtectionConfigurationProvider", "Custom", Nothing},
                         Enumerable.Range(0, 5).Select(Function(i) CStr(getName.Invoke(Nothing, New Object() {i, "Custom"}))))
        End Using
    End Sub

End Class

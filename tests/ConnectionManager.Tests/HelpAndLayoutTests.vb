Imports System.Globalization
Imports System.Reflection

' L11 and P9: help files found by culture beside the program or named by /helpfile=, and the help
' commands reaching AppHelp.ShowHelp (Mono's help viewer does nothing, so the tests stop there).
' L9: the grid layout helpers of FormService on a shown form.
<Collection("Language and help")>
Public Class HelpAndLayoutTests

    ''' <summary>
    ''' Creates a fresh temporary folder with an empty help subfolder inside it.
    ''' </summary>
    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "help-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "help"))
        Return folder
    End Function

    ' What F1 raises on Windows; Mono sends no WM_HELP for the key.
    Private Shared Function PressF1(control As Control) As Boolean
        ' This raises HelpRequested through the protected OnHelpRequested, and Handled tells
        ' whether a handler took the request.
        Dim e As New HelpEventArgs(Drawing.Point.Empty)
        GetType(Control).GetMethod("OnHelpRequested", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, New Object() {e})
        Return e.Handled
    End Function

    <Fact>
    Public Sub HelpFileFoundByCulture()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "App-fr.chm"), "")
        ' The culture fr-CA finds the neutral-culture file App-fr.chm.
        Assert.Equal(folder & "\App-fr.chm", AppHelp.FindHelpFile(folder, "App.chm", New CultureInfo("fr-CA")))
    End Sub

    <Fact>
    Public Sub HelpFileSearchOrder()
        Dim folder As String = NewFolder()
        ' An empty folder or an empty name gives no help file.
        Assert.Null(AppHelp.FindHelpFile(folder, "App", New CultureInfo("de-DE")))
        Assert.Null(AppHelp.FindHelpFile(folder, "", Nothing))
        File.WriteAllText(Path.Combine(folder, "App.chm"), "")
        ' A name without an extension gets .chm, and with no culture file present the base file is
        ' used.
        Assert.Equal(folder & "\App.chm", AppHelp.FindHelpFile(folder, "App", New CultureInfo("de-DE")))
        File.WriteAllText(Path.Combine(folder, "App_en.chm"), "")
        ' With no culture given, the English file is chosen.
        Assert.Equal(folder & "\App_en.chm", AppHelp.FindHelpFile(folder, "App", Nothing))
        File.WriteAllText(Path.Combine(folder, "App_de.chm"), "")
        ' The file for the culture wins over the base file.
        Assert.Equal(folder & "\App_de.chm", AppHelp.FindHelpFile(folder, "App", New CultureInfo("de-DE")))
        ' Any file in the help folder wins over the base folder.
        File.WriteAllText(Path.Combine(folder, "help", "App.chm"), "")
        Assert.Equal(folder & "\help\App.chm", AppHelp.FindHelpFile(folder, "App", New CultureInfo("de-DE")))
    End Sub

    <Fact>
    Public Sub HelpCommandsUseTheHelpFileGivenByHelpfile()
        Dim file As String = Path.Combine(NewFolder(), "Manual.chm")
        IO.File.WriteAllText(file, "")
        ' HelpFile is set before Show, and once shown the window has passed it to AppHelp.
        Using form As New FormConnectionManager()
            form.HelpFile = file
            form.Show()
            Assert.Equal(file, AppHelp.HelpFile)
            ' The help menu command and F1 both go through AppHelp.ShowHelp. F1 is marked handled
            ' on each of the three windows tested.
            form.MenuItemHelpContents.PerformClick()
            Assert.True(PressF1(form))
        End Using
        Using wizard As New FormConnect()
            wizard.Show()
            wizard.ButtonHelp.PerformClick()
            Assert.True(PressF1(wizard))
        End Using
        Using form As New FormCreateSqlServerCeDatabase()
            form.Show()
            Assert.True(PressF1(form))
        End Using
    End Sub

    <Fact>
    Public Sub HelpFileBesideTheProgramByCulture()
        ' This is the folder of the program's assembly, taken from its code base URI.
        Dim folder As String = Path.GetDirectoryName(New Uri(GetType(AppHelp).Assembly.CodeBase).LocalPath)
        Dim ownHelp As String = Path.Combine(folder, "ConnectionManager-de.chm")
        Dim namedHelp As String = Path.Combine(folder, "help", "Manual_en.chm")
        Dim current As CultureInfo = CultureInfo.CurrentCulture
        Directory.CreateDirectory(Path.GetDirectoryName(namedHelp))
        File.WriteAllText(ownHelp, "")
        File.WriteAllText(namedHelp, "")
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            ' Nothing means no /helpfile= name, so the program's own name with the culture suffix
            ' is looked up.
            FormConnectionManager.LoadLanguage(Nothing)
            Assert.Equal(folder & "\ConnectionManager-de.chm", AppHelp.HelpFile)
            ' A /helpfile= name that is not a file is looked up beside the program.
            FormConnectionManager.LoadLanguage("Manual.chm")
            ' No German Manual file exists, so the English one in the help subfolder is taken even
            ' under de-DE.
            Assert.Equal(folder & "\help\Manual_en.chm", AppHelp.HelpFile)
            FormConnectionManager.LoadLanguage("Missing.chm")
            ' A name found nowhere leaves no help file, and ShowHelp is then called with none set.
            Assert.Null(AppHelp.HelpFile)
            AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1200")
        Finally
            ' The culture and the files are restored so that later tests see the original state.
            Threading.Thread.CurrentThread.CurrentCulture = current
            File.Delete(ownHelp)
            File.Delete(namedHelp)
        End Try
    End Sub

    ' L9: grids of mixed values aligned, and forms sized to their grids. A column's MinimumWidth
    ' widens it past its cells.
    Private Shared Function NewGridForm(rows As Integer, nameWidth As Integer) As Form
        Dim table As New DataTable()
        table.Columns.Add("Name", GetType(String))
        table.Columns.Add("Count", GetType(Integer))
        table.Columns.Add("Price", GetType(Double))
        table.Columns.Add("Rate", GetType(Double))
        For index As Integer = 1 To rows
            ' Rows hold Name text, an Integer Count, and two Doubles: Price with a .25 part and
            ' Rate with a .5 part.
            table.Rows.Add("Row number " & index, index, index + 0.25, index + 0.5)
        Next
        Dim form As New Form With {.Width = 300, .Height = 200, .Left = 10, .Top = 10, .StartPosition = FormStartPosition.Manual}
        ' With no new row, only data rows are measured.
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .DataSource = table, .AllowUserToAddRows = False}
        form.Controls.Add(grid)
        form.Show()
        ' MinimumWidth is set after Show, once the grid has created its columns from the bound
        ' table.
        grid.Columns("Name").MinimumWidth = nameWidth
        Return form
    End Function

    Private Shared Function PreferredWidth(column As DataGridViewColumn) As Integer
        ' As a side effect, the column is resized to fit all its cells, and that width is
        ' returned.
        column.DataGridView.AutoResizeColumn(column.Index, DataGridViewAutoSizeColumnMode.AllCells)
        Return column.Width
    End Function

    <Fact>
    Public Sub GridAlignedAndFormSizedToIt()
        Using form As Form = NewGridForm(3, 120)
            Dim grid As DataGridView = CType(form.Controls(0), DataGridView)
            ' The expected width is the form's width outside the grid plus every column at its
            ' fitting width.
            Dim expected As Integer = form.Width - grid.Width + grid.Columns.Cast(Of DataGridViewColumn)().Sum(Function(c) PreferredWidth(c))
            FormService.SetDataGridViewAlignment(grid)
            FormService.ResizeFormAndDataGridViewColumns(form, grid)
            Assert.Equal(DataGridViewContentAlignment.NotSet, grid.Columns("Name").DefaultCellStyle.Alignment)
            Assert.Equal(DataGridViewContentAlignment.MiddleRight, grid.Columns("Count").DefaultCellStyle.Alignment)
            Assert.Equal(DataGridViewContentAlignment.MiddleRight, grid.Columns("Price").DefaultCellStyle.Alignment)
            ' Price values such as 1.25 get the f2 format, while Rate values such as 1.5 get none.
            Assert.Equal("f2", grid.Columns("Price").DefaultCellStyle.Format)
            Assert.Equal("", grid.Columns("Rate").DefaultCellStyle.Format)
            Assert.Equal(expected, form.Width)
            ' Name is the text column, held at 120 by its MinimumWidth, and it fills; Count keeps
            ' AllCells.
            Assert.Equal(DataGridViewAutoSizeColumnMode.Fill, grid.Columns("Name").AutoSizeMode)
            Assert.Equal(DataGridViewAutoSizeColumnMode.AllCells, grid.Columns("Count").AutoSizeMode)
        End Using
    End Sub

    <Fact>
    Public Sub GridSizingRules()
        Dim area As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
        ' Too wide for the screen: the form is kept 100 px inside it and wide columns fill.
        Using form As Form = NewGridForm(3, area.Width)
            Dim grid As DataGridView = CType(form.Controls(0), DataGridView)
            FormService.ResizeFormAndDataGridViewColumns(form, grid)
            Assert.Equal(area.Width - 100, form.Width)
            Assert.Equal(DataGridViewAutoSizeColumnMode.Fill, grid.Columns("Name").AutoSizeMode)
            ' Count fills only when its fitting width is at least 150.
            Assert.Equal(PreferredWidth(grid.Columns("Count")) >= 150, grid.Columns("Count").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill)
        End Using
        ' Growing to the grid never shrinks the form, and a form wider than the screen is fitted.
        Using form As Form = NewGridForm(40, 20)
            Dim grid As DataGridView = CType(form.Controls(0), DataGridView)
            ' The form is sized for 10 of the 40 rows, and the check shows its starting size of
            ' 300 by 200 was not reduced.
            FormService.ResizeFormByDataGridView(form, grid, 10)
            Assert.True(form.Width >= 300 AndAlso form.Height >= 200)
            grid.Columns("Name").MinimumWidth = area.Width
            FormService.ResizeFormByDataGridView(form, grid)
            ' A grid wider than the work area leaves 100 pixels on each side of the form.
            Assert.Equal(area.Width - 200, form.Width)
            Assert.Equal(area.Left + 100, form.Left)
        End Using
        ' An empty grid is left as it is, and DBNull in all three rows looked at is right-aligned.
        Using form As Form = NewGridForm(0, 20)
            Dim grid As DataGridView = CType(form.Controls(0), DataGridView)
            ' With no rows there are no values to judge, so Count keeps NotSet.
            FormService.SetDataGridViewAlignment(grid)
            Assert.Equal(DataGridViewContentAlignment.NotSet, grid.Columns("Count").DefaultCellStyle.Alignment)
        End Using
        Using form As Form = NewGridForm(3, 20)
            Dim grid As DataGridView = CType(form.Controls(0), DataGridView)
            For Each row As DataRow In CType(grid.DataSource, DataTable).Rows
                row("Price") = DBNull.Value
            Next
            FormService.SetDataGridViewAlignment(grid)
            ' A Double column whose looked-at values are all DBNull is still right-aligned.
            Assert.Equal(DataGridViewContentAlignment.MiddleRight, grid.Columns("Price").DefaultCellStyle.Alignment)
        End Using
    End Sub

    <Fact>
    Public Sub FormGrowsToShowEveryColumn()
        Using form As Form = NewGridForm(20, 5)
            Dim grid As DataGridView = CType(form.Controls(0), DataGridView)
            form.Width = 150
            ' Starting from 150 wide, the form grows until every column shows, with room for 8
            ' rows.
            FormService.ResizeFormByDataGridView(form, grid, 8)
            Application.DoEvents()
            Assert.Equal(grid.ColumnCount, grid.DisplayedColumnCount(False))
            Assert.Equal(8, grid.DisplayedRowCount(False))
        End Using
    End Sub

    <Fact>
    Public Sub ReadOnlyCheckBoxDrawnOnlyWithVisualStyles()
        Using form As Form = NewGridForm(1, 20)
            Dim grid As DataGridView = CType(form.Controls(0), DataGridView)
            Dim handled As New List(Of Boolean)
            Dim styles As Boolean
            ' Only the Count cell of row 0 is drawn by the helper, and whether it set Handled is
            ' recorded on each paint.
            AddHandler grid.CellPainting, Sub(sender, e)
                                              If e.RowIndex = 0 AndAlso e.ColumnIndex = 1 Then
                                                  FormService.DrawReadOnlyCheckBox(e, styles, True)
                                                  handled.Add(e.Handled)
                                              End If
                                          End Sub
            ' The loop reuses the captured styles variable, so each Refresh paints with that
            ' round's value.
            For Each styles In {True, False}
                grid.Refresh()
            Next
            ' With visual styles the cell is drawn and marked handled; without them it is left to
            ' the grid.
            Assert.Equal({True, False}, handled.Distinct())
        End Using
    End Sub

End Class

' Shared helpers that lay out a Windows Forms form around a DataGridView: they right-align numeric
' columns, size the form to its grid, and draw read-only check boxes. The sizing methods measure a
' column by auto-resizing it to its cells (PreferredWidth) and add those widths into a whole-grid
' size (PreferredSize). They then grow or set the form from those numbers, clamp it to the primary
' screen's working area with FitToScreen, and finally call CenterIfNotVisible. Measuring changes
' column widths as a side effect, so the grid is already resized by the time the form is.
Imports System
Imports System.Windows.Forms

Public NotInheritable Class FormService
    Private Sub New()
    End Sub

    Public Shared Sub SetDataGridViewAlignment(ByVal table As DataGridView)
        If table Is Nothing Then Return

        ' Type detection looks at no more than the first three rows: a 2-row grid samples 2 rows,
        ' and a 50-row grid samples 3.
        Dim rowsForType As Integer = If(table.Rows.Count > 3, 3, table.Rows.Count)
        ' Counting decimals samples up to ten rows.
        Dim rowsForDecimals As Integer = If(table.Rows.Count > 10, 10, table.Rows.Count)

        ' An empty grid leaves every column unchanged.
        If rowsForType = 0 Then Return

        For Each column As DataGridViewColumn In table.Columns

            If TypeOf column Is DataGridViewTextBoxColumn Then

                Dim value As Object = Nothing
                Dim index As Integer
                ' The loop stops at the first sampled cell that is neither Nothing nor DBNull; if
                ' it finds none, value keeps the last sampled cell.
                For index = 0 To rowsForType - 1
                    value = table.Rows(index).Cells(column.Name).Value
                    If value IsNot Nothing AndAlso Not TypeOf value Is DBNull Then Exit For
                Next

                ' A column is skipped only when its last sampled value is Nothing; a DBNull value
                ' goes on to the Select.
                If value Is Nothing Then Continue For

                ' The match is on the full type name. Text, characters, dates and booleans keep
                ' the default alignment, Double is right-aligned and its decimals are checked, and
                ' any other type, such as Integer or Decimal, is only right-aligned.
                Select Case value.GetType().ToString()
                    Case "System.String", "System.Char"
                        ' Keep default alignment

                    Case "System.DateTime"
                        ' Keep default alignment

                    Case "System.Boolean"
                        ' Keep default alignment

                    Case "System.Double"
                        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        Dim maxDecimals As Integer = 0
                        For index = 0 To rowsForDecimals - 1
                            value = table.Rows(index).Cells(column.Name).Value
                            If value IsNot Nothing Then
                                ' Invariant culture makes the decimal separator always '.', so
                                ' 12.5 becomes "12.5": the dot is at 2, the length is 4, and the
                                ' decimals are 4 - 2 - 1 = 1.
                                Dim text As String = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
                                If text.IndexOf("."c) > 0 Then
                                    If maxDecimals < text.Length - text.IndexOf("."c) - 1 Then maxDecimals = text.Length - text.IndexOf("."c) - 1
                                End If
                            End If
                        Next
                        ' "f2" applies only when the longest fraction in the sample is exactly two
                        ' digits. With 1.25 and 3.1 the maximum is 2, so 3.1 shows as "3.10"; if
                        ' any sampled value has three digits, no format is set.
                        If maxDecimals = 2 Then column.DefaultCellStyle.Format = "f2"

                    Case Else
                        column.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End Select
            End If

        Next
    End Sub

    Public Shared Sub ResizeFormAndDataGridViewColumns(ByVal form As Form, ByVal table As DataGridView)
        If form Is Nothing OrElse table Is Nothing Then Return
        table.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells

        ' The width starts as the form's space outside the grid, and each column's measured width
        ' is added to it. A form of 800 with a grid of 760 starts at 40.
        Dim requiredWidth As Integer = form.Width - table.Width
        Dim maxWidth As Integer = 0
        Dim maxCol As Integer = 0

        For i As Integer = 0 To table.ColumnCount - 1
            table.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
            Dim width As Integer = PreferredWidth(table.Columns(i))
            ' The widest column is remembered, and on a tie the earlier one wins; it later takes
            ' any spare width.
            If width > maxWidth Then
                maxWidth = width
                maxCol = i
            End If
            requiredWidth += width
        Next

        Dim workingArea As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' The height is the form's space outside the grid plus the grid's measured height, and it
        ' is capped at 100 px less than the working area.
        Dim requiredHeight As Integer = form.Height - table.Height + PreferredSize(table).Height

        If requiredHeight < workingArea.Height - 100 Then
            form.Height = requiredHeight
        Else
            form.Height = workingArea.Height - 100
        End If

        If requiredWidth < workingArea.Width - 100 Then
            form.Width = requiredWidth
            ' The form fits, so the widest column is set to Fill to take up any space left after
            ' autosizing.
            table.Columns(maxCol).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Else
            form.Width = workingArea.Width - 100

            Dim expand As Boolean = False
            For i As Integer = 0 To table.ColumnCount - 1
                Dim w As Integer = PreferredWidth(table.Columns(i))
                ' When the form is too wide, each column that measures at least 150 px shares the
                ' space; if none does, the widest column fills instead.
                If w >= 150 Then
                    table.Columns(i).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    expand = True
                End If
            Next
            If Not expand Then table.Columns(maxCol).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

        End If
        CenterIfNotVisible(form)
    End Sub

    ''' <summary>
    ''' maxRows 0 means no row limit, because the limit applies only when maxRows &gt; 0.
    ''' </summary>
    Public Shared Sub ResizeFormByDataGridView(ByVal form As Form, ByVal table As DataGridView)
        ResizeFormByDataGridView(form, table, 0)
    End Sub

    Public Shared Sub ResizeFormByDataGridView(ByVal form As Form, ByVal table As DataGridView, ByVal maxRows As Integer)
        If form Is Nothing OrElse table Is Nothing Then Return

        Dim newHeight As Integer = PreferredSize(table).Height
        Dim newWidth As Integer = 5
        If maxRows > 0 AndAlso table.RowCount > maxRows Then
            ' Rows beyond maxRows are taken off the measured height using the first row's height
            ' plus divider. For example, 30 rows, maxRows 10 and 22 px rows remove 20 * 22 = 440
            ' px.
            newHeight -= (table.RowCount - maxRows) * (table.Rows(0).Height + table.Rows(0).DividerHeight)
            newWidth += 15
        End If

        ' The form only grows here: a grid that is already tall enough leaves the height
        ' unchanged.
        If newHeight > table.Height Then form.Height += newHeight - table.Height

        For Each column As DataGridViewColumn In table.Columns
            If column.Visible Then
                Dim iWidth As Integer = PreferredWidth(column)
                ' A column is counted at no less than its MinimumWidth.
                If iWidth < column.MinimumWidth Then iWidth = column.MinimumWidth
                newWidth += iWidth
            End If
        Next

        Dim preferred As Size = PreferredSize(table)
        ' If the summed width falls between the current grid width and the full measured size, the
        ' full size is used, since it also counts the border, row headers and scroll bar.
        If newWidth < preferred.Width AndAlso newWidth > table.Width Then newWidth = preferred.Width
        If newWidth > table.Width Then form.Width += newWidth - table.Width

        table.AutoResizeColumns()

        ' The form is clamped to the screen before centering, so centering uses the final size.
        FitToScreen(form)
        CenterIfNotVisible(form)
    End Sub

    ' Mono's GetPreferredWidth returns 5 for every column; its AutoResizeColumn measures the cells.
    Private Shared Function PreferredWidth(ByVal column As DataGridViewColumn) As Integer
        column.DataGridView.AutoResizeColumn(column.Index, DataGridViewAutoSizeColumnMode.AllCells)
        Return column.Width
    End Function

    ' Mono's grid keeps its default PreferredSize, so it is added up from the bands it measures,
    ' with room for the scroll bars as the grid's ScrollBars allow them.
    Private Shared Function PreferredSize(ByVal table As DataGridView) As Size
        ' A visible border counts 2 px on each axis. A bordered grid with vertical scrolling, no
        ' row headers and visible columns of 100 and 80 is 2 + scroll-bar width + 180 wide; the
        ' column measuring also resizes those columns.
        Dim border As Integer = If(table.BorderStyle = BorderStyle.None, 0, 2)
        Return New Size(border + If(table.ScrollBars And ScrollBars.Vertical, SystemInformation.VerticalScrollBarWidth, 0) + If(table.RowHeadersVisible, table.RowHeadersWidth, 0) + table.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).Sum(Function(c) PreferredWidth(c)), _
                        border + If(table.ScrollBars And ScrollBars.Horizontal, SystemInformation.HorizontalScrollBarHeight, 0) + If(table.ColumnHeadersVisible, table.ColumnHeadersHeight, 0) + table.Rows.GetRowsHeight(DataGridViewElementStates.Visible))
    End Function

    Friend Shared Sub FitToScreen(ByVal form As Form)
        ' Each axis is changed only when it overflows. Height leaves a 100 px margin split 50
        ' above and 50 below, and width leaves 200 px split 100 on each side.
        If form.Height > Screen.PrimaryScreen.WorkingArea.Height - 100 Then
            form.Height = Screen.PrimaryScreen.WorkingArea.Height - 100
            form.Top = Screen.PrimaryScreen.WorkingArea.Top + 50
        End If
        If form.Width > Screen.PrimaryScreen.WorkingArea.Width - 200 Then
            form.Width = Screen.PrimaryScreen.WorkingArea.Width - 200
            form.Left = Screen.PrimaryScreen.WorkingArea.Left + 100
        End If
    End Sub

    Friend Shared Sub CenterIfNotVisible(ByVal form As Form)
        Dim r As Rectangle = Screen.PrimaryScreen.WorkingArea

        ' An axis is centered only when the form runs past the bottom or right edge and is smaller
        ' than the area. An area of height 1000 at top 0 with a form of 600 gives top 200.
        If form.Bottom > r.Bottom AndAlso form.Height < r.Height Then form.Top = r.Top + (r.Height - form.Height) \ 2
        If form.Right > r.Right AndAlso form.Width < r.Width Then form.Left = r.Left + (r.Width - form.Width) \ 2
    End Sub

    Public Shared Sub DrawReadOnlyCheckBox(ByVal e As DataGridViewCellPaintingEventArgs, ByVal renderWithVisualStyles As Boolean, ByVal checked As Boolean)
        If e Is Nothing Then Return
        ' Without visual styles nothing is drawn and Handled stays false, so the grid paints the
        ' cell itself. With them, a disabled-state box is drawn inset 5,4 px, and Handled stops
        ' default painting.
        If renderWithVisualStyles Then
            e.PaintBackground(e.ClipBounds, True)
            Dim pt As New Point(e.CellBounds.X + 5, e.CellBounds.Y + 4)
            If checked Then
                CheckBoxRenderer.DrawCheckBox(e.Graphics, pt, System.Windows.Forms.VisualStyles.CheckBoxState.CheckedDisabled)
            Else
                CheckBoxRenderer.DrawCheckBox(e.Graphics, pt, System.Windows.Forms.VisualStyles.CheckBoxState.UncheckedDisabled)
            End If
            e.Handled = True
        End If
    End Sub

End Class

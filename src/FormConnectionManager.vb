' A Windows Forms editor that loads the connection strings of a configuration file into a
' DataTable, shows them in a bound grid and writes them back, optionally under a protection
' provider. On load the form reads the command line, opens the file (offering a restart with admin
' rights when needed), binds the grid, then loads help and localized texts. The File commands then
' go through ConfirmFileClose, OpenFile and SaveFile. The DoNotShowConnectionWizard flag is shared
' state: grid handlers check it so that rows added by code do not open the connection dialog or
' get cleaned up. Several handlers work around Mono's DataGridView by rebinding the grid, adding
' rows through the CurrencyManager and deferring cleanup with BeginInvoke.
Imports System.IO
Imports System.Globalization
Imports System.ComponentModel
Imports System.Reflection


Public Class FormConnectionManager

    ''' <summary>
    ''' Set by the /runas switch. OpenFile skips the admin prompt when it is True, so an instance
    ''' restarted with that switch does not ask again.
    ''' </summary>
    Private Property RequestRunAsAdmin As Boolean

    ''' <summary>
    ''' Caption captured once on Load, including the bitness suffix. It must be set before
    ''' ReadCommandLineArgs assigns FileName, because the FileName setter builds the caption from
    ''' it; message boxes also use it as their title.
    ''' </summary>
    Private InitialText As String

    Private _FileName As String
    ''' <summary>
    ''' Setting the name also updates the caption and status bar. For example, "C:\app\web.config"
    ''' gives the caption "&lt;InitialText&gt; - web.config" with the full path in the status bar,
    ''' while Nothing or an empty string restores the plain caption and clears the bar.
    ''' </summary>
    Friend Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value

            If String.IsNullOrEmpty(_FileName) Then
                Me.Text = InitialText
                Me.ToolStripStatusLabel1.Text = Nothing
            Else
                Me.Text = InitialText & " - " & Path.GetFileName(_FileName)
                Me.ToolStripStatusLabel1.Text = _FileName
            End If
        End Set
    End Property

    ''' <summary>
    ''' Path taken from the /helpfile= switch and passed to LoadLanguage; it stays Nothing when the
    ''' switch is absent.
    ''' </summary>
    Friend Property HelpFile As String

    ''' <summary>
    ''' Backed by _ConnectionStrings, which is created in Load. It is Nothing before then, a case
    ''' ConfirmFileClose checks for.
    ''' </summary>
    Public ReadOnly Property ConnectionStrings() As DataTable

    ''' <summary>
    ''' Provider name in effect when the file was last opened. Setting it rebuilds the protection
    ''' combo box, and SaveFile uses it as the name behind the custom fourth item.
    ''' </summary>
    Friend Property ProtectionProviderNameAtOpen As String
        Get
            Return _ProtectionProviderNameAtOpen
        End Get
        Set(ByVal value As String)
            _ProtectionProviderNameAtOpen = value
            UpdateProtectionProviderControl()
        End Set
    End Property
    Private _ProtectionProviderNameAtOpen As String

    ''' <summary>
    ''' Passed to OpenConfiguration and copied into ProtectionProviderNameAtOpen after it. SaveFile
    ''' sets it to the provider the file was last saved with.
    ''' </summary>
    Friend Property ProtectionProviderName As String
    ''' <summary>
    ''' While True, CellEnter and RowLeave ignore new rows. Code that adds or commits rows itself
    ''' sets it for the duration and then resets or restores it.
    ''' </summary>
    Private DoNotShowConnectionWizard As Boolean = False

    ''' <summary>
    ''' Skips argv(0), the executable path. Values starting with "-", or with "/" when no such file
    ''' exists, are switches; everything else is a file name, and only the first file name is used.
    ''' </summary>
    Private Sub ReadCommandLineArgs()
        Dim argv = Environment.GetCommandLineArgs()
        Dim switches As New List(Of String)
        Dim args As New List(Of String)

        ' Split command line values into switches and file names
        For index As Integer = 1 To argv.Length - 1
            ' One-character arguments always count as file names, so a lone "-" or "/" never
            ' reaches the switch parsing, where Substring(1) would yield an empty name.
            If argv(index).Length = 1 Then
            args.Add(argv(index))
            Continue For
            End If

            ' An existing file is a file name even when its path starts with "/", as on Linux.
            If Not File.Exists(argv(index)) AndAlso argv(index).StartsWith("/", StringComparison.Ordinal) OrElse _
                argv(index).StartsWith("-", StringComparison.Ordinal) Then
                ' AndAlso binds tighter than OrElse, so a value starting with "-" is a switch even
                ' when such a file exists; only "/" values are checked against the disk.
                switches.Add(argv(index))
            Else
                args.Add(argv(index))
            End If
        Next

        If args.Count > 0 Then
            FileName = args(0)
        End If

        For Each sw As String In switches
            ' The first character is dropped and the rest upper-cased, so "/runas", "-RunAs" and
            ' "/RUNAS" all match.
            Select Case sw.Substring(1).ToUpperInvariant()
                Case "RUNAS"
                    RequestRunAsAdmin = True

                Case Else
                    ' "/helpfile=" is 10 characters, so Substring(10) is the path after the equals
                    ' sign. The length check skips an empty value, and only the "/" form is
                    ' recognized for this switch.
                    If sw.StartsWith("/helpfile=", StringComparison.OrdinalIgnoreCase) AndAlso sw.Length > 10 Then
                        HelpFile = sw.Substring(10)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The order matters here. The table is created before OpenFile fills it, the command line is
    ''' read before OpenFile uses FileName, and if OpenFile returns False because the app is
    ''' restarting as admin, binding and localization are skipped.
    ''' </summary>
    Private Sub FormConnectionManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' For example, a caption "Connection Manager" in a 64-bit process becomes "Connection
        ' Manager x64".
        Me.Text = Me.Text & " " & If(Environment.Is64BitProcess, "x64", "x86")

        InitialText = Me.Text
        ConnectionConfiguration.AppTitle = InitialText

        ToolStrip1.Renderer = New CustomToolStripProfessionalRenderer
        Me.ToolStripStatusLabel1.Text = Nothing

        ' Starts on the first item, meaning no protection. UpdateProtectionProviderControl
        ' reselects it once OpenFile records the file's provider.
        ToolStripComboBoxProtection.SelectedIndex = 0

        _ConnectionStrings = New DataTable("ConnectionStrings")
        ' The invariant culture keeps sorting and comparisons in the table independent of the
        ' user's locale.
        _ConnectionStrings.Locale = CultureInfo.InvariantCulture
        ' Attached here because the table is built in code rather than by the designer; see
        ' ConnectionStrings_ColumnChanging.
        AddHandler _ConnectionStrings.ColumnChanging, AddressOf ConnectionStrings_ColumnChanging

        ' The grid keeps its designer columns, which map to table columns through their
        ' DataPropertyName, instead of generating its own.
        TableConnections.AutoGenerateColumns = False

        ReadCommandLineArgs()

        If Not OpenFile() Then
            Return
        End If

        ' Binding happens only after OpenFile has filled the table. OpenFile itself briefly sets
        ' the DataSource to Nothing and restores whatever was there before, which is Nothing on
        ' the first open.
        TableConnections.DataSource = ConnectionStrings

        For Each col As DataGridViewColumn In TableConnections.Columns
            TableConnections.AutoResizeColumn(col.Index, DataGridViewAutoSizeColumnMode.AllCells)
        Next

        Try
            ' Gives the change column a smaller font. If the font cannot be created, the
            ' ArgumentException is ignored and the default cell font stays.
            ColumnChange.DefaultCellStyle.Font = New Font("Microsoft Sans Serif", 6.75!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
        Catch ex As ArgumentException
        End Try
        ColumnChange.Width = 25

        If Not String.IsNullOrEmpty(FileName) Then
            OpenFileDialog1.InitialDirectory = Path.GetDirectoryName(FileName)
            SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(FileName)
        End If

        ' Help and language files are loaded after the file is open. LocalizationManager.Load(Me)
        ' then translates the form's controls.
        LoadLanguage(HelpFile)

        LocalizationManager.Load(Me)

        ' Combo box items are plain strings rather than controls, so each one, including any
        ' custom provider name already added as a fourth item, is translated through GetString
        ' separately.
        For itemIndex As Integer = 0 To ToolStripComboBoxProtection.Items.Count - 1
            ToolStripComboBoxProtection.Items(itemIndex) = LocalizationManager.GetString(CStr(ToolStripComboBoxProtection.Items(itemIndex)))
        Next

        UpdateControls()
        ' Restores the saved window state only after the controls are set up;
        ' TableConnections.Select gives the grid the initial focus.
        FormSettings.LoadFormState(Me)
        TableConnections.Select()
    End Sub

    ''' <summary>
    ''' Reads "appCulture" from the app settings. A missing, empty or unknown culture name falls
    ''' back to CultureInfo.CurrentCulture instead of failing.
    ''' </summary>
    Friend Shared Function GetAppCulture() As CultureInfo
        Dim culture As String = ConfigurationHelper.GetAppSettingsString("appCulture", Nothing)
        If String.IsNullOrEmpty(culture) Then
            Return CultureInfo.CurrentCulture
        Else
            Try
                Return CultureInfo.GetCultureInfo(culture)
            Catch ex As CultureNotFoundException
                Return CultureInfo.CurrentCulture
            End Try
        End If
    End Function

    ''' <summary>
    ''' Resolves the help file in three ways. With no name, the assembly's own base name is looked
    ''' up in its directory. An existing path is used as is. Any other name loses a ".chm" extension
    ''' and is treated as a base name for AppHelp.Load with the culture. Language files always come
    ''' from the Languages subfolder with the "gConnectionManager-" prefix.
    ''' </summary>
    Friend Shared Sub LoadLanguage(ByVal helpFile As String)
        Dim culture As CultureInfo = GetAppCulture()
        ' CodeBase is a file URI; LocalPath turns it into a normal path from which the directory
        ' is taken.
        Dim location As New Uri(Assembly.GetExecutingAssembly().CodeBase)
        Dim assemblyDirectory As String = Path.GetDirectoryName(location.LocalPath)

        If String.IsNullOrEmpty(helpFile) Then
            helpFile = Path.GetFileNameWithoutExtension(location.LocalPath)
            AppHelp.Load(assemblyDirectory, helpFile, culture)
        ElseIf File.Exists(helpFile) Then
            AppHelp.HelpFile = helpFile
        Else
            If helpFile.EndsWith(".chm", StringComparison.OrdinalIgnoreCase) Then
                ' For example, "manual.chm" becomes "manual", which AppHelp.Load then resolves per
                ' culture in the assembly directory.
                helpFile = helpFile.Substring(0, helpFile.Length - 4)
            End If
            AppHelp.Load(assemblyDirectory, helpFile, culture)
        End If

        LocalizationManager.Path = assemblyDirectory & "\Languages"
        LocalizationManager.Load("gConnectionManager-", culture)
    End Sub

    Private Sub FormConnectionManager_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Closing is cancelled when the user chooses Cancel, or chooses Yes and the save leaves
        ' changes behind.
        If Not ConfirmFileClose() Then
            e.Cancel = True
            Return
        End If

        ' The grid is unbound when Load stopped early for an admin restart, so there is no edit to
        ' cancel and no state to save.
        If TableConnections.DataSource Is Nothing Then
            Return
        End If

        Dim manager As CurrencyManager = DirectCast(TableConnections.BindingContext(TableConnections.DataSource), CurrencyManager)
        ' Discards a half-typed cell or row before the window state is saved.
        manager.CancelCurrentEdit()

        FormSettings.SaveFormState(Me)
    End Sub

    Private Sub UpdateControls()
        Me.MenuItemFileReopen.Enabled = Not String.IsNullOrEmpty(FileName)
        ' Cut works on whole selected rows or on text in an open cell editor; the toolbar button
        ' mirrors the menu item.
        Me.MenuItemEditCut.Enabled = TableConnections.SelectedRows.Count > 0 OrElse _
            (TableConnections.IsCurrentCellInEditMode AndAlso TableConnections.EditingControl IsNot Nothing)

        Me.ButtonEditCut.Enabled = Me.MenuItemEditCut.Enabled
    End Sub
    ''' <summary>
    ''' The combo box holds three fixed items (none, user, machine) plus an optional fourth that
    ''' shows a custom provider read from the file. That fourth item is added or replaced when such
    ''' a provider was opened and removed otherwise, and then the current provider is selected.
    ''' </summary>
    Private Sub UpdateProtectionProviderControl()
        If GetProtectionProviderIndex(ProtectionProviderNameAtOpen) = 3 Then
            ' Open Custom provider as UnknownEncryptionProvider (<processor name>)
            If ToolStripComboBoxProtection.Items.Count = 3 Then ' No Custom provider item
                ToolStripComboBoxProtection.Items.Add(ProtectionProviderNameAtOpen)
            Else ' Custom provider is previously opened
                ToolStripComboBoxProtection.Items(3) = ProtectionProviderNameAtOpen
            End If
        Else
            ' Custom provider is closed
            If ToolStripComboBoxProtection.Items.Count = 4 Then
                ToolStripComboBoxProtection.Items.RemoveAt(3)
            End If
        End If

        ToolStripComboBoxProtection.SelectedIndex = GetProtectionProviderIndex(ProtectionProviderName)
    End Sub

    ''' <summary>
    ''' The inverse of GetProtectionProviderIndex. Index 3 returns the given custom name, while 0,
    ''' -1 (no selection) and any other value give Nothing, meaning no protection.
    ''' </summary>
    Private Shared Function GetProtectionProviderName(index As Integer, customProvider As String) As String
        Select Case index
            Case 0
                Return Nothing
            Case 1
                Return "UserDataProtectionConfigurationProvider"
            Case 2
                Return "DataProtectionConfigurationProvider"
            Case 3
                Return customProvider
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The comparison is ordinal and case-sensitive, and any other non-empty name is custom. For
    ''' example, "RsaProtectedConfigurationProvider" maps to 3.
    ''' </summary>
    Private Shared Function GetProtectionProviderIndex(providerName As String) As Integer
        If String.IsNullOrEmpty(providerName) Then
            Return 0
        ElseIf String.Equals(providerName, "UserDataProtectionConfigurationProvider") Then
            Return 1
        ElseIf String.Equals(providerName, "DataProtectionConfigurationProvider") Then
            Return 2
        Else
            Return 3
        End If
    End Function

    Private Function OpenFile() As Boolean
        Dim isRunAsAdmin = AdminHelper.IsRunAsAdmin()
        Dim isAdminRequired = AdminHelper.IsAdminRequired(FileName)

        ' The user is asked only when the file needs admin rights, the process lacks them and
        ' /runas was not given. Yes restarts the app, exits and returns False. No, or a failed
        ' restart, falls through and opens the file anyway.
        If isAdminRequired AndAlso Not isRunAsAdmin AndAlso Not RequestRunAsAdmin Then
            If MsgBox(LocalizationManager.GetString("Administrator privileges are required to edit this configuration file.\r\nWould you like to restart the app with the admin privileges?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, InitialText) <> MsgBoxResult.No Then
                ' Quoting keeps a path with spaces as one argument. The /runas switch sets
                ' RequestRunAsAdmin in the new process, so it does not prompt again.
                If AdminHelper.RestartAsAdmin("""" & FileName & """ /runas") Then
                    Application.Exit()
                    Return False
                End If
            End If
        End If

        ' Mono's grid loses rows when its bound table is refilled, so it is bound again after.
        Dim source As Object = TableConnections.DataSource
        TableConnections.DataSource = Nothing
        ConnectionConfiguration.OpenConfiguration(FileName, ConnectionStrings, ProtectionProviderName)
        TableConnections.DataSource = source

        ' Setting this property also rebuilds and reselects the protection combo box for the file
        ' just read.
        Me.ProtectionProviderNameAtOpen = ProtectionProviderName
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the caller may discard the current rows. That happens when the table does
    ''' not exist yet, has no changes, throws a DataException while listing them, or the user
    ''' answers No. It returns False on Cancel, and on Yes it returns True only if the save left no
    ''' changes.
    ''' </summary>
    Private Function ConfirmFileClose() As Boolean
        Try
            If ConnectionStrings Is Nothing OrElse ConnectionStrings.GetChanges Is Nothing Then
                ' The file is closing at startup or 
                ' No changes to confirm
                Return True
            End If
        Catch ex As DataException
            Return True
        End Try

        Select Case MsgBox(LocalizationManager.GetString("Do you want to save the changes?"), MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, Me.InitialText)
            Case MsgBoxResult.Cancel
                Return False
            Case MsgBoxResult.Yes
                ' Saves as File > Save does, asking for a name when there is none. A save that
                ' failed or was cancelled leaves changes, and the file stays open.
                MenuItemFileSave_Click(Me, EventArgs.Empty)
                Return ConnectionStrings.GetChanges Is Nothing
        End Select

        Return True
    End Function

    ''' <summary>
    ''' First commits any pending grid edit so the table holds what is on screen. It then maps the
    ''' combo selection to a provider name, saves, and rebinds the grid.
    ''' </summary>
    Private Sub SaveFile()
        Try
            ' Commit any changes in cells to the data source.
            Dim manager As CurrencyManager = DirectCast(TableConnections.BindingContext(TableConnections.DataSource), CurrencyManager)
            manager.EndCurrentEdit()
        Catch ex As Exception
            ' The control may be not yet changed
        End Try

        ' Index 3 maps back to the provider name read at open, so a custom provider is kept only
        ' while its item is still selected.
        Dim providerName As String = GetProtectionProviderName(ToolStripComboBoxProtection.SelectedIndex, ProtectionProviderNameAtOpen)
        ' The save reloads the table, so the grid is bound again after it as in OpenFile.
        TableConnections.DataSource = Nothing
        ConnectionConfiguration.SaveConfiguration(FileName, ConnectionStrings, providerName)
        TableConnections.DataSource = ConnectionStrings
        ' Recorded so that the next open or control update selects the provider the file was saved
        ' with.
        Me.ProtectionProviderName = providerName
    End Sub


    ''' <summary>
    ''' Prefills the dialog from the row's current provider and connection string. After OK, it
    ''' writes the results back, enables the row and gives it a generated name if it has none.
    ''' Cancel leaves the row untouched and returns False.
    ''' </summary>
    Private Function RunChangeConnectionForm(ByVal rowIndex As Integer) As Boolean
        Dim providerName = GetCellStringValue(TableConnections.Rows(rowIndex).Cells(ColumnProviderName.Index).Value)
        Dim connectionString = GetCellStringValue(TableConnections.Rows(rowIndex).Cells(ColumnConnectionString.Index).Value)

        ' Taken before the cells are written, so that afterwards the code can tell whether the row
        ' is still the uncommitted new row.
        Dim view As DataRowView = TryCast(TableConnections.Rows(rowIndex).DataBoundItem, DataRowView)
        If Not RunChangeConnectionForm(providerName, connectionString) Then
            Return False
        End If

        TableConnections.Rows(rowIndex).Cells(ColumnProviderName.Index).Value = providerName
        TableConnections.Rows(rowIndex).Cells(ColumnConnectionString.Index).Value = connectionString
        TableConnections.Rows(rowIndex).Cells(ColumnEnable.Index).Value = True

        If IsDBNull(TableConnections.Rows(rowIndex).Cells(ColumnName.Index).Value) Then
            ' Only an empty Name is replaced, with a name that ConnectionConfiguration.GetNewName
            ' builds from the table's Name column and the base "New".
            TableConnections.Rows(rowIndex).Cells(ColumnName.Index).Value = ConnectionConfiguration.GetNewName(ConnectionStrings, "Name", "New")
        End If

        ' New row will not automatically added till the row is committed. Mono's grid then adds
        ' the committed row once more, so its rows are read again.
        If view IsNot Nothing AndAlso view.IsNew Then
            Dim manager As CurrencyManager = DirectCast(TableConnections.BindingContext(TableConnections.DataSource), CurrencyManager)
            ' The flag stops the CellEnter and RowLeave events raised by this commit from
            ' reopening the dialog or treating the row as incomplete.
            DoNotShowConnectionWizard = True
            manager.EndCurrentEdit()
            manager.Refresh()
            DoNotShowConnectionWizard = False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The ByRef values prefill FormConnect. After OK they are replaced by the dialog's provider
    ''' name and connection string; Cancel returns False and leaves them unchanged.
    ''' </summary>
    Private Shared Function RunChangeConnectionForm(ByRef providerName As String, ByRef connectionString As String) As Boolean
        Dim form As FormConnect = Nothing
        Try
            form = New FormConnect()
            Dim connectionData As DbConnectionData = form.ConnectionData
            With connectionData
                .Connection.SetConnectionString(providerName, connectionString)
            End With

            If form.ShowDialog() <> DialogResult.OK Then
                Return False
            End If

            providerName = connectionData.Connection.DatabaseProvider.ProviderName
            connectionString = connectionData.Connection.DatabaseConnectionString
        Catch ex As ArgumentException
            MsgBox(ex.Message)
        Catch ex As DataException
            MsgBox(ex.Message)
        Finally
            ' The dialog is disposed on every path, including after an exception has been shown.
            If form IsNot Nothing Then form.Dispose()
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Maps both Nothing and DBNull to Nothing so callers can test with String.IsNullOrEmpty; any
    ''' other value goes through CStr.
    ''' </summary>
    Private Shared Function GetCellStringValue(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return Nothing
        End If
        Return CStr(value)
    End Function

    Private Sub TableConnections_CellPainting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellPaintingEventArgs) Handles TableConnections.CellPainting
        ' A negative row index is the column header, which keeps its default painting.
        If e.RowIndex < 0 Then
            Return
        End If

        Select Case e.ColumnIndex
            Case ColumnChange.Index
                ' On the grid's last row, which is the new-row placeholder while adding is
                ' allowed, only the background is painted. This hides the change button there.
                If e.RowIndex = TableConnections.RowCount - 1 Then
                    e.PaintBackground(e.ClipBounds, True)
                    e.Handled = True
                End If
        End Select
    End Sub

    Private Sub TableConnections_CellToolTipTextNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellToolTipTextNeededEventArgs) Handles TableConnections.CellToolTipTextNeeded
        If e.RowIndex < 0 Then
            Return
        End If

        Select Case e.ColumnIndex
            ' These columns hold a button and a check box with no text of their own, so the
            ' column's tooltip is shown for every cell.
            Case ColumnChange.Index,
                 ColumnEnable.Index
                ' Always tooltip of the column.
                e.ToolTipText = TableConnections.Columns(e.ColumnIndex).ToolTipText

        End Select
    End Sub

    Private Sub TableConnections_CellEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles TableConnections.CellEnter
        If e.RowIndex < 0 Then
            Return
        End If

        ' Mono enters its new row before it adds the row to the list, so the row is added here; the
        ' flag keeps CellEnter from opening the dialog for the added row.
        If e.RowIndex = TableConnections.NewRowIndex AndAlso TableConnections.Rows(e.RowIndex).DataBoundItem Is Nothing AndAlso TableConnections.DataSource IsNot Nothing Then
            ' The current flag value is saved and restored rather than reset, because CellEnter
            ' can fire while other code, such as a paste, already holds the flag.
            Dim doNotShow As Boolean = DoNotShowConnectionWizard
            DoNotShowConnectionWizard = True
            AddNewRow(DirectCast(TableConnections.BindingContext(TableConnections.DataSource), CurrencyManager))
            ' The first row of a list is entered in its first column, so the entered cell is set again.
            TableConnections.CurrentCell = TableConnections(e.ColumnIndex, e.RowIndex)
            DoNotShowConnectionWizard = doNotShow
        End If

        ' Entering the provider or connection string of a new row opens the dialog at once, so a
        ' new entry starts from the connection wizard.
        Select Case e.ColumnIndex
            Case ColumnProviderName.Index,
                 ColumnConnectionString.Index
                ' Run the connection dialog when adding new row.
                ' If the row added via drag'n'drop or copy and paste, the row will not in edit mode.
                ' Mono enters a row while it removes it, when it has no data item any more.
                If (e.RowIndex = TableConnections.NewRowIndex OrElse TypeOf TableConnections.Rows(e.RowIndex).DataBoundItem Is DataRowView AndAlso DirectCast(TableConnections.Rows(e.RowIndex).DataBoundItem, DataRowView).IsNew) _
                    AndAlso Not DoNotShowConnectionWizard Then
                    RunChangeConnectionForm(e.RowIndex)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' A click on the change column opens the dialog for any row, including existing ones; the
    ''' header row is skipped.
    ''' </summary>
    Private Sub TableConnections_CellClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles TableConnections.CellClick
        If e.RowIndex < 0 Then
            Return
        End If

        Select Case e.ColumnIndex
            Case ColumnChange.Index
                RunChangeConnectionForm(e.RowIndex)
        End Select
    End Sub

    Private Sub TableConnections_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles TableConnections.EditingControlShowing
        ' An editor opening can enable Cut, so the controls are refreshed.
        UpdateControls()
    End Sub

    Private Sub TableConnections_CellEndEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles TableConnections.CellEndEdit
        ' Closing the editor may disable Cut again.
        UpdateControls()
    End Sub

    Private Sub TableConnections_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles TableConnections.DataError
        ' Only constraint and null violations raised while committing are shown, in a message box;
        ' ThrowException = False keeps the grid from throwing them. Other errors keep the grid's
        ' default handling.
        Select Case e.Context
            Case DataGridViewDataErrorContexts.Commit
                If TypeOf e.Exception Is ConstraintException OrElse
                    TypeOf e.Exception Is NoNullAllowedException Then
                    MsgBox(e.Exception.Message, MsgBoxStyle.Critical, InitialText)
                    e.ThrowException = False
                End If
        End Select
    End Sub

    ' Mono's grid commits an emptied text cell as "", where .NET gives the style's
    ' DataSourceNullValue (DBNull), which the table refuses.
    Private Sub ConnectionStrings_ColumnChanging(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' The conversion applies only while a cell is being edited, so values that code assigns,
        ' such as pasted text, pass through unchanged.
        If TableConnections.IsCurrentCellInEditMode AndAlso "".Equals(e.ProposedValue) Then e.ProposedValue = DBNull.Value
    End Sub

    ''' <summary>
    ''' Clears the column error that a failed commit left on the data row once the cell holds a
    ''' value. It skips unbound columns, cells that are still DBNull, and rows with no data item.
    ''' </summary>
    Private Sub TableConnections_CellValidated(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles TableConnections.CellValidated
        Dim dataGrid = DirectCast(sender, DataGridView)
        Dim cell = dataGrid.Rows(e.RowIndex).Cells(e.ColumnIndex)

        If String.IsNullOrEmpty(cell.OwningColumn.DataPropertyName) Then
            Return
        End If

        If IsDBNull(cell.Value) Then
            Return
        End If

        If cell.OwningRow.DataBoundItem Is Nothing Then
            Return
        End If

        Dim row = DirectCast(cell.OwningRow.DataBoundItem, DataRowView).Row
        row.SetColumnError(cell.OwningColumn.DataPropertyName, Nothing)
    End Sub

    ''' <summary>
    ''' Mono's grid adds a row of its own when its new row is entered and commits it blank, so a
    ''' row is added while the grid's new row is off.
    ''' </summary>
    Private Sub AddNewRow(ByVal manager As CurrencyManager)
        ' Turning adding off removes the grid's own placeholder row while AddNew creates the bound
        ' row; turning it back on restores the placeholder under the new row.
        TableConnections.AllowUserToAddRows = False
        manager.AddNew()
        TableConnections.AllowUserToAddRows = True
    End Sub

    ' Mono commits a new row when the row is left, so while an incomplete one is left the table
    ' takes rows without values, and after the move such rows are removed; a move within the row
    ' keeps it. Rows that the program adds itself, under the flag, are left to it.
    Private Sub TableConnections_RowLeave(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles TableConnections.RowLeave
        Dim view As DataRowView = TryCast(TableConnections.Rows(e.RowIndex).DataBoundItem, DataRowView)
        ' The cleanup runs only for an uncommitted new row that still lacks a value, and only when
        ' the move was not started by code holding the flag.
        If view IsNot Nothing AndAlso view.IsNew AndAlso view.Row.ItemArray.Contains(DBNull.Value) AndAlso Not DoNotShowConnectionWizard Then
            ' Lets the row commit with nulls while the grid completes the move, instead of raising
            ' NoNullAllowedException in the middle of it.
            SetAllowDBNull(True)
            ' BeginInvoke defers the cleanup until the grid has finished changing rows.
            BeginInvoke(New MethodInvoker(
                Sub()
                    ' Every row missing a name, provider or connection string counts as
                    ' incomplete, not only the row just left.
                    Dim incompleteRows As DataRow() = ConnectionStrings.Select("Name IS NULL OR ProviderName IS NULL OR ConnectionString IS NULL")
                    ' Keeps the values of rows in which at least one string was typed. For
                    ' example, a row with Name "Db" and nulls elsewhere is kept for re-adding,
                    ' while an all-null row is simply dropped.
                    Dim typedRows = incompleteRows.Where(Function(row) row.ItemArray.OfType(Of String).Any()).Select(Function(row) row.ItemArray).ToList()
                    For Each row As DataRow In incompleteRows
                        row.Delete()
                    Next
                    ' Constraints are restored before the re-add, so Rows.Add throws for the
                    ' missing values.
                    SetAllowDBNull(False)
                    ' A row with typed values is added again, so that the table's rule reports what it
                    ' lacks to the handler, as the commit does on .NET.
                    For Each values As Object() In typedRows
                        Try
                            ConnectionStrings.Rows.Add(values)
                        Catch ex As NoNullAllowedException
                            ' Routed through the DataError handler as a Commit error, so the user
                            ' sees the same message box as on a normal commit.
                            TableConnections_DataError(TableConnections, New DataGridViewDataErrorEventArgs(ex, e.ColumnIndex, e.RowIndex, DataGridViewDataErrorContexts.Commit))
                        End Try
                    Next
                    ' The grid's rows are read again only if rows were deleted.
                    If incompleteRows.Length > 0 Then DirectCast(TableConnections.BindingContext(TableConnections.DataSource), CurrencyManager).Refresh()
                End Sub))
        End If
    End Sub

    ''' <summary>
    ''' Applies the same AllowDBNull setting to every column of the table.
    ''' </summary>
    Private Sub SetAllowDBNull(ByVal allow As Boolean)
        For Each column As DataColumn In ConnectionStrings.Columns
            column.AllowDBNull = allow
        Next
    End Sub

    Private Sub TableConnections_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TableConnections.SelectionChanged
        UpdateControls()
    End Sub

    ''' <summary>
    ''' Serves two events; an argument of type DataGridViewCellEventArgs means it was raised by a
    ''' content click rather than by a dirty-state change.
    ''' </summary>
    Private Sub TableConnections_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TableConnections.CurrentCellDirtyStateChanged, TableConnections.CellContentClick
        Dim dataGrid = DirectCast(sender, DataGridView)
        ' Check box changes are committed at once instead of when the cell is left. This lets
        ' UpdateControls and the data row see the new state. Mono's check box raises no dirty
        ' state change and is never dirty, so its content click commits it.
        If (dataGrid.IsCurrentCellDirty OrElse TypeOf e Is DataGridViewCellEventArgs) AndAlso
            TypeOf dataGrid.Columns(dataGrid.CurrentCell.ColumnIndex) Is DataGridViewCheckBoxColumn Then
            dataGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)

            ' Immediately end editing to update enabling/disabling properly
            Dim dataRowView = DirectCast(TableConnections.CurrentRow.DataBoundItem, DataRowView)
            If dataRowView IsNot Nothing Then
                ' Ending the row edit pushes the check box value into the DataRow right away.
                dataRowView.Row.EndEdit()
            End If
        End If
    End Sub

    Private Sub MenuItemFileNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFileNew.Click, ButtonFileNew.Click
        If Not ConfirmFileClose() Then
            Return
        End If

        ' AcceptChanges after Clear means the emptied table reports no changes, so
        ' ConfirmFileClose does not ask again.
        ConnectionStrings.Clear()
        ConnectionStrings.AcceptChanges()

        ' With no name, the next Save goes through SaveAs.
        FileName = Nothing

        UpdateControls()
    End Sub

    Private Sub MenuItemFileOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFileOpen.Click, ButtonFileOpen.Click
        If Not ConfirmFileClose() Then
            Return
        End If

        ' Presets the dialog from the current file. Otherwise it falls back to the working
        ' directory, but only when no folder has been chosen yet.
        If File.Exists(FileName) Then
            OpenFileDialog1.FileName = FileName
            OpenFileDialog1.FileName = Path.GetFileName(FileName)
            OpenFileDialog1.InitialDirectory = Path.GetDirectoryName(FileName)
        ElseIf String.IsNullOrEmpty(OpenFileDialog1.InitialDirectory) Then
            OpenFileDialog1.InitialDirectory = Environment.CurrentDirectory
        End If

        ' A WinForms timer ticks on the UI thread even while the modal dialog runs. After about
        ' 100 ms it sends Home and Shift+End to select the file name text in the dialog, then
        ' stops so this happens only once.
        Dim timer1 As Timer = New Timer
        timer1.Interval = 100

        AddHandler timer1.Tick,
                   Sub(sender1 As Object, e1 As EventArgs)
                       SendKeys.Send("{HOME}+{END}")
                       timer1.Stop()
                   End Sub

        timer1.Start()

        If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then
            Return
        End If

        FileName = OpenFileDialog1.FileName
        ' The return value is not needed here, since a False result means the app is already
        ' exiting for the admin restart.
        OpenFile()
        UpdateControls()
    End Sub

    Private Sub MenuItemFileReopen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFileReopen.Click
        ' Reloads the current file from disk into the table through OpenFile, replacing the rows
        ' shown.
        OpenFile()
    End Sub

    Private Sub MenuItemFileSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFileSave.Click, ButtonFileSave.Click
        ' A table with no file name is saved through the Save As dialog. ConfirmFileClose relies
        ' on this to obtain a name when none exists.
        If String.IsNullOrEmpty(FileName) Then
            SaveAs()
            Return
        End If

        SaveFile()
    End Sub

    Private Sub MenuItemFileSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFileSaveAs.Click
        SaveAs()
    End Sub

    ''' <summary>
    ''' Presets the dialog from the current file name. On Cancel, FileName stays as it was.
    ''' Otherwise FileName, and with it the caption, is set before saving.
    ''' </summary>
    Private Sub SaveAs()
        If Not String.IsNullOrEmpty(FileName) Then
            SaveFileDialog1.FileName = FileName
            SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(FileName)
        ElseIf String.IsNullOrEmpty(OpenFileDialog1.InitialDirectory) Then
            SaveFileDialog1.InitialDirectory = Environment.CurrentDirectory
        End If

        If SaveFileDialog1.ShowDialog() = DialogResult.Cancel Then
            Return
        End If

        FileName = SaveFileDialog1.FileName
        SaveFile()
    End Sub

    Private Sub MenuItemFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemFileExit.Click
        ' Close raises FormClosing, which asks about unsaved changes.
        Close()
    End Sub

    Private Sub MenuItemHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemHelpAbout.Click
        Dim form As Form = Nothing
        Try
            ' The About dialog is disposed even if showing it throws.
            form = New FormAbout()
            form.ShowDialog()
        Finally
            If form IsNot Nothing Then form.Dispose()
        End Try
    End Sub

    Private Sub MenuItemEditCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemEditCut.Click, ButtonEditCut.Click
        ' While a cell editor is open, Cut acts on its text. Otherwise it copies the selected rows
        ' and then deletes them.
        If TableConnections.IsCurrentCellInEditMode AndAlso TableConnections.EditingControl IsNot Nothing Then
            Dim textBox As TextBox = CType(TableConnections.EditingControl, TextBox)
            If textBox IsNot Nothing Then
                textBox.Cut()
            End If
        ElseIf TableConnections.SelectedRows.Count > 0 Then
            CopyToClipboard(TableConnections)
            For Each row As DataGridViewRow In TableConnections.SelectedRows
                ' The placeholder row has no data row to delete.
                If Not row.IsNewRow Then
                    ' Mono's grid removes only its own row, so the bound row is deleted instead.
                    DirectCast(row.DataBoundItem, DataRowView).Delete()
                End If
            Next
            ' After deletion, selection moves to the first cell so the grid has a current
            ' selection.
            TableConnections.ClearSelection()
            TableConnections(0, 0).Selected = True
        End If
    End Sub

    Private Sub MenuItemEditCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemEditCopy.Click, ButtonEditCopy.Click
        ' Copies the editor's text while a cell is being edited; otherwise the grid selection goes
        ' to the clipboard.
        If TableConnections.IsCurrentCellInEditMode AndAlso TableConnections.EditingControl IsNot Nothing Then
            Dim textBox As TextBox = DirectCast(TableConnections.EditingControl, TextBox)
            If textBox IsNot Nothing Then
                textBox.Copy()
            End If
        Else
            CopyToClipboard(TableConnections)
        End If
    End Sub

    Private Sub MenuItemEditPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemEditPaste.Click, ButtonEditPaste.Click
        ' Pastes into the editor's text while a cell is being edited; otherwise clipboard rows are
        ' pasted into the grid.
        If TableConnections.IsCurrentCellInEditMode AndAlso TableConnections.EditingControl IsNot Nothing Then
            Dim textBox As TextBox = DirectCast(TableConnections.EditingControl, TextBox)
            If textBox IsNot Nothing Then
                textBox.Paste()
            End If
        Else
            PasteFromClipboard(TableConnections)
        End If
    End Sub

    Private Sub MenuItemSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemSelectAll.Click
        ' Selects the editor's text while a cell is being edited; otherwise every grid row is
        ' selected.
        If TableConnections.IsCurrentCellInEditMode AndAlso TableConnections.EditingControl IsNot Nothing Then
            Dim textBox As TextBox = DirectCast(TableConnections.EditingControl, TextBox)
            If textBox IsNot Nothing Then
                textBox.SelectAll()
            End If
        Else
            ' Mono's SelectAll selects the cells but no row in this selection mode.
            For Each row As DataGridViewRow In TableConnections.Rows
                row.Selected = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Whole-row selections become tab-separated text from GetTextForClipboard; a cell selection
    ''' uses the grid's own clipboard content. An ExternalException, raised when the clipboard
    ''' cannot be opened, is ignored.
    ''' </summary>
    Private Shared Sub CopyToClipboard(ByVal table As DataGridView)
        If table.SelectedCells.Count = 0 Then
            Return
        End If

        If table.SelectedRows.Count > 0 Then
            Dim contents As String = GetTextForClipboard(table)
            Try
                If Not String.IsNullOrEmpty(contents) Then
                    Clipboard.SetText(contents)
                End If
            Catch ex As System.Runtime.InteropServices.ExternalException
            End Try

            Return
        End If

        Dim dataObject = table.GetClipboardContent()
        If dataObject IsNot Nothing Then
            Try
                Clipboard.SetDataObject(dataObject)
            Catch ex As System.Runtime.InteropServices.ExternalException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Parses the clipboard into rows and tab fields and anchors them at the top-left selected
    ''' cell. It adds bound rows as needed, fills the cells, names unnamed rows, and then commits
    ''' everything with the wizard suppressed.
    ''' </summary>
    Private Sub PasteFromClipboard(ByRef table As DataGridView)
        If table.SelectedCells.Count = 0 Then
            Return
        End If

        Dim maxColumnsOfData = 0
        Dim dataTextLines As List(Of List(Of String)) = ParseClipboardText(Clipboard.GetText(), maxColumnsOfData)
        Dim activeCell = GetTopLeftCell(table)
        ' Adding a row under Mono replaces its empty row and that row's cells, so the place is kept
        ' by number.
        Dim activeRow As Integer = activeCell.RowIndex
        Dim activeColumn As Integer = activeCell.ColumnIndex

        ' For example, pasting 3 fields starting at column 2 of a 4-column grid gives 2 + 3 = 5 >
        ' 4, so the paste is rejected before anything changes.
        If activeCell.ColumnIndex + maxColumnsOfData > table.Columns.Count Then
            MsgBox(LocalizationManager.GetString("Pasted data have more columns that required"), MsgBoxStyle.Critical, InitialText)
            Return
        End If

        Dim manager As CurrencyManager = Nothing
        Dim dataTable As DataTable = Nothing

        manager = DirectCast(table.BindingContext(table.DataSource), CurrencyManager)
        dataTable = DirectCast(table.DataSource, DataTable)
        ' BeginLoadData suspends constraint checks and notifications while cells are filled.
        ' EndLoadData then reports any violation as a DataException.
        dataTable.BeginLoadData()

        Me.DoNotShowConnectionWizard = True

        For rowIndex As Integer = 0 To dataTextLines.Count - 1
            ' Add a new row if require. Mono's empty row has no data item to take the values.
            If table.Rows(activeRow + rowIndex).DataBoundItem Is Nothing Then
                AddNewRow(manager)
            End If

            For columnIndex As Integer = 0 To dataTextLines(rowIndex).Count - 1
                Dim cell = table(activeColumn + columnIndex, activeRow + rowIndex)
                cell.Value = dataTextLines(rowIndex)(columnIndex)
            Next

            ' Rows that still have no name after the paste get a generated one, so the Name column
            ' is never left empty by a paste.
            If String.IsNullOrEmpty(GetCellStringValue(table(ColumnName.Index, activeRow + rowIndex).Value)) Then
                table(ColumnName.Index, activeRow + rowIndex).Value = ConnectionConfiguration.GetNewName(dataTable, "Name", "New")
            End If
        Next

        Try
            dataTable.EndLoadData()
        Catch ex As DataException
            MsgBox(ex.Message, MsgBoxStyle.Critical, InitialText)
        End Try

        ' The last pasted row may still be new, and it is committed too unless it is empty.
        If Not IsDBNull(DirectCast(manager.Current, DataRowView)("Name")) Then
            Try
                manager.EndCurrentEdit()
            Catch ex As DataException
                MsgBox(ex.Message, MsgBoxStyle.Critical, InitialText)
            End Try
        End If
        ' Mono's grid adds the rows that the paste commits once more, so its rows are read again.
        manager.Refresh()

        Me.DoNotShowConnectionWizard = False
    End Sub

    ''' <summary>
    ''' The minimum row and minimum column are taken independently. For example, a selection of (row
    ''' 3, column 0) and (row 1, column 2) returns the cell at row 1, column 0, even though that
    ''' cell is not selected.
    ''' </summary>
    Private Shared Function GetTopLeftCell(ByVal table As DataGridView) As DataGridViewCell
        If table.SelectedCells.Count = 0 Then
            Return Nothing
        End If
        Dim firstRow As Integer = table.Rows.Count - 1
        Dim firstColumn As Integer = table.Columns.Count - 1

        For Each cell As DataGridViewCell In table.SelectedCells
           If cell.RowIndex < firstRow Then
               firstRow = cell.RowIndex
            End If
           If cell.ColumnIndex < firstColumn Then
               firstColumn = cell.ColumnIndex
            End If
        Next

        Return table.Rows(firstRow).Cells(firstColumn)
    End Function

    ''' <summary>
    ''' Splits on both CR and LF with empty entries removed, so "\r\n" line ends and blank lines
    ''' produce no rows. Empty fields between tabs are kept. columnCount is only ever raised to the
    ''' widest line, so callers start it at 0. An empty text gives an empty list.
    ''' </summary>
    Friend Shared Function ParseClipboardText(ByVal text As String, ByRef columnCount As Integer) As List(Of List(Of String))
        Dim result As New List(Of List(Of String))

        Dim lines As String() = text.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To lines.Length - 1
            result.Add(New List(Of String))
            Dim fields As String() = lines(i).Split(New Char() {ControlChars.Tab})

            If columnCount < fields.Length Then
                columnCount = fields.Length
            End If

            For j As Integer = 0 To fields.Length - 1
                result(i).Add(fields(j))
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds one line per selected row, with values separated by tabs and no tab after the last
    ''' value. A check box contributes its True/False text and an empty cell contributes nothing.
    ''' </summary>
    Friend Shared Function GetTextForClipboard(ByVal table As DataGridView) As String
        Dim contents As New System.Text.StringBuilder

        ' Collect the columns whose values are copied as text
        Dim columns As New List(Of Integer)
        For Each col As DataGridViewColumn In table.Columns
            ' The exact type name is compared, so only these four standard column types are
            ' copied; other columns, and subclasses of these types, are left out.
            Select Case col.GetType.ToString
                Case "System.Windows.Forms.DataGridViewTextBoxColumn",
                    "System.Windows.Forms.DataGridViewCheckBoxColumn",
                    "System.Windows.Forms.DataGridViewComboBoxColumn",
                    "System.Windows.Forms.DataGridViewLinkColumn"
                    columns.Add(col.Index)
            End Select
        Next

        ' Walks SelectedRows from its last index to its first, skipping the placeholder row.
        For idxRow As Integer = table.SelectedRows.Count - 1 To 0 Step -1
            Dim row As DataGridViewRow = table.SelectedRows(idxRow)
            If row.IsNewRow Then
                Continue For
            End If
            For idxCell As Integer = 0 To columns.Count - 2
                contents.Append(row.Cells(columns(idxCell)).Value)
                contents.Append(ControlChars.Tab)
            Next

            contents.Append(row.Cells(columns(columns.Count - 1)).Value)
            contents.AppendLine()
        Next
        Return contents.ToString()
    End Function

    Private Sub MenuItemHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItemHelpContents.Click
        ' The menu item, the title-bar help button and F1 all open the same help topic.
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1200")
    End Sub

    Private Sub Form_HelpButtonClicked(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1200")
        ' HelpButton click could occur only when the help button exists and the maximized and minimized
        ' box are disabled. Allow the help instead minimize or maximize.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles MyBase.HelpRequested
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, "1200")
        ' Marking the request handled stops it from being passed on to the parent control.
        hlpevent.Handled = True
    End Sub
End Class

' Runs a wizard page where the user picks a server, an authentication mode, and either a database
' or a file, and writes each choice into the shared ConnectionData.Connection through data
' bindings and event handlers. Reload binds the controls once, refills the server list when the
' server type changes or a DSN is used, sets each control's state from the provider's
' capabilities, and then checks the connection. Connection changes raise PropertyChanged, which
' rereads the computed Enabled bindings and tests the connection again. Results are cached per
' connection string in TestedConnectionStrings, and StepComplete is true only for a string that
' tested Ok with complete credentials. Typing in a field checks a copy of the connection against
' that cache without starting a new test.
Option Explicit On
Imports System.ComponentModel

Public Class PageConnectDB
    Inherits PageBase
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Server type the server list was last filled for. Reload compares it with the current
    ''' provider so that the list is only rebuilt when the type changes.
    ''' </summary>
    Private LastServerType As DbServerType = DbServerType.NotInitialized
    '### debug variables ###
    Friend Shared DebugSwitch As New BooleanSwitch("DebugConnectDB", "Debug ConnectDB", "1")
    Private Shared _DebugStringBuilder As System.Text.StringBuilder

    Friend Overrides Sub AutoResize()

    End Sub

    Friend Overrides Function Confirm() As Boolean
        ' May run a short live test, so StepComplete reflects the current settings before the page
        ' is confirmed.
        UpdateConnectionStatus()
        Return StepComplete
    End Function

    Friend Overrides Sub Reload()
        ' Keeps the current values in the Database and FileName fields so that toggling between
        ' database mode and file mode can restore the value that was hidden.
        Database = ConnectionData.Connection.Database
        FileName = ConnectionData.Connection.FileName
        Dim needFillServers As Boolean = False
        ' Bindings exist only after the first Reload. An empty collection therefore marks the
        ' first visit, which also needs the server list filled.
        If Me.ComboBoxServer.DataBindings.Count = 0 Then
            BindControls()
            needFillServers = True
        ElseIf LastServerType <> ConnectionData.Connection.Provider.Server.ServerType OrElse ConnectionData.Connection.Provider.IsDsn Then
            needFillServers = True
        End If
        If needFillServers Then
            FillServerList()
            LastServerType = ConnectionData.Connection.Provider.Server.ServerType
        End If
        SetFormControls()
        UpdateConnectionStatus()
        ' Set after FillServerList, because rebuilding the bound list can change the combo's text.
        ComboBoxServer.Text = ConnectionData.Connection.Server

        ' Text-type servers end the wizard on this page.
        HasNextStep = Not ConnectionData.Connection.Provider.Server.IsText
    End Sub

    Private Sub PageConnectDB_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            ' Shrinks the host form back to its minimum size each time the page is shown.
            Me.ParentForm.Size = Me.ParentForm.MinimumSize
        End If
        LinkLabelConnectionExamples.TabStop = False
        If ComboBoxServer.Enabled Then ComboBoxServer.Select()
    End Sub

    Friend Shared ReadOnly Property DebugStringBuilder As System.Text.StringBuilder
        Get
            ' Created lazily and shared by all instances, so log lines from every page accumulate
            ' in one buffer.
            If _DebugStringBuilder Is Nothing Then
                _DebugStringBuilder = New Text.StringBuilder
            End If
            Return _DebugStringBuilder
        End Get
    End Property

    ''' <summary>
    ''' ConditionalAttribute removes calls to this method when DEBUG is not defined. At run time the
    ''' switch can also turn logging off.
    ''' </summary>
    <Conditional("DEBUG")> Friend Sub LogConnectionStringResults(ByVal message As String, ByVal connection As DbObjectConnection)
        If Not DebugSwitch.Enabled Then Return
        DebugStringBuilder.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", message, connection.ExcelConnectionString, StepComplete))
    End Sub

    Private Sub BindControls()
        ' ServerList is a BindingList, so later Clear, Add and Insert calls update the combo's
        ' items without rebinding.
        Me.ComboBoxServer.DataSource = ServerList
        ' Text bindings added without an update mode use the default, OnValidation, so typed text
        ' reaches the connection only when the control validates. The TextChanged handlers below
        ' cover the time before that.
        Me.ComboBoxServer.DataBindings.Add("Text", ConnectionData.Connection, "Server")

        ' Formatting is enabled and the mode is OnPropertyChanged, so clicking a radio button
        ' writes to the source at once instead of waiting for validation.
        Me.RadioButtonWindowsAuth.DataBindings.Add("Checked", ConnectionData.Connection, "IntegratedSecurity", _
                    True, DataSourceUpdateMode.OnPropertyChanged)
        Me.RadioButtonNativeAuth.DataBindings.Add("Checked", Me, "IsNativeSecurity", True, DataSourceUpdateMode.OnPropertyChanged)

        'UserName and Password
        Me.TextBoxUserName.DataBindings.Add("Text", ConnectionData.Connection, "UserName")
        Me.TextBoxPassword.DataBindings.Add("Text", ConnectionData.Connection, "Password")
        ' Enabled states are bound to computed page properties. These raise no change notification
        ' of their own, so UpdateBindedControls rereads them.
        Me.TextBoxUserName.DataBindings.Add("Enabled", Me, "UserNameEnabled", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.TextBoxPassword.DataBindings.Add("Enabled", Me, "PasswordEnabled", True, DataSourceUpdateMode.OnPropertyChanged)

        'Database and FileName
        Me.RadioButtonDatabase.DataBindings.Add("Checked", Me, "IsDatabaseSelected", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.RadioButtonFileName.DataBindings.Add("Checked", Me, "IsFileNameSelected", True, DataSourceUpdateMode.OnPropertyChanged)


        ' The database combo is bound to DatabaseList for its items and to Connection.Database for
        ' its text. Refilling the list can therefore disturb the text, which the fill methods
        ' guard against.
        Me.ComboBoxDatabase.DataSource = DatabaseList
        Me.ComboBoxDatabase.DataBindings.Add("Text", ConnectionData.Connection, "Database")
        Me.ComboBoxDatabase.DataBindings.Add("Enabled", Me, "DatabaseEnabled", True, DataSourceUpdateMode.OnPropertyChanged)
        Me.TextBoxFileName.DataBindings.Add("Text", ConnectionData.Connection, "FileName")
        Me.TextBoxFileName.DataBindings.Add("Enabled", Me, "FileNameEnabled", True, DataSourceUpdateMode.OnPropertyChanged)
    End Sub

    Private Sub SetFormControls()
        ' Removing before adding keeps exactly one subscription across repeated Reload calls.
        ' RemoveHandler on a handler that is not attached does nothing.
        RemoveHandler ConnectionData.Connection.PropertyChanged, AddressOf Connection_PropertyChanged
        AddHandler ConnectionData.Connection.PropertyChanged, AddressOf Connection_PropertyChanged

        With ConnectionData.Connection.Provider.Server
            Me.ComboBoxServer.Enabled = ServerEnabled
            ' A disabled server combo becomes Simple style, so it shows no drop-down arrow.
            Me.ComboBoxServer.DropDownStyle = CType(IIf(ComboBoxServer.Enabled, ComboBoxStyle.DropDown, ComboBoxStyle.Simple), ComboBoxStyle)
            Me.RadioButtonWindowsAuth.Enabled = IntegratedSecurityEnabled
            Me.RadioButtonNativeAuth.Enabled = NativeSecurityEnabled

            Me.PanelDatabaseLabels.Visible = .IsDatabaseSupported OrElse .IsFileNameSupported
            Me.RadioButtonFileName.Visible = .IsFileNameSupported
            ' Choosing between database and file is possible only when the server supports both,
            ' and a DSN does not fix the database. The file radio button mirrors this state.
            Me.RadioButtonDatabase.Enabled = .IsDatabaseSupported AndAlso .IsFileNameSupported AndAlso (Not ConnectionData.Connection.Provider.IsDsn OrElse String.IsNullOrEmpty(ConnectionData.Connection.Provider.DsnDatabase))
            Me.RadioButtonFileName.Enabled = Me.RadioButtonDatabase.Enabled
            Me.ComboBoxDatabase.Enabled = .IsDatabaseSupported
            Me.ComboBoxDatabase.Visible = .IsDatabaseSupported
            Me.TextBoxFileName.Visible = .IsFileNameSupported
            Me.ButtonBrowse.Visible = .IsFileNameSupported

            ' When neither database nor file is supported, the current selection is left
            ' unchanged.
            If Not .IsDatabaseSupported AndAlso Not .IsFileNameSupported Then
            ElseIf .IsDatabaseSupported AndAlso .IsFileNameSupported Then
                ' With both supported, the page starts in database mode unless the connection
                ' already has a file name.
                Me.IsDatabaseSelected = String.IsNullOrEmpty(ConnectionData.Connection.FileName)
            ElseIf .IsFileNameSupported Then
                Me.IsFileNameSelected = True
            Else
                Me.IsDatabaseSelected = True
            End If

            ' A discoverable database list is pick-only, so the user cannot type a name. Otherwise
            ' the user may type any database.
            If .IsDatabaseDiscoverable Then
                ComboBoxDatabase.DropDownStyle = ComboBoxStyle.DropDownList
            Else
                ComboBoxDatabase.DropDownStyle = ComboBoxStyle.DropDown
            End If
            ' The create button exists only for the DbServerType.SqlServerCE server type.
            ButtonCreateDatabase.Visible = .ServerType = DbServerType.SqlServerCE
        End With
        UpdateBindedControls()
    End Sub

    Private Sub UpdateBindedControls()
        ' Only direct children of the page are visited. For each one, bindings whose source is
        ' this page or a DbServer are read again, so computed values such as UserNameEnabled
        ' refresh. Bindings to the connection are left alone.
        For Each ctl As Control In Me.Controls
            For Each bind As Binding In ctl.DataBindings
                If bind.DataSource Is Nothing Then
                Else
                    If bind.DataSource Is Me Then
                        bind.ReadValue()
                    ElseIf TypeOf bind.DataSource Is DbServer Then
                        bind.ReadValue()
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Occurs when a property value changes.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Notifies a bind target that a property has changed.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(ByVal propertyName As String)
        ' Raised only for IsDatabaseSelected and IsFileNameSelected in this class. The other
        ' computed properties are refreshed through UpdateBindedControls.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub Connection_PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            ' Any of these changes can alter which fields are enabled and what the connection
            ' string is, so the bindings are reread and the connection is checked again.
            Case "IntegratedSecurity", "Server", "Password", "FileName"
                UpdateBindedControls()
                UpdateConnectionStatus()
            Case "UserName"
                Dim connection As DbObjectConnection = ConnectionData.Connection
                ' When a user name is entered without a password, the helper may supply a stored
                ' password for it. That in turn raises a Password change, which is handled by the
                ' case above.
                If Not String.IsNullOrEmpty(connection.UserName) AndAlso String.IsNullOrEmpty(connection.Password) Then
                    ConnectionData.Helper.FindUserPassword(ConnectionData.Connection)
                End If
                UpdateBindedControls()
                UpdateConnectionStatus()
            Case "Database"
                ' In pick-only mode, ComboBoxDatabase_SelectionChangeCommitted already updates the
                ' status after a selection, so the duplicate test is skipped.
                If ComboBoxDatabase.DropDownStyle = ComboBoxStyle.DropDownList Then Exit Sub
                UpdateConnectionStatus()
        End Select
    End Sub

    Public ReadOnly Property ServerEnabled() As Boolean
        Get
            Dim provider As DbProvider = ConnectionData.Connection.Provider
            ' The server field is editable only when the server type supports a server, and a DSN
            ' does not already supply one.
            Return provider.Server.IsServerSupported AndAlso String.IsNullOrEmpty(provider.DsnServer)
        End Get
    End Property

    Public ReadOnly Property IntegratedSecurityEnabled() As Boolean
        Get
            Dim provider As DbProvider = ConnectionData.Connection.Provider
            ' Outside a DSN, support alone decides. With a DSN, the option is enabled only when
            ' the DSN is not integrated and has both a user name and a password. Example: with
            ' DsnUserName "u" and an empty DsnPassword, the inner Or is true, so the option is
            ' disabled.
            Return provider.Server.IsIntegratedSecuritySupported _
                AndAlso (Not provider.IsDsn OrElse Not (provider.DsnIntegratedSecurity OrElse String.IsNullOrEmpty(provider.DsnUserName) OrElse String.IsNullOrEmpty(provider.DsnPassword)))
        End Get
    End Property

    Public ReadOnly Property NativeSecurityEnabled() As Boolean
        Get
            Dim provider As DbProvider = ConnectionData.Connection.Provider
            Return (provider.Server.IsUserNameSupported OrElse provider.Server.IsPasswordSupported) _
                AndAlso (Not provider.IsDsn OrElse Not (provider.DsnIntegratedSecurity OrElse String.IsNullOrEmpty(provider.DsnUserName) OrElse String.IsNullOrEmpty(provider.DsnPassword)))
        End Get
    End Property

    Public ReadOnly Property UserNameEnabled() As Boolean
        Get
            Dim connection As DbObjectConnection = ConnectionData.Connection
            ' The user name can be edited only in native authentication, when the server supports
            ' it, and when the DSN supplies no user name.
            Return Not connection.IntegratedSecurity AndAlso connection.Provider.Server.IsUserNameSupported AndAlso String.IsNullOrEmpty(connection.Provider.DsnUserName)
        End Get
    End Property

    Public ReadOnly Property PasswordEnabled() As Boolean
        Get
            Dim connection As DbObjectConnection = ConnectionData.Connection
            Return Not connection.IntegratedSecurity AndAlso connection.Provider.Server.IsPasswordSupported AndAlso String.IsNullOrEmpty(connection.Provider.DsnPassword)
        End Get
    End Property

    Public ReadOnly Property DatabaseEnabled() As Boolean
        Get
            Dim connection As DbObjectConnection = ConnectionData.Connection
            ' The database combo also needs IsServerCredentialsOk, so a database can only be
            ' listed or chosen after the server login is complete. The combo is enabled only in
            ' database mode.
            Return connection.Provider.Server.IsDatabaseSupported AndAlso String.IsNullOrEmpty(connection.Provider.DsnDatabase) _
                AndAlso connection.IsServerCredentialsOk AndAlso IsDatabaseSelected
        End Get
    End Property

    Public ReadOnly Property FileNameEnabled() As Boolean
        Get
            Dim connection As DbObjectConnection = ConnectionData.Connection
            Return connection.Provider.Server.IsFileNameSupported AndAlso IsFileNameSelected
        End Get
    End Property

    ''' <summary>
    ''' Values remembered for the mode that is currently hidden. ChangeDatabaseFileName swaps them
    ''' in and out of the connection.
    ''' </summary>
    Private FileName, Database As String

    Private Sub ChangeDatabaseFileName()
        ' Entering database mode stores the file name, restores the remembered database, and
        ' clears the file name. Leaving it does the reverse and also clears the combo's selection.
        ' Only one of Database and FileName is set on the connection at a time.
        If _IsDatabaseSelected Then
            FileName = ConnectionData.Connection.FileName
            ConnectionData.Connection.Database = Database
            ConnectionData.Connection.FileName = Nothing
        Else
            Database = ConnectionData.Connection.Database
            ComboBoxDatabase.SelectedIndex = -1
            ConnectionData.Connection.Database = Nothing
            ConnectionData.Connection.FileName = FileName
        End If
    End Sub

    Private _IsDatabaseSelected As Boolean
    Public Property IsDatabaseSelected() As Boolean
        Get
            Return _IsDatabaseSelected
        End Get
        Set(ByVal value As Boolean)
            ' The guard stops repeated sets from swapping the remembered values twice.
            If _IsDatabaseSelected = value Then Exit Property
            _IsDatabaseSelected = value
            ChangeDatabaseFileName()
            NotifyPropertyChanged("IsDatabaseSelected")
            ' Only the cache is checked here. No new connection test runs when the mode is
            ' toggled.
            UpdateTestedConnectionStatus()
        End Set
    End Property

    Public Property IsFileNameSelected() As Boolean
        Get
            Return Not _IsDatabaseSelected
        End Get
        Set(ByVal value As Boolean)
            ' The guard passes only when the new value differs from the current file mode. For
            ' example, value True with _IsDatabaseSelected True goes on to switch to file mode.
            If _IsDatabaseSelected <> value Then Exit Property
            _IsDatabaseSelected = Not value
            ChangeDatabaseFileName()
            NotifyPropertyChanged("IsFileNameSelected")
            UpdateTestedConnectionStatus()
        End Set
    End Property

    Public Property IsNativeSecurity() As Boolean
        Get
            Return Not ConnectionData.Connection.IntegratedSecurity
        End Get
        Set(ByVal value As Boolean)
            ' A change is written only when it contradicts the current state. Setting False while
            ' IntegratedSecurity is already True therefore does nothing, and the Windows radio
            ' binding handles the opposite side.
            If ConnectionData.Connection.IntegratedSecurity = value Then
                ConnectionData.Connection.IntegratedSecurity = Not value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps a full connection string to the last test result, so settings that were already tested
    ''' are not retested by UpdateConnectionStatus.
    ''' </summary>
    Private TestedConnectionStrings As New Generic.Dictionary(Of String, DbExecuteStatus)

    Private Sub UpdateTestedConnectionStatus()
        UpdateTestedConnectionStatus(ConnectionData.Connection)
    End Sub

    Private Sub UpdateTestedConnectionStatus(ByVal connection As DbObjectConnection)
        Dim status As DbExecuteStatus = DbExecuteStatus.NotInitialized
        ' Decides StepComplete from the cache alone. A string that was never tested counts as
        ' incomplete even when its credentials are filled in.
        StepComplete = connection.IsDatabaseCredentialsOk _
            AndAlso TestedConnectionStrings.TryGetValue(connection.ExcelConnectionString, status) AndAlso status = DbExecuteStatus.Ok
    End Sub

    Private Sub UpdateConnectionStatus()
        Dim status As DbExecuteStatus = DbExecuteStatus.NotInitialized
        ' An empty string does not exit here. It falls through, and TestConnection returns
        ' BadConnectionString for it without caching, so StepComplete stays False.
        If String.IsNullOrEmpty(ConnectionData.Connection.ExcelConnectionString) Then
            StepComplete = False

        ElseIf TestedConnectionStrings.TryGetValue(ConnectionData.Connection.ExcelConnectionString, status) AndAlso status <> DbExecuteStatus.Ok Then
            StepComplete = False
            Exit Sub
        End If
        If Not ConnectionData.Connection.IsDatabaseCredentialsOk Then
            StepComplete = False
            Exit Sub
        End If
        ' An automatic check uses a 5-second timeout and no force. The button uses the configured
        ' timeout with force set.
        status = TestConnection(False, 5)

        StepComplete = ConnectionData.Connection.IsDatabaseCredentialsOk AndAlso status = DbExecuteStatus.Ok

        ' A server that connected successfully and is not in the list is put first and selected,
        ' so it can be picked again later.
        If StepComplete AndAlso Not String.IsNullOrEmpty(ConnectionData.Connection.Server) AndAlso ServerList.IndexOf(ConnectionData.Connection.Server) < 0 Then
            If ServerList.Count = 0 Then
                ServerList.Add(ConnectionData.Connection.Server)
            Else
                ServerList.Insert(0, ConnectionData.Connection.Server)
            End If
            ComboBoxServer.SelectedItem = ConnectionData.Connection.Server
        End If
    End Sub


    Private Function TestConnection(ByVal force As Boolean, ByVal connectionTimeout As Integer) As DbExecuteStatus
        ' An empty string is rejected before any attempt and is not written to the cache.
        If String.IsNullOrEmpty(ConnectionData.Connection.ExcelConnectionString) Then
            Return DbExecuteStatus.BadConnectionString
        End If
        Dim status As DbExecuteStatus = DbExecuteStatus.NotInitialized
        Me.Cursor = Cursors.WaitCursor
        ' The cursor is restored even when the loader throws. In that case the exception
        ' propagates and no cache entry is written.
        Try
            status = DbLoader.TestConnection(ConnectionData.Connection, force, connectionTimeout)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ' Each result overwrites the previous one for the same string, so a forced retest can turn
        ' a cached failure into Ok.
        TestedConnectionStrings(ConnectionData.Connection.ExcelConnectionString) = status
        Return status
    End Function

    ''' <summary>
    ''' Shared, because it reads only DbLoader's last message and status. Four statuses add a blank
    ''' line and a localized hint; any other status returns the message alone.
    ''' </summary>
    Friend Shared Function ConnectionStatusMessage() As String
        Dim messageBuilder As New System.Text.StringBuilder
        messageBuilder.AppendLine(DbLoader.LastMessage)
        Select Case DbLoader.LastStatus
            Case DbExecuteStatus.SysNotSupported
                messageBuilder.AppendLine()
                messageBuilder.AppendLine(LocalizationManager.GetString("Microsoft Excel does not support connection as SYS with SYSDBA or SYSOPER.\r\nYou may connect as SYSTEM."))
            Case DbExecuteStatus.BracketsNotSupported
                messageBuilder.AppendLine()
                messageBuilder.AppendLine(LocalizationManager.GetString("Microsoft Excel has the brackets in the installation path:\r\n{0}\r\n\r\nThe Oracle Database provider does not work in this environment.\r\nSee the help to fix this issue.", DbLoader.ExecutablePath))
            Case DbExecuteStatus.SqlError
                messageBuilder.AppendLine()
                messageBuilder.AppendLine(LocalizationManager.GetString("Please contact SaveToDB developers about this issue."))
            Case DbExecuteStatus.GeneralError
                messageBuilder.AppendLine()
                messageBuilder.AppendLine(LocalizationManager.GetString("Please contact SaveToDB developers about this issue."))
        End Select
        Return messageBuilder.ToString
    End Function

    Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
        Dim _fileName As String = TextBoxFileName.Text
        OpenFileDialog1.FileName = _fileName
        ' The initial directory is set only while it is empty, so later browses open where the
        ' dialog last was.
        If String.IsNullOrEmpty(OpenFileDialog1.InitialDirectory) Then
            ' Path.GetDirectoryName throws ArgumentException on an invalid path character such as
            ' '|' or a quote in .NET Framework 4, and returns empty for a bare file name; both fall
            ' back to the shared initial directory.
            If String.IsNullOrEmpty(_fileName) OrElse _fileName.IndexOfAny(System.IO.Path.GetInvalidPathChars()) >= 0 OrElse String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(_fileName)) Then
                OpenFileDialog1.InitialDirectory = ConnectionData.InitialDirectory
            Else
                OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(_fileName)
            End If
        End If
        OpenFileDialog1.Filter = LocalizationManager.GetString(ConnectionData.Connection.Provider.Server.FileNameFilter)
        ' Chooses the filter entry that matches the current file's extension, as computed by
        ' GetFilterIndex.
        OpenFileDialog1.FilterIndex = GetFilterIndex(OpenFileDialog1.Filter, OpenFileDialog1.FileName)
        OpenFileDialog1.RestoreDirectory = False
        OpenFileDialog1.Multiselect = False
        OpenFileDialog1.CheckFileExists = True
        OpenFileDialog1.ValidateNames = False
        If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            _fileName = OpenFileDialog1.FileName
            ' Files inside the shared initial directory are stored as a bare file name unless
            ' KeepDatabasePath is set. The second comparison covers a root directory. Example:
            ' InitialDirectory "C:" with a chosen "C:\a.sdf" gives the directory "C:\", which
            ' equals "C:" + "\", so only "a.sdf" is kept.
            If System.IO.Path.GetDirectoryName(_fileName) = ConnectionData.InitialDirectory _
                OrElse System.IO.Path.GetDirectoryName(_fileName) = ConnectionData.InitialDirectory + "\" Then
                If ConnectionData.KeepDatabasePath Then
                    FileName = _fileName
                Else
                    FileName = System.IO.Path.GetFileName(_fileName)
                End If
            Else
                FileName = _fileName
            End If
            TextBoxFileName.Text = FileName
            ' If the page is already in file mode, this setter returns early and does not copy
            ' FileName to the connection, so the next line assigns it directly.
            IsFileNameSelected = True
            ConnectionData.Connection.FileName = FileName
        End If
    End Sub

    ''' <summary>
    ''' Returns a 1-based index into an OpenFileDialog filter, whose entries alternate between a
    ''' description and a pattern.
    ''' </summary>
    Friend Shared Function GetFilterIndex(ByVal filter As String, ByVal fileName As String) As Integer
        If String.IsNullOrEmpty(filter) OrElse String.IsNullOrEmpty(fileName) Then Return 1
        Dim descriptionTypes As String() = filter.Split(New String() {"|"}, StringSplitOptions.None)
        Dim extension As String = System.IO.Path.GetExtension(fileName)
        Dim index As Integer
        ' Only odd split positions, which hold the patterns, are checked. Example: for "Db
        ' (*.sdf)|*.sdf|All (*.*)|*.*" and "x.txt", ".txt" matches nothing, so the second loop
        ' finds "*.*" at index 3 and returns (3+1)\2 = 2. A file with no extension has an empty
        ' extension, which IndexOf finds at 0, so the first pattern wins.
        For index = 1 To descriptionTypes.Length - 1 Step 2
            If descriptionTypes(index).IndexOf(extension, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return (index + 1) \ 2
            End If
        Next
        extension = "*.*"
        For index = 1 To descriptionTypes.Length - 1 Step 2
            If descriptionTypes(index).IndexOf(extension, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return (index + 1) \ 2
            End If
        Next
        ' Returned when no pattern matches the extension or "*.*", for example with a filter that
        ' holds only a description.
        Return 1
    End Function

    Private Sub ButtonCreateDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCreateDatabase.Click
        Using form As New FormCreateSqlServerCeDatabase
            Try
                form.Provider = ConnectionData.Connection.Provider
                form.FileName = TextBoxFileName.Text
                form.InitialDirectory = ConnectionData.InitialDirectory
                ' On Cancel the Using block still disposes the form, and the connection is left
                ' unchanged.
                If form.ShowDialog = Windows.Forms.DialogResult.Cancel Then Exit Sub
                FileName = form.FileName
                TextBoxFileName.Text = FileName
                TextBoxPassword.Text = form.Password
                ' The text box commits on validation only, so the password is set here too.
                ConnectionData.Connection.Password = form.Password
                ' As in ButtonBrowse_Click, the mode switch may not run, so FileName is assigned
                ' to the connection explicitly afterwards.
                IsFileNameSelected = True
                ConnectionData.Connection.FileName = FileName
            Catch argEx As ArgumentException
                MsgBox(argEx.Message, MsgBoxStyle.Exclamation)
            Catch IOEx As System.IO.IOException
                MsgBox(IOEx.Message, MsgBoxStyle.Exclamation)
            Catch sysEx As SystemException
                MsgBox(sysEx.Message, MsgBoxStyle.Exclamation)
            End Try
        End Using
    End Sub

    Private Sub ButtonTestConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonTestConnection.Click
        ' A manual test passes force and the configured timeout, and its result replaces any
        ' cached one for the same string.
        Dim status As DbExecuteStatus = TestConnection(True, ConnectionData.ConnectionTimeout)
        StepComplete = ConnectionData.Connection.IsDatabaseCredentialsOk AndAlso status = DbExecuteStatus.Ok
        Select Case status
            Case DbExecuteStatus.Ok
                MsgBox(LocalizationManager.GetString("Test connection succeded."), MsgBoxStyle.Information, Me.ParentForm.Text)
            Case Else
                MsgBox(ConnectionStatusMessage(), MsgBoxStyle.Exclamation, Me.ParentForm.Text)
        End Select
    End Sub

    Private Sub LinkLabelConnectionExamples_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelConnectionExamples.LinkClicked
        ' ShowHelp is invoked without a null check here.
        ShowHelp.Invoke()
    End Sub

    Private _ServerList As New BindingList(Of String)

    Friend ReadOnly Property ServerList() As BindingList(Of String)
        Get
            Return _ServerList
        End Get
    End Property

    Friend Sub FillServerList()
        ' Duplicates from the helper are dropped. The connection's current server is then kept as
        ' the first entry by its display name, or, when no server is set, the first listed server
        ' becomes the connection's server.
        ServerList.Clear()
        For Each item As String In ConnectionData.Helper.GetServerList(ConnectionData.Connection.Provider.Server)
            If ServerList.IndexOf(item) < 0 Then ServerList.Add(item)
        Next
        If Not String.IsNullOrEmpty(ConnectionData.Connection.Server) Then
            If ServerList.Count = 0 Then
                ServerList.Add(ConnectionData.Connection.ServerDisplayName)
            ElseIf ServerList.IndexOf(ConnectionData.Connection.ServerDisplayName) < 0 Then
                ServerList.Insert(0, ConnectionData.Connection.ServerDisplayName)
            End If
        ElseIf ServerList.Count > 0 Then
            ConnectionData.Connection.Server = ServerList(0)
        End If
        ' Non-discoverable lists are filled at once when server credentials are complete.
        ' Discoverable ones wait until the combo drops down, and only the current database is
        ' shown meanwhile.
        If Not ConnectionData.Connection.Provider.Server.IsDatabaseDiscoverable AndAlso ConnectionData.Connection.IsServerCredentialsOk Then
            FillDatabaseList()
        Else
            FillInitialDatabaseList()
        End If
    End Sub

    Private _DatabaseList As New BindingList(Of String)

    Friend ReadOnly Property DatabaseList() As BindingList(Of String)
        Get
            Return _DatabaseList
        End Get
    End Property

    ''' <summary>
    ''' Snapshot of the connection the database list was last filled for. Its Database is
    ''' overwritten before each comparison, so a change of database alone never triggers a refill.
    ''' </summary>
    Private LastFillDatabaseConnection As New DbObjectConnection

    Private Sub FillInitialDatabaseList()
        LastFillDatabaseConnection.Database = ConnectionData.Connection.Database
        If DbObjectConnection.ConnectionEquals(LastFillDatabaseConnection, ConnectionData.Connection) Then
            Exit Sub
        End If
        ' Clear empties the combo's data source, and its text binding can write a changed value
        ' back to Database. The value is saved first and restored afterwards.
        Dim savedDatabase As String = ConnectionData.Connection.Database
        DatabaseList.Clear()
        ConnectionData.Connection.Database = savedDatabase
        If Not String.IsNullOrEmpty(ConnectionData.Connection.Database) Then DatabaseList.Add(ConnectionData.Connection.Database)
        ' Clearing the snapshot's string makes the next FillDatabaseList compare unequal, so the
        ' real list is loaded.
        LastFillDatabaseConnection.ExcelConnectionString = Nothing
    End Sub

    ''' <summary>
    ''' Returns True after refilling. It returns the default False when the connection matches the
    ''' last fill and nothing was done.
    ''' </summary>
    Friend Function FillDatabaseList() As Boolean
        LastFillDatabaseConnection.Database = ConnectionData.Connection.Database
        If DbObjectConnection.ConnectionEquals(LastFillDatabaseConnection, ConnectionData.Connection) Then
            Exit Function
        End If
        Dim savedDatabase As String = ConnectionData.Connection.Database
        DatabaseList.Clear()
        ConnectionData.Connection.Database = savedDatabase
        With ConnectionData.Connection.Provider
            ' A DSN that names a database offers only that database.
            If .IsDsn AndAlso Not String.IsNullOrEmpty(.DsnDatabase) Then
                DatabaseList.Add(.DsnDatabase)
            ElseIf .Server.IsDatabaseSupported Then
                If Not .Server.IsDatabaseDiscoverable Then
                    FillDatabaseListFromWorkbook()
                    If Not String.IsNullOrEmpty(ConnectionData.Connection.Database) Then DatabaseList.Add(ConnectionData.Connection.Database)
                Else
                    Me.Cursor = Cursors.WaitCursor
                    Try
                        FillDatabaseListFromQuery()
                    Finally
                        Me.Cursor = Cursors.Default
                    End Try
                End If
            End If
        End With
        ' Recorded only after the list is filled, so a later call with the same server,
        ' credentials and directory skips the reload.
        LastFillDatabaseConnection.CurrentDirectory = ConnectionData.Connection.CurrentDirectory
        LastFillDatabaseConnection.ExcelConnectionString = ConnectionData.Connection.ExcelConnectionString
        Return True
    End Function

    Private Sub FillDatabaseListFromWorkbook()
        For Each item As String In ConnectionData.Helper.GetDatabaseList(ConnectionData.Connection)
            If DatabaseList.IndexOf(item) < 0 Then DatabaseList.Add(item)
        Next
    End Sub

    Private Sub FillDatabaseListFromQuery()
        ' When the first test fails, the test is retried with an empty Database, presumably to
        ' reach the server without the chosen database. A server name that is SQL Azure continues
        ' even when the retry fails.
        If TestConnection(False, -1) <> DbExecuteStatus.Ok Then
            If String.IsNullOrEmpty(ConnectionData.Connection.Database) AndAlso Not ConnectionData.Connection.IsSqlAzure Then
                Exit Sub
            End If
            ConnectionData.Connection.Database = ""
            If TestConnection(False, -1) <> DbExecuteStatus.Ok AndAlso Not ConnectionData.Connection.IsSqlAzure Then
                Exit Sub
            End If
        End If
        ' Captured after any clearing above, and restored in Finally. Any failure while loading
        ' therefore still leaves the connection's database as it was at this point.
        Dim savedDatabase As String = ConnectionData.Connection.Database
        Try
            ' Database names are loaded while connected without a database selected.
            ConnectionData.Connection.Database = ""
            DbLoader.LoadDatabases(ConnectionData.Connection, DatabaseList)
            If ConnectionData.Connection.IsSqlAzure Then
                FillDatabaseListFromWorkbook()
                If Not String.IsNullOrEmpty(savedDatabase) AndAlso DatabaseList.IndexOf(savedDatabase) < 0 Then
                    DatabaseList.Add(savedDatabase)
                End If
                ' For SQL Azure, every candidate, including those from the workbook and the saved
                ' name, is tested, and those reported as DatabaseNotFound are dropped. The loop
                ' walks backwards so that Remove does not shift the entries not yet visited. Each
                ' test also fills the cache.
                For index As Integer = DatabaseList.Count - 1 To 0 Step -1
                    ConnectionData.Connection.Database = DatabaseList(index)
                    If TestConnection(False, -1) = DbExecuteStatus.DatabaseNotFound Then
                        DatabaseList.Remove(DatabaseList(index))
                    End If
                Next
            End If
        Finally
            ConnectionData.Connection.Database = savedDatabase
        End Try
    End Sub

    Private Sub ComboBoxServer_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxServer.SelectionChangeCommitted
        ConnectionData.Connection.Server = ComboBoxServer.SelectedItem.ToString()
        ServerChanged()
    End Sub

    Private Sub ComboBoxServer_Leave(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBoxServer.Leave
        ' An ordinal comparison skips the helper lookup and the retest when leaving the combo did
        ' not change the text.
        If String.Equals(ConnectionData.Connection.Server, ComboBoxServer.Text, StringComparison.Ordinal) Then Exit Sub
        ConnectionData.Connection.Server = ComboBoxServer.Text
        ServerChanged()
    End Sub

    Friend Sub ServerChanged()
        ' The helper may load stored connection settings for the new server before the
        ' authentication defaults below are applied.
        ConnectionData.Helper.FindServerConnectionString(ConnectionData.Connection)
        ' SQL Azure always gets native authentication. Other servers switch to integrated
        ' authentication only when they support it, default to it, and no user name is present.
        If ConnectionData.Connection.IsSqlAzure Then
            ConnectionData.Connection.IntegratedSecurity = False
        ElseIf ConnectionData.Connection.Provider.Server.IsIntegratedSecuritySupported AndAlso ConnectionData.Connection.Provider.Server.IsIntegratedSecurityByDefault _
                AndAlso String.IsNullOrEmpty(ConnectionData.Connection.UserName) Then
            ConnectionData.Connection.IntegratedSecurity = True
        End If
        If Not ConnectionData.Connection.Provider.Server.IsDatabaseDiscoverable Then
            FillDatabaseList()
        End If
        ' SQL Azure lets the user type a database name, while other discoverable servers stay
        ' pick-only.
        If ConnectionData.Connection.IsSqlAzure Then
            ComboBoxDatabase.DropDownStyle = ComboBoxStyle.DropDown
        ElseIf ConnectionData.Connection.Provider.Server.IsDatabaseDiscoverable Then
            ComboBoxDatabase.DropDownStyle = ComboBoxStyle.DropDownList
        End If
        UpdateConnectionStatus()
        ' After a failed check, a pick-only combo drops its selection, so no database stays shown
        ' for settings that did not connect.
        If Not StepComplete AndAlso ComboBoxDatabase.DropDownStyle = ComboBoxStyle.DropDownList AndAlso ComboBoxDatabase.SelectedIndex >= 0 Then
            ComboBoxDatabase.SelectedIndex = -1
        End If
    End Sub

    Private Sub ComboBoxDatabase_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxDatabase.SelectionChangeCommitted
        ' A cleared selection sets Database to Nothing rather than an empty string.
        ConnectionData.Connection.Database = If(ComboBoxDatabase.SelectedItem Is Nothing, Nothing, ComboBoxDatabase.SelectedItem.ToString())
        UpdateConnectionStatus()
    End Sub

    Private Sub ComboBoxDatabase_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxDatabase.DropDown
        If Not ConnectionData.Connection.Provider.Server.IsDatabaseDiscoverable Then Exit Sub
        ' Mono opens no list for an empty combo and sizes an open one before this event fills it, so
        ' a filled list is opened again.
        If FillDatabaseList() AndAlso ComboBoxDatabase.Items.Count > 0 Then ComboBoxDatabase.DroppedDown = True
        ' With nothing listed and a failed last load, the error box is posted through BeginInvoke,
        ' so it shows after the DropDown handler has returned.
        If ComboBoxDatabase.Items.Count = 0 AndAlso DbLoader.LastStatus <> DbExecuteStatus.Ok Then
            ComboBoxDatabase.BeginInvoke(New InvokeDelegate(AddressOf DatabaseError))
        End If
    End Sub

    Private Sub DatabaseError()
        MsgBox(ConnectionStatusMessage, MsgBoxStyle.Exclamation, Me.ParentForm.Text)
        ' When the database can be typed, focus stays where it is. Otherwise focus moves to the
        ' field most likely to be wrong: the password under native authentication, or else the
        ' server.
        If ComboBoxDatabase.DropDownStyle = ComboBoxStyle.DropDown Then Exit Sub
        If Me.RadioButtonNativeAuth.Checked Then
            Me.TextBoxPassword.Select()
        ElseIf ComboBoxServer.Enabled Then
            ComboBoxServer.Select()
        End If
    End Sub


    Private Function GetTestConnection() As DbObjectConnection
        ' Builds a separate connection from the current string and directory, so the TextChanged
        ' handlers can apply uncommitted text without changing the shared connection.
        Dim checkConnection As New DbObjectConnection(ConnectionData.Connection.CurrentDirectory)
        checkConnection.ExcelConnectionString = ConnectionData.Connection.ExcelConnectionString
        Return checkConnection
    End Function

    Private Sub ComboBoxServer_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxServer.KeyPress
        ' For the DbServerType.Oracle server type, a typed backslash becomes a forward slash.
        If e.KeyChar = "\"c AndAlso ConnectionData.Connection.Provider.Server.ServerType = DbServerType.Oracle Then
            e.KeyChar = "/"c
        End If
    End Sub

    Private Sub ComboBoxServer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxServer.TextChanged
        ' Hidden pages ignore the text changes that binding and Reload cause while the page is
        ' being set up.
        If Not Me.Visible Then Exit Sub
        Dim checkConnection As DbObjectConnection = GetTestConnection()
        checkConnection.Server = ComboBoxServer.Text
        ' Updates StepComplete from the cache for the text as typed, before the binding commits it
        ' on validation.
        UpdateTestedConnectionStatus(checkConnection)
    End Sub

    Private Sub TextBoxUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxUserName.TextChanged
        If Not Me.Visible Then Exit Sub
        Dim checkConnection As DbObjectConnection = GetTestConnection()
        checkConnection.UserName = TextBoxUserName.Text
        UpdateTestedConnectionStatus(checkConnection)
    End Sub

    Private Sub TextBoxPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxPassword.TextChanged
        If Not Me.Visible Then Exit Sub
        Dim checkConnection As DbObjectConnection = GetTestConnection()
        checkConnection.Password = TextBoxPassword.Text
        UpdateTestedConnectionStatus(checkConnection)

        With checkConnection
            ' Repeats the DatabaseEnabled rule against the copy, so the database combo enables as
            ' soon as the typed password completes the server credentials.
            ComboBoxDatabase.Enabled = .Provider.Server.IsDatabaseSupported AndAlso String.IsNullOrEmpty(.Provider.DsnDatabase) _
                AndAlso .IsServerCredentialsOk AndAlso IsDatabaseSelected
        End With
    End Sub

    Private Sub ComboBoxDatabase_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxDatabase.TextChanged
        If Not Me.Visible Then Exit Sub
        Dim checkConnection As DbObjectConnection = GetTestConnection()
        ' An edit typed into the database combo is checked against the cache before it is
        ' committed.
        checkConnection.Database = ComboBoxDatabase.Text
        UpdateTestedConnectionStatus(checkConnection)
    End Sub

    Private Sub TextBoxFileName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFileName.TextChanged
        If Not Me.Visible Then Exit Sub
        Dim checkConnection As DbObjectConnection = GetTestConnection()
        ' Keeps StepComplete in step with a file name typed by hand, which is committed only on
        ' validation.
        checkConnection.FileName = TextBoxFileName.Text
        UpdateTestedConnectionStatus(checkConnection)
    End Sub

    ''' <summary>
    ''' Matches DatabaseError, so it can be posted with BeginInvoke.
    ''' </summary>
    Private Delegate Sub InvokeDelegate()
End Class

' Runs a two-step connection wizard: a provider page, then a database connection page, both hosted
' in PanelMiddle and sharing this form's ConnectionData instance. Form_Load adds the pages, fills
' the provider list, and skips straight to the connection page when the provider step is already
' complete. Back and Next move PageSelectedIndex, hide the old page and show the new one, then
' refresh the header labels and the button states. Pages call back into UpdateButtons and ShowHelp
' through delegates, and each page is auto-resized only the first time it is shown, until the set
' of resized pages is cleared.
Partial Public Class FormConnect

    Public Property ConnectionData As New DbConnectionData

    Private TabProvider As New PageProvider
    Private TabConnectDB As New PageConnectDB
    Private Pages As New List(Of PageBase)

    Private Sub LoadPages()
        For Each page In New PageBase() {TabProvider, TabConnectDB}
            LoadPage(page)
        Next
    End Sub

    Private Sub LoadPage(page As PageBase)
        ' Every page gets the same ConnectionData object, so a choice made on one page is seen by
        ' the next.
        page.ConnectionData = ConnectionData
        page.UpdateButtons = AddressOf UpdateButtons
        page.ShowHelp = AddressOf ShowHelp
        page.Dock = DockStyle.Fill
        page.Visible = False
        PanelMiddle.Controls.Add(page)
    End Sub

    Public Property SelectedPage As PageBase
        Get
            Return _SelectedPage
        End Get
        Set(value As PageBase)
            Me._SelectedPage = value
            ' IndexOf gives -1 if the page is not in Pages, which would leave Back and Next
            ' computing from an invalid index.
            _PageSelectedIndex = Pages.IndexOf(Me._SelectedPage)
        End Set
    End Property

    Private _SelectedPage As PageBase
    Private _PageSelectedIndex As Integer

    Public Property PageSelectedIndex As Integer
        Get
            Return _PageSelectedIndex
        End Get
        Set(value As Integer)
            _PageSelectedIndex = value
            ' Pages.Item throws for an index outside 0 to Pages.Count - 1, so callers must stay
            ' inside that range.
            _SelectedPage = Pages.Item(_PageSelectedIndex)
        End Set
    End Property

    Private Sub LoadModePages()
        Pages.Clear()
        Pages.AddRange(New PageBase() {TabProvider, TabConnectDB})
        ' This resets the selection to the first page, which also resets PageSelectedIndex to 0.
        SelectedPage = Pages.Item(0)
    End Sub

    Private Sub UpdateLabels()
        Select Case SelectedPage.Name

            Case TabProvider.Name
                LabelPageName.Text = LocalizationManager.GetString("Select Provider")
                LabelPageInfo.Text = LocalizationManager.GetString("Select an appropriate provider to connect to a data source")

            Case TabConnectDB.Name
                LabelPageName.Text = LocalizationManager.GetString("Connect to Database")
                LabelPageInfo.Text = LocalizationManager.GetString("Enter the information required to connect to a database")

        End Select
    End Sub

    Private ResizedTabs As New HashSet(Of String)

    Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Mono scales the form but not its MinimumSize, to which the connect page shrinks it.
        MinimumSize = Size

        ' Pages must be hosted and wired before LoadModePages selects one and before any of them
        ' is reloaded.
        LoadPages()
        LoadModePages()

        ' The provider list is filled before TabProvider.Reload, which presumably reads it.
        LoadProviders()
        TabProvider.Reload()

        LocalizationManager.Load(Me)
        Me.Text = "gConnectionManager"

        ' When the stored connection already settles the provider, the wizard opens on the
        ' connection page instead of the first page.
        If TabProvider.StepComplete Then
            Cursor = Cursors.WaitCursor
            ' The Finally block restores the cursor even if Reload throws.
            Try
                TabConnectDB.Reload()
            Finally
                Cursor = Cursors.Default
            End Try
            SelectedPage = TabConnectDB
        End If

        UpdateLabels()
        UpdateButtons()

        SelectedPage.Visible = True
        ResizeTab()
    End Sub

    Friend Sub LoadProviders()
        ' An already-filled list is left alone, so a second call does not add duplicate entries.
        If TabProvider.ProviderList.Count > 0 Then
            Return
        End If

        Cursor = Cursors.WaitCursor
        Try
            LoadProviders(TabProvider.ProviderList)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Friend Shared Sub LoadProviders(list As System.Collections.IList)
        Dim providers As List(Of DbProvider) = New List(Of DbProvider)()
        providers.AddRange(DbProviders.ProviderList())
        ' The list is sorted before filtering, so the display order follows DbProviderComparer.
        providers.Sort(New DbProviderComparer())
        ' This provider is made visible in the wizard before filtering, so it is listed whenever
        ' it is installed.
        DbProviders.SqlServerNetProvider.ShowInConnectionWizard = True

        For Each provider In providers
            ' Only providers that are both visible in the wizard and installed are wrapped and
            ' added.
            If provider.ShowInConnectionWizard AndAlso
                provider.Installed Then
                list.Add(New DbProviderInfo(provider))
            End If
        Next
    End Sub

    Private Sub ButtonCancel_Click(sender As Object, e As EventArgs) Handles ButtonCancel.Click
        Close()
    End Sub

    Private Sub ButtonBack_Click(sender As Object, e As EventArgs) Handles ButtonBack.Click
        Select Case SelectedPage.Name

            Case TabConnectDB.Name
                ' Leaving the connection page clears the record of resized pages, so the next page
                ' shown resizes again.
                ResizedTabs.Clear()

        End Select

        PageSelectedIndex = PageSelectedIndex - 1

        Select Case SelectedPage.Name
        End Select

        UpdateLabels()
        UpdateButtons()

        ' The page just left sits one index above the new selection.
        Pages.Item(PageSelectedIndex + 1).Visible = False
        SelectedPage.Visible = True

        ResizeTab()
    End Sub

    Private Sub ButtonNext_Click(sender As Object, e As EventArgs) Handles ButtonNext.Click
        ' Confirm gates navigation, so the wizard only advances once the current page accepts its
        ' input.
        If SelectedPage.Confirm() Then
            Select Case SelectedPage.Name
            Case TabProvider.Name

            Case TabConnectDB.Name
                ResizedTabs.Clear()

            End Select

            PageSelectedIndex = PageSelectedIndex + 1

            Select Case SelectedPage.Name

                Case TabProvider.Name

                Case TabConnectDB.Name

            End Select
            ' The new page is reloaded before UpdateButtons, so StepComplete reflects its fresh
            ' state.
            SelectedPage.Reload()

            UpdateLabels()
            UpdateButtons()

            Pages.Item(PageSelectedIndex - 1).Visible = False
            SelectedPage.Visible = True

            ResizeTab()
        End If
    End Sub

    Private Sub ButtonFinish_Click(sender As Object, e As EventArgs) Handles ButtonFinish.Click
        If SelectedPage.Confirm() Then
            Close()
        End If
    End Sub

    Private Sub ResizeTab()
        Dim tab = SelectedPage.Name
        ' Keyed by page name, so AutoResize runs once per page until ResizedTabs is cleared.
        If ResizedTabs.Contains(tab) Then
            Return
        End If
        ResizedTabs.Add(tab)
        SelectedPage.AutoResize()
    End Sub

    Private Sub UpdateButtons()
        ButtonBack.Enabled = PageSelectedIndex > 0
        ' With two pages: at index 0, with the step complete and HasNextStep True, Next is enabled
        ' and Finish is disabled; at index 1, 1 < 1 is False, so only Finish can be enabled.
        ButtonNext.Enabled = SelectedPage.StepComplete AndAlso PageSelectedIndex < Pages.Count - 1 AndAlso SelectedPage.HasNextStep
        ButtonFinish.Enabled = SelectedPage.StepComplete AndAlso (PageSelectedIndex = Pages.Count - 1 OrElse Not SelectedPage.HasNextStep)
    End Sub

    Private Sub ShowHelp()
        AppHelp.ShowHelp(Nothing, HelpNavigator.TopicId, GetTopicID())
    End Sub

    Private Function GetTopicID() As String
        If SelectedPage.Name = TabConnectDB.Name Then
            ' On the connection page, the help topic depends on the selected provider's server
            ' type, and any type not listed throws.
            Select Case ConnectionData.Connection.Provider.Server.ServerType
                Case DbServerType.SqlServer
                    Return "1021"
                Case DbServerType.Oracle
                    Return "1022"
                Case DbServerType.DB2
                    Return "1023"
                Case DbServerType.SqlServerCE
                    Return "1024"
                Case DbServerType.MySql
                    Return "1025"
                Case DbServerType.NuoDB
                    Return "1028"
                Case Else
                    Throw New UnsupportedDbFeaturesException(ConnectionData.Connection.Provider.Server.ServerType)
            End Select
        Else
            ' Generic Wizard Help
            Return "1001"
        End If

    End Function

    Private Sub Form_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        ShowHelp()
        ' Cancelling the event stops the form from entering its default help mode after our help
        ' is shown.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        ShowHelp()
        ' Marking the request handled keeps it from also going to parent controls.
        hlpevent.Handled = True
    End Sub

    Private Sub ButtonHelp_Click(sender As Object, e As EventArgs) Handles ButtonHelp.Click
        ShowHelp()
    End Sub

End Class

' A page that lists DbProviderInfo entries in a grid bound to ProviderList and applies the chosen
' entry to the shared ConnectionData.Connection. Reload binds the list only once, and
' VisibleChanged selects the row that matches the current provider. Confirm passes the selected
' entry to ChangeProvider, which swaps the provider or restores the connection string remembered
' for the server type. It then calls LoadFromDSN to copy DSN settings over the connection.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.Common

Public Class PageProvider
    Inherits PageBase

    Friend Overrides Sub AutoResize()
        FormService.ResizeFormByDataGridView(Me.ParentForm(), Me.TableProviders)
    End Sub

    Friend Overrides Function Confirm() As Boolean
        ChangeProvider(Me.SelectedProvider())
        Return True
    End Function

    Private Function SelectedProvider() As DbProvider
        ' There are three fallbacks: an empty grid gives SqlServerOleDbProvider, no selection
        ' gives the first list entry, and otherwise the entry at the selected row is used. Rows
        ' map one-to-one to ProviderList because the list is the grid's DataSource.
        If Me.TableProviders.Rows.Count = 0 Then Return DbProviders.SqlServerOleDbProvider
        If Me.TableProviders.SelectedRows.Count = 0 Then Return Me.ProviderList.Item(0).Provider
        Return Me.ProviderList.Item(Me.TableProviders.SelectedRows(0).Index).Provider
    End Function

    Friend Overrides Sub Reload()
        ' A DataSource that is already set means the page is bound, so returning keeps the Text
        ' binding from being added again.
        If Me.TableProviders.DataSource IsNot Nothing Then Return
        Me.TableProviders.AutoGenerateColumns = False
        Me.TableProviders.DataSource = Me.ProviderList
        Me.TextBoxProviderComment.DataBindings.Add("Text", Me.ProviderList, "Message")
        ' A specific provider is replaced by its generic one, with the IDs compared
        ' case-insensitively.
        If Not String.Equals(ConnectionData.Connection.Provider.ProviderID, ConnectionData.Connection.Provider.ProviderGenericID, StringComparison.OrdinalIgnoreCase) Then
            ConnectionData.Connection.Provider = DbProviders.GetProvider(ConnectionData.Connection.Provider.ProviderGenericID)
        End If
        ' The step is complete only when providers exist and the current provider is initialized.
        Me.StepComplete = Me.ProviderList.Count > 0 AndAlso ConnectionData.Connection.Provider.ProviderType <> DbProviderType.NotInitialized
    End Sub

    Private Sub PageProvider_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyClass.VisibleChanged
        If Not Me.Visible OrElse Me.TableProviders.RowCount = 0 Then Return
        ' Index 0 also stands for "not found", so a miss or a match at row 0 falls through to the
        ' search by ProviderType; if that also fails, row 0 is selected.
        Dim index As Integer = 0
        For i As Integer = 0 To Me.ProviderList.Count - 1
            If DbProvider.Equals(Me.ProviderList.Item(i).Provider, ConnectionData.Connection.Provider) Then
                index = i
                Exit For
            End If
        Next

        If index = 0 Then
            For i As Integer = 0 To Me.ProviderList.Count - 1
                If Me.ProviderList.Item(i).Provider.ProviderType = ConnectionData.Connection.Provider.ProviderType Then
                    index = i
                    Exit For
                End If
            Next
        End If

        ' Scrolling before selecting keeps the selected row in view.
        Me.TableProviders.FirstDisplayedScrollingRowIndex = index
        Me.TableProviders.Rows(index).Selected = True
        Me.TextBoxProviderComment.Text = Me.ProviderList.Item(Me.TableProviders.SelectedRows(0).Index).Message

        Me.StepComplete = True
    End Sub

    Private Sub TableProviders_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TableProviders.SelectionChanged

    End Sub

    Private ReadOnly _ProviderList As New BindingList(Of DbProviderInfo)
    Friend ReadOnly Property ProviderList() As BindingList(Of DbProviderInfo)
        Get
            Return Me._ProviderList
        End Get
    End Property

    ''' <summary>
    ''' Keeps the last ExcelConnectionString for each server type, so switching back to a server
    ''' type restores it.
    ''' </summary>
    Private LastConnectionStrings As New Dictionary(Of DbServerType, String)
    Friend Sub ChangeProvider(ByVal provider As DbProvider)
        Debug.Write("ChangeProvider(" & provider.ProviderID & ") - ")
        With ConnectionData.Connection

            ' The current string is saved under the outgoing provider's server type before
            ' anything changes.
            If Not String.IsNullOrEmpty(.ExcelConnectionString) Then
                LastConnectionStrings(.Provider.Server.ServerType) = .ExcelConnectionString
            End If

            ' On the same server the connection string is kept and only the provider is swapped.
            If DbServer.Equals(.Provider.Server, provider.Server) Then
                .Provider = provider
                Debug.WriteLine("Same server - change the provider but keep the server!")
            Else
                If LastConnectionStrings.ContainsKey(provider.Server.ServerType) Then
                    .ExcelConnectionString = LastConnectionStrings(provider.Server.ServerType)
                    Debug.WriteLine("Different server - restore from last connection string")
                Else
                    ' On the first use of a server type the string is seeded with the provider ID,
                    ' and MySql also gets localhost and root.
                    .ExcelConnectionString = provider.ProviderID
                    Debug.WriteLine("Different server - first use of server type")

                    Select Case provider.Server.ServerType
                        Case DbServerType.MySql
                            .Server = "localhost"
                            .UserName = "root"
                    End Select

                End If
            End If

            Me.LoadFromDSN()

        End With
    End Sub

    ''' <summary>
    ''' Returns unless the provider is a DSN; after that, each non-empty DSN value overrides the
    ''' connection. Integrated security sets the flag and leaves the user name and password as they
    ''' are. A changed user name clears the password, and the DSN password then replaces it if one
    ''' is given.
    ''' </summary>
    Private Sub LoadFromDSN()
        With ConnectionData

            If Not .Connection.Provider.IsDsn Then
                Debug.WriteLine(" - Is not DSN, Done")
                Return
            End If

            Dim value As String = .Connection.Provider.DsnServer
            If Not String.IsNullOrEmpty(value) Then .Connection.Server = value

            If .Connection.Provider.DsnIntegratedSecurity Then
                Debug.WriteLine(" - Integrated Security")
                .Connection.IntegratedSecurity = True
            Else
                value = .Connection.Provider.DsnUserName
                If Not String.IsNullOrEmpty(value) Then
                    If .Connection.UserName <> value Then
                        .Connection.UserName = value
                        .Connection.Password = Nothing
                    End If
                End If
                value = .Connection.Provider.DsnPassword
                If Not String.IsNullOrEmpty(value) Then
                    .Connection.Password = value
                End If
            End If

            value = .Connection.Provider.DsnDatabase
            If Not String.IsNullOrEmpty(value) Then .Connection.Database = value

        End With
    End Sub

End Class

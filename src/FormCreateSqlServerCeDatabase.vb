''' <summary>
''' Shows a dialog that gathers a file name, password, collation, case sensitivity and encryption
''' mode for a new SQL Server Compact database, then creates it. The text boxes, collation list and
''' check box are data-bound to the public properties, so the properties change as the controls
''' validate. The caller sets Provider, InitialDirectory and TopicId before showing the form; Load
''' then fills the lists and bindings. OK runs the checks in a fixed order, completes the file name,
''' deletes an existing file if overwriting was chosen, builds ConnectionString and passes it to
''' DbSqlCeHelper.CreateDatabase. The dialog closes with OK only when creation succeeds.
''' </summary>
Public Class FormCreateSqlServerCeDatabase

    Public Property Provider() As DbProvider

    Public Property TopicId() As String

    Public Property InitialDirectory() As String
    Public Property Filter() As String
    Public Property FileName() As String
    Public Property Password() As String
    Public Property IsCaseSensitive() As Boolean
    Public Property Collation() As Integer
    Public Property EncryptionMode() As String

    ''' <summary>
    ''' Example: "mydb" with "C:\data" gets ".sdf" first and, having no folder, becomes
    ''' "C:\data\mydb.sdf"; "C:\x\a" only gains the extension. The Path calls throw on invalid path
    ''' characters, so callers check the name first.
    ''' </summary>
    Private Shared Function GetFullFileName(ByVal fileName As String, ByVal currentDirectory As String) As String
        If String.IsNullOrEmpty(System.IO.Path.GetExtension(fileName)) Then
            fileName = System.IO.Path.ChangeExtension(fileName, ".sdf")
        End If
        If String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(fileName)) AndAlso Not String.IsNullOrEmpty(currentDirectory) Then
            fileName = System.IO.Path.Combine(currentDirectory, fileName)
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Encrypt, Encryption mode and Password are appended only for a non-empty Password. Example
    ''' without one: "Data Source=C:\db\a.sdf;LCID=1033;Case Sensitive=False". The file name and
    ''' password are quoted where they hold a quote or a semicolon.
    ''' </summary>
    Public ReadOnly Property ConnectionString() As String
        Get
            Dim strb As New System.Text.StringBuilder
            System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(strb, "Data Source", FileName)
            ' Collation is the LCID held by the bound collation list and defaults to 1033 from
            ' Load.
            strb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, ";LCID={0}", Collation)
            strb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, ";Case Sensitive={0}", IsCaseSensitive)
            If Not String.IsNullOrEmpty(Password) Then
                strb.Append(";Encrypt=True")
            End If
            If Not String.IsNullOrEmpty(Password) Then
                ' EncryptionMode is set by the OK handler just before this property is read, so it
                ' matches the combo box at that moment.
                strb.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, ";Encryption mode={0}", EncryptionMode)
            End If
            If Not String.IsNullOrEmpty(Password) Then
                System.Data.Common.DbConnectionStringBuilder.AppendKeyValuePair(strb, "Password", Password)
            End If
            Return strb.ToString
        End Get
    End Property


    Private Sub FormCreateSqlServerCeDatabase_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Load runs when the form is shown, so any Filter or Collation the caller set before that
        ' is replaced here.
        Filter = "Microsoft SQL Server Compact Databases (*.sdf)|*.sdf|All files (*.*)|*.*"
        Collation = 1033
        LoadCollations()
        ' The data source is set before the SelectedValue binding is added, so the binding can
        ' match the Collation value to a culture's LCID.
        ComboBoxCollation.DataSource = Me.CollationsList
        ComboBoxCollation.DisplayMember = "DisplayName"
        ComboBoxCollation.ValueMember = "LCID"

        ' Starts with all three modes; UpdateEncryptionMode uses the count of two or three to tell
        ' whether "UNENCRYPTED" is at index 0.
        ComboBoxEncryptionMode.Items.Add("UNENCRYPTED")
        ComboBoxEncryptionMode.Items.Add("Platform Default")
        ComboBoxEncryptionMode.Items.Add("Engine Default")

        TextBoxFileName.DataBindings.Add("Text", Me, "FileName")
        TextBoxPassword.DataBindings.Add("Text", Me, "Password")
        ComboBoxCollation.DataBindings.Add("SelectedValue", Me, "Collation")
        CheckBoxCaseSensitive.DataBindings.Add("Checked", Me, "IsCaseSensitive")

        ' When no culture matches Collation, the first item in the list is picked.
        If ComboBoxCollation.SelectedIndex < 0 Then
            ComboBoxCollation.SelectedIndex = 0
        End If
        UpdateEncryptionMode()
        ' Localization runs last, after every control has its items and bindings.
        LocalizationManager.Load(Me)
    End Sub

    Private CollationsList As New ComponentModel.BindingList(Of System.Globalization.CultureInfo)

    Private Sub LoadCollations()
        Dim cultures As System.Globalization.CultureInfo() = System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures)
        ' The comparer is given the EnglishName property, so the list order follows the English
        ' culture names.
        Array.Sort(cultures, New NamePropertyComparer(Of System.Globalization.CultureInfo)("EnglishName"))
        Dim culture As System.Globalization.CultureInfo
        For Each culture In cultures
            CollationsList.Add(culture)
        Next
    End Sub

    Private Sub ButtonBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBrowse.Click
        OpenFileDialog1.FileName = FileName
        ' A folder already set on the dialog by an earlier browse is kept. Otherwise
        ' InitialDirectory is used when FileName is empty, holds invalid path characters or has no
        ' folder part, and the folder of FileName is used in every other case.
        If Not String.IsNullOrEmpty(OpenFileDialog1.InitialDirectory) Then
        ElseIf String.IsNullOrEmpty(FileName) OrElse (FileName.IndexOfAny(System.IO.Path.GetInvalidPathChars()) >= 0) OrElse String.IsNullOrEmpty(System.IO.Path.GetDirectoryName(FileName)) Then
            OpenFileDialog1.InitialDirectory = InitialDirectory
        Else
            OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(FileName)
        End If
        OpenFileDialog1.Filter = Filter
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.RestoreDirectory = False
        OpenFileDialog1.Multiselect = False
        ' Turning off the existence check lets the user name a database file that does not exist
        ' yet.
        OpenFileDialog1.CheckFileExists = False
        If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            FileName = OpenFileDialog1.FileName
            ' A name chosen without an extension gets ".sdf", as GetFullFileName does.
            If String.IsNullOrEmpty(System.IO.Path.GetExtension(FileName)) Then
                FileName = System.IO.Path.ChangeExtension(FileName, ".sdf")
            End If
            If System.IO.Path.GetDirectoryName(FileName) = InitialDirectory Then
                ' The text box is written so that it shows the name with the added extension.
                TextBoxFileName.Text = FileName
            Else
                TextBoxFileName.Text = FileName
            End If
        End If
    End Sub

    ''' <summary>
    ''' With no password, "UNENCRYPTED" is put back at index 0 and is the only choice selected. With
    ''' a password, it is removed and the first remaining mode is selected, so each validation of
    ''' the password resets the user's choice.
    ''' </summary>
    Private Sub UpdateEncryptionMode()
        If String.IsNullOrEmpty(TextBoxPassword.Text) Then
            If ComboBoxEncryptionMode.Items.Count = 2 Then
                ComboBoxEncryptionMode.Items.Insert(0, "UNENCRYPTED")
            End If
            ComboBoxEncryptionMode.SelectedIndex = 0
        Else
            If ComboBoxEncryptionMode.Items.Count = 3 Then
                ComboBoxEncryptionMode.Items.RemoveAt(0)
            End If
            ComboBoxEncryptionMode.SelectedIndex = 0
        End If
    End Sub

    Private Sub TextBoxPassword_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxPassword.Validated
        UpdateEncryptionMode()
    End Sub


    Private Shared Function IsValidFileName(ByVal fileName As String) As Boolean
        Try
            If String.IsNullOrEmpty(fileName) Then
                Return False
            ElseIf fileName.IndexOfAny(New Char() {";"c}) > 0 Then
                Return False
            ElseIf Not String.Equals(fileName, String.Join("", fileName.Split(System.IO.Path.GetInvalidPathChars)), StringComparison.Ordinal) Then
                Return False
            ElseIf (New System.IO.FileInfo(fileName)) Is Nothing Then
                Return False
            Else
                Return True
            End If
        Catch ex As ArgumentException
        Catch ex As System.IO.PathTooLongException
        Catch ex As NotSupportedException
        End Try
        Return False
    End Function

    Private Function CheckFileName() As Boolean
        If String.IsNullOrEmpty(TextBoxFileName.Text) Then
            MsgBox(LocalizationManager.GetString("The file name cannot be empty. Provide a file name to create a database."), MsgBoxStyle.Critical, Text)
            Return False
        ElseIf Not IsValidFileName(TextBoxFileName.Text) Then
            MsgBox(LocalizationManager.GetString("The file name is incorrect. Provide a valid file name to create a database."), MsgBoxStyle.Critical, Text)
            Return False
        Else
            Return True
        End If
    End Function

    Private Function CheckOverwriteFile() As Boolean
        ' FileName is already the full path here, while the message shows the name as typed.
        If Not CheckBoxOvewriteFile.Checked AndAlso System.IO.File.Exists(FileName) Then
            MsgBox(LocalizationManager.GetString("File '{0}' already exist. Try using a different database name.", TextBoxFileName.Text), MsgBoxStyle.Critical, Text)
            Return False
        Else
            Return True
        End If
    End Function

    Private Function CheckPassword() As Boolean
        If Not String.Equals(TextBoxPassword.Text, TextBoxConfirmPassword.Text, StringComparison.Ordinal) Then
            MsgBox(LocalizationManager.GetString("The passwords you typed do not match. Type the new password in both text boxes."), MsgBoxStyle.Critical, Text)
            Return False
        Else
            Return True
        End If
    End Function

    Private Function ConfirmEmptyPassword() As Boolean
        If String.IsNullOrEmpty(TextBoxPassword.Text) Then
            If MsgBox(LocalizationManager.GetString("Are you sure you want to create a database without password protection?"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Text) = MsgBoxResult.No Then
                Return False
            End If
        End If
        Return True
    End Function

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        If Not CheckFileName() Then
            TextBoxFileName.Focus()
            Return
        End If
        ' This runs only after CheckFileName, because the Path calls throw on invalid names, and
        ' before the overwrite check, so a relative name resolves against InitialDirectory.
        FileName = GetFullFileName(FileName, InitialDirectory)

        If Not CheckOverwriteFile() Then
            TextBoxFileName.Focus()
            Return
        End If

        If Not CheckPassword() Then
            TextBoxPassword.Focus()
            Return
        End If

        ' A blank password asks for confirmation, and answering No keeps the dialog open.
        If Not ConfirmEmptyPassword() Then
            TextBoxPassword.Focus()
            Return
        End If

        ' EncryptionMode must be set before ConnectionString is read below.
        EncryptionMode = If(String.IsNullOrEmpty(Password), Nothing, ComboBoxEncryptionMode.SelectedItem.ToString())

        ' The old file is deleted only after every check and confirmation has passed, so an
        ' earlier return leaves it in place.
        If CheckBoxOvewriteFile.Checked AndAlso System.IO.File.Exists(FileName) Then
            Try
                System.IO.File.Delete(FileName)
            Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ' A locked or read-only file is reported and the dialog stays open.
                MsgBox(ex.Message, MsgBoxStyle.Critical, Text)
                Return
            End Try
        End If

        ' When creation fails, the error has already been shown and the dialog stays open.
        If Not CreateDatabase(Provider.ProviderName, ConnectionString) Then
            Return
        End If

        ' The text box is written directly so that closing, which validates it, keeps the full name.
        TextBoxFileName.Text = FileName
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        Close()
    End Sub

    Private Sub Form_HelpButtonClicked(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked
        AppHelp.ShowHelp(Nothing, Windows.Forms.HelpNavigator.TopicId, TopicId)
        ' Cancelling stops the form from switching to the question-mark help cursor after the
        ' topic is shown.
        e.Cancel = True
    End Sub

    Private Sub Form_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles Me.HelpRequested
        AppHelp.ShowHelp(Nothing, Windows.Forms.HelpNavigator.TopicId, TopicId)
        ' Marking the event handled keeps it from reaching the parent control as well.
        hlpevent.Handled = True
    End Sub

    Friend Function CreateDatabase(ByVal providerName As String, ByVal connectionString As String) As Boolean
        Dim errorMessage As String = Nothing
        ' The helper fills errorMessage when it returns False, and that text is shown unchanged.
        If Not DbSqlCeHelper.CreateDatabase(providerName, connectionString, errorMessage) Then
            MsgBox(errorMessage, MsgBoxStyle.Critical, Text)
            Return False
        End If
        Return True
    End Function

End Class

' Loads the connection strings of any application configuration file into a DataTable and writes
' the user's edits back to it. OpenConfiguration shapes and clears the table, then reads the
' standard connectionStrings section as enabled rows and a custom disabledConnectionStrings
' section as disabled rows. It accepts changes so that later row states reflect only user edits.
' SaveConfiguration matches each file entry with its row through the row's original section and
' name, then removes, moves or updates the entry, adds rows not yet matched, applies or removes
' protection, and saves. The protection provider name travels ByRef: it is read from a protected
' section on load and applied to both sections on save.
Imports System
Imports System.Data
Imports System.Configuration

Public NotInheritable Class ConnectionConfiguration
    ''' <summary>
    ''' Caption used for the warning boxes shown while opening the file or reading the disabled
    ''' section.
    ''' </summary>
    Friend Shared Property AppTitle() As String = "gConnectionManager"
    Private Const ConnectionStringsSectionName As String = "connectionStrings"
    ''' <summary>
    ''' Custom section of the same ConnectionStringsSection type that holds disabled connections;
    ''' SaveConfiguration creates it when absent and removes it again when it ends up empty.
    ''' </summary>
    Private Const DisableConnectionStringsSectionName As String = "disabledConnectionStrings"
    Friend Const DataProtectionConfigurationProvider As String = "DataProtectionConfigurationProvider"
    ''' <summary>
    ''' Provider name that AddUserProtectProvider registers in the file itself before any section is
    ''' protected with it.
    ''' </summary>
    Friend Const UserProtectionConfigurationProvider As String = "UserDataProtectionConfigurationProvider"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' With an empty file name the table is still cleared, but protectionProviderName keeps its old
    ''' value; configuration errors raised while reading are shown as a warning, leaving whatever
    ''' rows were already added.
    ''' </summary>
    Friend Shared Sub OpenConfiguration(ByVal fileName As String, ByVal dt As DataTable, ByRef protectionProviderName As String)
        InitializeTable(dt)
        If String.IsNullOrEmpty(fileName) Then
            Return
        End If
        ' Reset because AddConnections only fills the name while it is empty, so a provider from a
        ' previously opened file would otherwise stick.
        protectionProviderName = Nothing

        Try
            ' Crear instancia del objeto Configuration
            Dim fileMap As New ExeConfigurationFileMap()
            fileMap.ExeConfigFilename = fileName

            Dim config As Configuration
            config = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)

            Dim csSection As ConnectionStringsSection = config.ConnectionStrings
            Dim csDisableSection As ConnectionStringsSection = FindDisableConnectionStringsSection(config, DisableConnectionStringsSectionName)
            ' Enabled entries are read first, so if both sections are protected, the provider of
            ' connectionStrings is the one reported.
            AddConnections(dt, csSection, True, protectionProviderName)
            AddConnections(dt, csDisableSection, False, protectionProviderName)
            ' Marks every loaded row Unchanged so SaveConfiguration can read Original values and
            ' treat only rows added later as Added.
            dt.AcceptChanges()

        Catch ex As ConfigurationErrorsException
            ' Algo salió mal, mostrar mensaje de advertencia
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, AppTitle)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the table back to the file and, on success, reloads the table from the saved file,
    ''' which also resets row states and refreshes the provider name.
    ''' </summary>
    Friend Shared Sub SaveConfiguration(ByVal fileName As String, ByVal dt As DataTable, ByRef protectionProviderName As String)

        If String.IsNullOrEmpty(fileName) Then
            Return
        End If

        ' Keys join the original section and original name, e.g. an originally enabled row named
        ' Main becomes "connectionStrings+Main"; Added rows have no Original version, so they are
        ' left to the final adding loop.
        Dim rowsUpdated As New Dictionary(Of String, DataRow)
        Dim row As DataRow
        For Each row In dt.Rows
            Select Case row.RowState
                Case DataRowState.Unchanged, DataRowState.Deleted, DataRowState.Modified
                    ' The Original Enabled value tells which section the entry was loaded from,
                    ' even if the user has since toggled it.
                    rowsUpdated((If(CBool(row("Enabled", DataRowVersion.Original)), ConnectionStringsSectionName, DisableConnectionStringsSectionName)) & "+" & row("Name", DataRowVersion.Original).ToString()) = row
            End Select
        Next

        Try
            Dim fileMap As New ExeConfigurationFileMap()
            fileMap.ExeConfigFilename = fileName

            Dim config As Configuration
            config = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)

            If String.IsNullOrEmpty(protectionProviderName) Then
                ' Las conexiones se grabarán sin encriptación
            Else
                ' Only the user-level provider has to be added to the file's configProtectedData
                ' section; other names are passed to ProtectSection as they are.
                If String.Equals(protectionProviderName, DataProtectionConfigurationProvider) Then
                    ' Las conexiones se grabarán usando el proveedor de encriptación: DataProtectionConfigurationProvider
                ElseIf String.Equals(protectionProviderName, UserProtectionConfigurationProvider) Then
                    ' Las conexiones se grabarán usando el proveedor de encriptación: UserDataProtectionConfigurationProvider
                    AddUserProtectProvider(config)
                End If
            End If

            ' Actualizamos las secciones de la base de datos
            Dim csSection As ConnectionStringsSection = config.ConnectionStrings
            Dim csDisableSection As ConnectionStringsSection = FindDisableConnectionStringsSection(config, DisableConnectionStringsSectionName)
            ' Creating the section when missing lets both sections go through the same loop; it is
            ' removed again below if nothing ends up in it.
            If csDisableSection Is Nothing Then
                csDisableSection = New ConnectionStringsSection()
                config.Sections.Add(DisableConnectionStringsSectionName, csDisableSection)
            End If
            ' Case-insensitive set of section+name keys already present in the file after
            ' updating; the adding loop skips rows whose key is here.
            Dim processedConnectionStrings As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim section As ConnectionStringsSection
            For Each section In {csSection, csDisableSection}
                Dim sectionName As String = section.SectionInformation.SectionName
                ' Protection is set or cleared on both sections on every save, so a change of
                ' provider in the table applies to the whole file.
                If Not String.IsNullOrEmpty(protectionProviderName) Then
                    section.SectionInformation.ProtectSection(protectionProviderName)
                ElseIf section.SectionInformation.IsProtected Then
                    section.SectionInformation.UnprotectSection()
                End If
                Dim csSetting As ConnectionStringSettings
                Dim i As Integer
                ' Walks backwards so RemoveAt(i) only shifts entries that have already been
                ' visited.
                For i = section.ConnectionStrings.Count - 1 To 0 Step -1
                    csSetting = section.ConnectionStrings(i)
                    If String.IsNullOrEmpty(csSetting.ElementInformation.Source) AndAlso Not csSetting.ElementInformation.IsPresent Then
                        ' Este elemento lo hemos heredado de un fichero de configuración de nivel superior en la jerarquía de la aplicación
                        Continue For
                    End If
                    ' Mono writes a loaded section only when one of its entries is set, so an
                    ' untouched section would be dropped from the file.
                    csSetting.Name = csSetting.Name
                    Dim updatedRow As DataRow = Nothing
                    ' An entry with no matching original row is kept as it is and marked present,
                    ' so a new row with the same name in that section is not added twice.
                    If Not rowsUpdated.TryGetValue(sectionName & "+" & csSetting.Name, updatedRow) Then
                        processedConnectionStrings.Add(sectionName & "+" & csSetting.Name)
                    ElseIf updatedRow.RowState = DataRowState.Deleted Then
                        section.ConnectionStrings.RemoveAt(i)
                    ElseIf Not String.Equals(If(CBool(updatedRow("Enabled", DataRowVersion.Current)), ConnectionStringsSectionName, DisableConnectionStringsSectionName), sectionName, StringComparison.OrdinalIgnoreCase) Then
                        section.ConnectionStrings.RemoveAt(i)
                    ElseIf updatedRow.RowState = DataRowState.Modified Then
                        ' A row edited in place may be renamed, so the key recorded afterwards
                        ' uses the new name; a ConfigurationErrorsException here is shown and the
                        ' remaining entries are still processed.
                        Try
                            csSetting.Name = CStr(updatedRow("Name"))
                            csSetting.ProviderName = CStr(updatedRow("ProviderName"))
                            csSetting.ConnectionString = CStr(updatedRow("ConnectionString"))
                            processedConnectionStrings.Add(sectionName & "+" & csSetting.Name)
                        Catch ex As ConfigurationErrorsException
                            MsgBox(ex.Message)
                        End Try
                    Else
                        ' Unchanged rows keep their entry untouched.
                        processedConnectionStrings.Add(sectionName & "+" & csSetting.Name)
                    End If
                Next
            Next

            ' Actualizamos las conexiones que se hayan creado
            Dim targetSection As ConnectionStringsSection
            ' Adds rows created by the user and rows moved between sections, both of which have no
            ' key recorded yet.
            For Each row In dt.Rows
                If row.RowState = DataRowState.Deleted Then
                    ' La fila ha sido borrada
                    Continue For
                End If
                ' The current Enabled value picks the section the row should now be in.
                targetSection = If(CBool(row("Enabled")), csSection, csDisableSection)

                If processedConnectionStrings.Contains(targetSection.SectionInformation.SectionName & "+" & CStr(row("Name"))) OrElse row.RowState = DataRowState.Deleted Then
                    Continue For
                End If
                ' Agregar una conexión a la configuración
                Dim newCS As New ConnectionStringSettings(CStr(row("Name")), CStr(row("ConnectionString")), CStr(row("ProviderName")))
                targetSection.ConnectionStrings.Add(newCS)
                ' Recording the key keeps a second row with the same name and state from being
                ' added to the same section.
                processedConnectionStrings.Add(targetSection.SectionInformation.SectionName & "+" & newCS.Name)
            Next

            ' Keeps the file free of an empty custom section, including the one created above when
            ' it was missing.
            If csDisableSection.ConnectionStrings.Count = 0 Then
                config.Sections.Remove(DisableConnectionStringsSectionName)
            End If

            ' Save changes in the section
            config.Save()

        Catch ex As Exception
            ' The table is not reloaded, so the user's edits are kept.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return
        End Try

        ' Recargamos la configuración
        OpenConfiguration(fileName, dt, protectionProviderName)

    End Sub

    ''' <summary>
    ''' Replaces any provider with the same name in configProtectedData with a DPAPI provider that
    ''' uses user rather than machine protection; a ConfigurationErrorsException is ignored, so a
    ''' later ProtectSection call may fail and be reported by SaveConfiguration's handler.
    ''' </summary>
    Friend Shared Sub AddUserProtectProvider(ByVal config As Configuration)
        ' Agregar protección de datos a nivel de usuario
        Try
            Dim pcSection As ProtectedConfigurationSection = DirectCast(config.GetSection("configProtectedData"), ProtectedConfigurationSection)
            Dim newProvider As New ProviderSettings(UserProtectionConfigurationProvider, "System.Configuration.DpapiProtectedConfigurationProvider")
            newProvider.Parameters("description") = "Uses CryptProtectData and CryptUnProtectData Windows APIs to encrypt and decrypt"
            newProvider.Parameters("useMachineProtection") = "false"
            newProvider.Parameters("keyEntropy") = ""
            pcSection.Providers.Remove(UserProtectionConfigurationProvider)
            pcSection.Providers.Add(newProvider)
        Catch ex As ConfigurationErrorsException
            ' Algo salió mal, no hacemos nada
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the section is absent, is not a ConnectionStringsSection, or cannot be
    ''' read, warning the user only in that last case.
    ''' </summary>
    Private Shared Function FindDisableConnectionStringsSection(ByVal config As Configuration, ByVal sectionName As String) As ConnectionStringsSection
        Dim csSection As Object
        Try
            csSection = config.GetSection(sectionName)
        Catch ex As ConfigurationErrorsException
            MsgBox(LocalizationManager.GetString("The configuration file has the error in the {0} section:", New Object() {sectionName}) & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, AppTitle)
            Return Nothing
        End Try
        If csSection IsNot Nothing AndAlso TypeOf csSection Is ConnectionStringsSection Then
            Return DirectCast(csSection, ConnectionStringsSection)
        End If
        Return Nothing
    End Function

    Private Shared Sub AddConnections(ByVal dt As DataTable, ByVal section As ConnectionStringsSection, ByVal isEnabled As Boolean, ByRef protectionProviderName As String)
        If section Is Nothing Then
            Return
        End If
        ' The first protected section seen fills the provider name; later sections do not
        ' overwrite it.
        If section.SectionInformation.IsProtected AndAlso String.IsNullOrEmpty(protectionProviderName) Then
            protectionProviderName = section.SectionInformation.ProtectionProvider.Name
        End If
        Dim csSetting As ConnectionStringSettings
        Dim dr As DataRow
        If section.ConnectionStrings Is Nothing Then
            Return
        End If
        For Each csSetting In section.ConnectionStrings
            ' Sólo nos interesan las conexiones que vienen desde el fichero de configuración de la aplicación
            If String.IsNullOrEmpty(csSetting.ElementInformation.Source) AndAlso Not csSetting.ElementInformation.IsPresent Then
                Continue For
            End If
            ' Every column rejects nulls, so an entry missing a value makes Rows.Add throw; such
            ' entries, and rows breaking a constraint, are skipped without notice.
            dr = dt.NewRow
            dr("Enabled") = isEnabled
            dr("Name") = csSetting.Name
            dr("ProviderName") = csSetting.ProviderName
            dr("ConnectionString") = csSetting.ConnectionString
            Try
                dt.Rows.Add(dr)
            Catch ex As ConstraintException
            Catch ex As NoNullAllowedException
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns baseName followed by the smallest number from 1 to 10000 not already in the column,
    ''' e.g. names Conn1 and Conn3 give Conn2; matching is case-sensitive, and if all 10000 are
    ''' taken, baseName itself is returned.
    ''' </summary>
    Friend Shared Function GetNewName(ByVal dt As DataTable, ByVal columnName As String, ByVal baseName As String) As String
        ' Seleccionar los elementos
        Dim names As New HashSet(Of String)
        Dim dr As DataRow
        For Each dr In dt.Rows
            If Not IsDBNull(dr(columnName)) Then
                names.Add(CStr(dr(columnName)))
            End If
        Next

        Dim i As Integer
        For i = 1 To 10000
            If Not names.Contains(baseName & i.ToString("G", System.Globalization.CultureInfo.InvariantCulture)) Then
                Return baseName & i.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return baseName
    End Function

    ''' <summary>
    ''' Rows are always cleared, but the schema is built only for a table without columns, so a
    ''' table reused across loads keeps its columns.
    ''' </summary>
    Private Shared Sub InitializeTable(ByVal dt As DataTable)
        dt.Clear()
        If dt.Columns.Count > 0 Then
            Return
        End If
        With dt.Columns
            .AddRange(New DataColumn() {New DataColumn("ID", System.Type.GetType("System.Int32")), _
                    New DataColumn("Enabled", System.Type.GetType("System.Boolean")), _
                    New DataColumn("Name", System.Type.GetType("System.String")), _
                    New DataColumn("ProviderName", System.Type.GetType("System.String")), _
                    New DataColumn("ConnectionString", System.Type.GetType("System.String"))})
        End With
        ' ID is an auto-incremented primary key, so rows are identified by it rather than by Name,
        ' and duplicate names are accepted.
        dt.Columns(0).AutoIncrement = True
        dt.Columns(1).DefaultValue = False
        Dim dc As DataColumn
        For Each dc In dt.Columns
            ' Non-null columns are why AddConnections catches NoNullAllowedException.
            dc.AllowDBNull = False
        Next
        dt.PrimaryKey = New DataColumn() {dt.Columns(0)}
    End Sub

End Class

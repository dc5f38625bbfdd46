' Translates a WinForms or Office add-in user interface from plain "key=value" language files kept
' in the folder given by Path. Two shared, case-insensitive dictionaries hold the state. dicLoaded
' holds the current language, filled by Load(prefix, culture) or by the Save* walkers. dicDefault
' holds the original interface texts, captured the first time a translated value replaces them,
' plus strings registered through AddString. Form and ribbon walkers visit controls recursively
' and pass each text property to a load or save callback. Ribbon XML is translated by rewriting
' its label, screentip and supertip attributes. Save() writes both dictionaries back to a single
' sorted file.
Imports System.IO
Imports System.Text
Imports System.Globalization

Public NotInheritable Class LocalizationManager
    ''' <summary>
    ''' Original texts keyed the same way as dicLoaded. A key is added here only once, so later
    ''' language switches can still restore the design-time text.
    ''' </summary>
    Shared dicDefault As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Texts of the current language. Load(prefix, culture) clears and refills it, the Save walkers
    ''' add missing keys to it, and lookups always try it before dicDefault.
    ''' </summary>
    Shared dicLoaded As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Current interface culture. Load(prefix, culture) replaces it, and Save() uses its two-letter
    ''' code for the output file name.
    ''' </summary>
    Shared _CultureInfo As CultureInfo = New CultureInfo("EN-US")
    Public Shared Property CultureInfo() As CultureInfo
        Get
            Return _CultureInfo
        End Get
        Set(ByVal value As CultureInfo)
            _CultureInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Folder holding the language files. Load, Save and AvailableInterfaceCultures join it to file
    ''' names with a backslash.
    ''' </summary>
    Shared _Path As String = Application.StartupPath
    Public Shared Property Path As String
        Get
            Return _Path
        End Get
        Set(value As String)
            _Path = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the named culture, or the fallback when the name is null, empty or unknown. When no
    ''' fallback is given, the result is en-US. For example, an unknown name with a Nothing fallback
    ''' gives en-US.
    ''' </summary>
    Public Shared Function GetCultureInfoByName(ByVal name As String, ByVal defaultCultureInfo As CultureInfo) As CultureInfo
        Try
            If Not String.IsNullOrEmpty(name) Then
                Return New CultureInfo(name)
            End If
        Catch ex As System.Globalization.CultureNotFoundException

        Catch ex As System.ArgumentNullException

        End Try

        ' Reached when the name is empty or the culture constructor threw one of the two caught
        ' exceptions.
        If defaultCultureInfo IsNot Nothing Then
            Return defaultCultureInfo
        Else
            Return New CultureInfo("en-US")
        End If
    End Function

    ''' <summary>
    ''' Lists the neutral cultures that have a language file named prefix + culture name or prefix +
    ''' two-letter code + ".txt" in Path. English neutral cultures are included even without a file,
    ''' so there is at least one interface choice.
    ''' </summary>
    Public Shared Function AvailableInterfaceCultures(ByVal prefix As String) As IList(Of CultureInfo)
        Dim cultures As New List(Of CultureInfo)
        ' File names are compared without regard to case, matching how file names are looked up on
        ' Windows.
        Dim available As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim dir As New DirectoryInfo(Path)

        For Each fileInfo As FileInfo In dir.GetFiles(prefix + "*.txt")
            available.Add(fileInfo.Name)
        Next

        For Each itm As CultureInfo In CultureInfo.GetCultures(CultureTypes.NeutralCultures)
            If available.Contains(prefix + itm.Name & ".txt") OrElse available.Contains(prefix + itm.TwoLetterISOLanguageName & ".txt") OrElse itm.TwoLetterISOLanguageName = "en" Then
                ' Guards against adding the same culture twice.
                If Not cultures.Contains(itm) Then
                    cultures.Add(itm)
                End If
            End If
        Next

        Return cultures
    End Function

    ''' <summary>
    ''' Distinct cultures of the installed keyboard input languages, in the order the system reports
    ''' them.
    ''' </summary>
    Public Shared Function InstalledCultures() As IList(Of CultureInfo)
        Dim cultures As New List(Of CultureInfo)
        For Each itm As InputLanguage In InputLanguage.InstalledInputLanguages
            If Not cultures.Contains(itm.Culture) Then
                cultures.Add(itm.Culture)
            End If
        Next
        Return cultures
    End Function

    ''' <summary>
    ''' Makes cultureInfo current and rebuilds dicLoaded from its file. The full culture name is
    ''' tried first, then the two-letter code. For example, prefix "App_" with de-DE tries
    ''' "App_de-DE.txt" and then "App_de.txt". When neither file exists, dicLoaded is left empty, so
    ''' lookups fall back to dicDefault.
    ''' </summary>
    Public Shared Sub Load(ByVal prefix As String, ByVal cultureInfo As CultureInfo)
        _CultureInfo = cultureInfo
        dicLoaded.Clear()

        Dim fileName As String
        If File.Exists(Path & "\" & prefix & _CultureInfo.Name & ".txt") Then
            fileName = Path & "\" & prefix & _CultureInfo.Name & ".txt"
        ElseIf File.Exists(Path & "\" & prefix & _CultureInfo.TwoLetterISOLanguageName & ".txt") Then
            fileName = Path & "\" & prefix & _CultureInfo.TwoLetterISOLanguageName & ".txt"
        Else
            Return
        End If

        Dim separators As Char() = New Char() {"="c}
        Dim parts As String() = Nothing

        Try
            ' The reader starts as UTF-8 but honours a byte order mark if the file has one.
            Dim stream As New StreamReader(fileName, Encoding.UTF8, True)
            Try
                While stream.Peek() >= 0
                    ' Splits only at the first "=", so values may themselves contain "=". Lines
                    ' without "=" are ignored.
                    parts = stream.ReadLine().Split(separators, 2)
                    ' Keys starting with ";" are treated as comment lines. A later line with the
                    ' same key, compared without case, overwrites the earlier one.
                    If parts.Length > 1 And Not parts(0).StartsWith(";", StringComparison.Ordinal) Then
                        ' Literal "\r\n" sequences in the file become real line breaks.
                        dicLoaded(parts(0)) = parts(1).Replace("\r\n", vbCrLf)
                    End If
                End While
            Finally
                ' The reader is closed even when reading fails part way. Entries read before an
                ' IOException stay in dicLoaded.
                stream.Close()
            End Try
        Catch ex As IO.IOException

        End Try
    End Sub

    ''' <summary>
    ''' Writes every non-empty loaded entry, then every non-empty default whose key is not loaded.
    ''' The file therefore holds a complete key list that a translator can start from. Line breaks
    ''' of all three kinds are written back as literal "\r\n", so each entry stays on one line and
    ''' Load can read it back.
    ''' </summary>
    Public Shared Sub Save()
        Dim lines As New List(Of String)

        Dim loadedItem, defaultItem As KeyValuePair(Of String, String)

        For Each loadedItem In dicLoaded
            If Not String.IsNullOrEmpty(loadedItem.Value) Then
                lines.Add(String.Format(CultureInfo.InvariantCulture, "{0}={1}", loadedItem.Key, loadedItem.Value.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r\n").Replace(vbLf, "\r\n")))
            End If
        Next

        For Each defaultItem In dicDefault
            If Not dicLoaded.ContainsKey(defaultItem.Key) Then
                If Not String.IsNullOrEmpty(defaultItem.Value) Then
                    lines.Add(String.Format(CultureInfo.InvariantCulture, "{0}={1}", defaultItem.Key, defaultItem.Value.Replace(vbCrLf, "\r\n").Replace(vbCr, "\r\n").Replace(vbLf, "\r\n")))
                End If
            End If
        Next

        ' Sorting keeps keys of the same form or ribbon together in the written file.
        lines.Sort()

        ' The file is named from the two-letter code plus "_new" and has no prefix. For example,
        ' English culture gives "en_new.txt" in Path.
        Dim fileName As String = Path & "\" & CultureInfo.TwoLetterISOLanguageName & "_new.txt"
        Try
            System.IO.File.WriteAllLines(fileName, lines, Encoding.UTF8)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ' Registers a default text for this error, then shows the exception message in a
            ' warning box instead of throwing.
            AddString("SaveLanguageFileError", "It is an error due the saving of the language file\r\n{0}")
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "SaveLanguageFile")
        End Try
    End Sub

    ''' <summary>
    ''' Recursive walker that chooses which text property of a control to pass to func, then
    ''' descends into its children. Controls are identified by the full name of their runtime type,
    ''' and members are reached through late binding.
    ''' </summary>
    Private Shared Sub ApplyForm(ByVal formName As String, ByVal control As Object, ByVal func As ApplyFormFunc)
        Select Case control.GetType().ToString()
            Case "System.Windows.Forms.Button", "System.Windows.Forms.CheckBox", "System.Windows.Forms.RadioButton", "System.Windows.Forms.Label", "System.Windows.Forms.GroupBox", "System.Windows.Forms.TabPage", "System.Windows.Forms.LinkLabel", "System.Windows.Forms.ToolStripMenuItem", "System.Windows.Forms.ToolStripButton", "System.Windows.Forms.ToolStripStatusLabel"
                For Each propertyName As String In New String() {"Text"}
                    func(formName, control, propertyName)
                Next
            ' List views and grids are handled through their columns only. The Return skips the
            ' child-control pass below.
            Case "System.Windows.Forms.ListView"
                For Each item As Object In CType(control, ListView).Columns
                    ApplyForm(formName, item, func)
                Next
                Return
            Case "System.Windows.Forms.ColumnHeader"
                For Each propertyName As String In New String() {"Text"}
                    func(formName, control, propertyName)
                Next
                Return
            Case "System.Windows.Forms.DataGridView"
                For Each item As Object In CType(control, DataGridView).Columns
                    ApplyForm(formName, item, func)
                Next
                Return
            ' Grid columns carry their caption in HeaderText rather than Text.
            Case "System.Windows.Forms.DataGridViewButtonColumn", "System.Windows.Forms.DataGridViewCheckBoxColumn", "System.Windows.Forms.DataGridViewComboBoxColumn", "System.Windows.Forms.DataGridViewImageColumn", "System.Windows.Forms.DataGridViewLinkColumn", "System.Windows.Forms.DataGridViewTextBoxColumn", "SaveToDB.Forms.DataGridViewComboBoxColumnEdit"
                For Each propertyName As String In New String() {"HeaderText"}
                    func(formName, control, propertyName)
                Next
                Return
            ' Containers and input controls have no translated property. They fall through to the
            ' second Select, which visits their children.
            Case "System.Windows.Forms.Panel", "System.Windows.Forms.FlowLayoutPanel", "System.Windows.Forms.TextBox", "System.Windows.Forms.MaskedTextBox", "System.Windows.Forms.DataGridView", "System.Windows.Forms.ComboBox", "System.Windows.Forms.ListBox", "System.Windows.Forms.MonthCalendar", "System.Windows.Forms.TabControl", "System.Windows.Forms.SplitContainer", "System.Windows.Forms.SplitterPanel", "System.Windows.Forms.VScrollBar", "System.Windows.Forms.HScrollBar", "System.Windows.Forms.TableLayoutPanel", "System.Windows.Forms.PictureBox", "System.Windows.Forms.TrackBar", "System.Windows.Forms.WebBrowser", "System.Windows.Forms.MenuStrip", "System.Windows.Forms.ToolStrip", "System.Windows.Forms.ToolStripContainer", "System.Windows.Forms.ToolStripContentPanel", "System.Windows.Forms.ToolStripComboBox", "System.Windows.Forms.ToolStripPanel", "System.Windows.Forms.ToolStripSeparator", "System.Windows.Forms.StatusStrip", "Microsoft.VisualBasic.PowerPacks.ShapeContainer"
            Case Else
                ' Only classes that inherit directly from Form match here. Their Text becomes the
                ' window caption.
                If control.GetType().BaseType.ToString = "System.Windows.Forms.Form" Then
                    For Each propertyName As String In New String() {"Text"}
                        func(formName, control, propertyName)
                    Next
                ElseIf TypeOf control Is UserControl Then
                    For Each propertyName As String In New String() {"Text"}
                        func(formName, control, propertyName)
                    Next
                Else
                    ' An unrecognised type is reported in a message box. If reading Name fails
                    ' through late binding, the second box shows only the form and type names.
                    Try
                        MsgBox(formName & " " & control.Name & " " & control.GetType().ToString, MsgBoxStyle.Exclamation)
                    Catch ex As Exception
                        MsgBox(formName & " " & control.GetType().ToString, MsgBoxStyle.Exclamation)
                    End Try

                End If
        End Select

        ' Second pass: descend into menu and toolbar items, drop-down items or child controls. The
        ' listed tool strip items have no children and are skipped.
        Select Case control.GetType().ToString()
            Case "System.Windows.Forms.MenuStrip", "System.Windows.Forms.ToolStrip"
                For Each item As Object In control.Items
                    ApplyForm(formName, item, func)
                Next
            Case "System.Windows.Forms.ToolStripMenuItem"
                For Each item As Object In control.DropDownItems
                    ApplyForm(formName, item, func)
                Next
            Case "System.Windows.Forms.ToolStripButton", "System.Windows.Forms.ToolStripSeparator", "System.Windows.Forms.ToolStripStatusLabel", "System.Windows.Forms.ToolStripComboBox"
            Case Else
                For Each item As Object In control.Controls
                    ApplyForm(formName, item, func)
                Next
        End Select
    End Sub

    Private Shared Sub ApplyFormLoad(ByVal formName As String, ByVal control As Object, ByVal propertyName As String)
        Dim name As String = control.Name
        If name.Contains("Copyright") Then Return
        Dim key As String = formName & "." & name & "." & propertyName

        ' Unnamed column headers are keyed by their text. For example, form "Form1" and header
        ' "Name" give "Form1.ColumnHeaderName.Text". The header is named after that text, so the
        ' key stays the same once the text is translated. Other unnamed controls share the key
        ' "Form1..Text".
        If String.IsNullOrEmpty(name) Then
            Select Case control.GetType.ToString
                Case "System.Windows.Forms.ColumnHeader"
                    key = formName & ".ColumnHeader" & control.Text & "." & propertyName
                    control.Name = "ColumnHeader" & control.Text
            End Select
        End If

        Dim value As String = Nothing
        Dim defaultValue As Object
        ' When a translation exists, the control's current text is saved as the default before it
        ' is overwritten, and only the first time, so the design-time text is kept. When there is
        ' no translation, a stored default is put back, which undoes an earlier language.
        If dicLoaded.TryGetValue(key, value) Then
            If Not dicDefault.ContainsKey(key) Then
                defaultValue = CallByName(control, propertyName, CallType.Get)
                dicDefault(key) = defaultValue.ToString()
            End If
            CallByName(control, propertyName, CallType.Set, value) ' set the loaded value
        ElseIf dicDefault.TryGetValue(key, value) Then
            CallByName(control, propertyName, CallType.Set, value) ' set the default value
        End If
    End Sub

    ''' <summary>
    ''' Save callback. It records the control's current text under the same key scheme as
    ''' ApplyFormLoad, and only when dicLoaded lacks the key, so translations already present are
    ''' kept. Unnamed column headers are keyed by their text but are not renamed here.
    ''' </summary>
    Private Shared Sub ApplyFormSave(ByVal formName As String, ByVal control As Object, ByVal propertyName As String)
        Dim name As String = control.Name
        If name.Contains("Copyright") Then Return
        Dim key As String = formName & "." & name & "." & propertyName
        If String.IsNullOrEmpty(name) Then
            Select Case control.GetType.ToString
                Case "System.Windows.Forms.ColumnHeader"
                    key = formName & ".ColumnHeader" & control.Text & "." & propertyName
            End Select
        End If
        Dim value As Object
        If Not dicLoaded.ContainsKey(key) Then
            value = CallByName(control, propertyName, CallType.Get)
            dicLoaded(key) = value.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Applies dicLoaded, or the stored defaults, to the form caption and to all its controls,
    ''' using the form's Name as key prefix.
    ''' </summary>
    Public Shared Sub Load(ByVal form As Form)
        If form Is Nothing Then Return
        ApplyForm(form.Name, form, AddressOf ApplyFormLoad)
        For Each item As Object In form.Controls
            ApplyForm(form.Name, item, AddressOf ApplyFormLoad)
        Next
    End Sub

    ''' <summary>
    ''' Adds the current texts of the form and its controls to dicLoaded for keys not yet there. A
    ''' later Save() writes them to disk.
    ''' </summary>
    Public Shared Sub Save(ByVal form As Form)
        If form Is Nothing Then Return
        ApplyForm(form.Name, form, AddressOf ApplyFormSave)
        For Each item As Object In form.Controls
            ApplyForm(form.Name, item, AddressOf ApplyFormSave)
        Next
    End Sub

    Private Delegate Sub ApplyFormFunc(ByVal formName As String, ByVal control As Object, ByVal propertyName As String)
    Private Delegate Sub ApplyRibbonFunc(ByVal ribbonName As String, ByVal control As Object, ByVal name As String, ByVal propertyName As String)

    ''' <summary>
    ''' Ribbon counterpart of ApplyForm, without recursion, because the callers walk the hierarchy.
    ''' Buttons and similar items pass Label, ScreenTip and SuperTip, while labels, tabs and groups
    ''' pass only Label.
    ''' </summary>
    Private Shared Sub ApplyRibbon(ByVal ribbonName As String, ByVal control As Object, ByVal func As ApplyRibbonFunc)
        Dim propertyName As String

        Select Case control.GetType().ToString()
            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonImpl", "Microsoft.Office.Tools.Ribbon.RibbonCheckBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonComboBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonDropDownImpl", "Microsoft.Office.Tools.Ribbon.RibbonEditBoxImpl", "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl", "Microsoft.Office.Tools.Ribbon.RibbonMenuImpl", "Microsoft.Office.Tools.Ribbon.RibbonSplitButtonImpl", "Microsoft.Office.Tools.Ribbon.RibbonToggleButtonImpl"
                For Each propertyName In New String() {"Label", "ScreenTip", "SuperTip"}
                    func(ribbonName, control, control.Name, propertyName)
                Next
            Case "Microsoft.Office.Tools.Ribbon.RibbonLabelImpl", "Microsoft.Office.Tools.Ribbon.RibbonTabImpl", "Microsoft.Office.Tools.Ribbon.RibbonGroupImpl"
                For Each propertyName In New String() {"Label"}
                    func(ribbonName, control, control.Name, propertyName)
                Next
            Case "Microsoft.Office.Tools.Ribbon.RibbonDropDownItemImpl"
                For Each propertyName In New String() {"Label", "ScreenTip", "SuperTip"}
                    ' Drop-down items are named by their parent's Name plus their Tag, for example
                    ' "dropDown1.2".
                    func(ribbonName, control, control.Parent.Name & "." & control.Tag, propertyName)
                Next
            ' Button groups and separators carry no text. Any other type is reported in a message
            ' box.
            Case "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl", "Microsoft.Office.Tools.Ribbon.RibbonSeparatorImpl"
            Case Else
                MsgBox(ribbonName & " " & control.Name & " " & control.GetType().ToString, MsgBoxStyle.Exclamation)
        End Select
    End Sub

    ''' <summary>
    ''' Same load rule as ApplyFormLoad: the first loaded value stores the current text as default,
    ''' and when no translation exists the default is restored. The key is
    ''' "ribbonName.name.propertyName".
    ''' </summary>
    Private Shared Sub ApplyRibbonLoad(ByVal ribbonName As String, ByVal control As Object, ByVal name As String, ByVal propertyName As String)
        If name.Contains("Copyright") Then Return
        Dim key As String = ribbonName & "." & name & "." & propertyName
        Dim value As String = Nothing
        Dim defaultValue As Object
        If dicLoaded.TryGetValue(key, value) Then
            If Not dicDefault.ContainsKey(key) Then
                defaultValue = CallByName(control, propertyName, CallType.Get)
                dicDefault(key) = defaultValue.ToString()
            End If
            CallByName(control, propertyName, CallType.Set, value) ' set the loaded value
        ElseIf dicDefault.TryGetValue(key, value) Then
            CallByName(control, propertyName, CallType.Set, value) ' set the default value
        End If
    End Sub

    ''' <summary>
    ''' Records the current ribbon text only for keys missing from dicLoaded, so translations
    ''' already present are kept.
    ''' </summary>
    Private Shared Sub ApplyRibbonSave(ByVal ribbonName As String, ByVal control As Object, ByVal name As String, ByVal propertyName As String)
        If name.Contains("Copyright") Then Return
        Dim key As String = ribbonName & "." & name & "." & propertyName
        Dim value As Object
        If Not dicLoaded.ContainsKey(key) Then
            value = CallByName(control, propertyName, CallType.Get)
            dicLoaded(key) = value.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Walks tabs, then groups, then group items, plus the items inside button groups and the
    ''' buttons and items of galleries. No other nesting levels are visited.
    ''' </summary>
    Public Shared Sub LoadRibbon(ByVal ribbon As Object)
        For Each tab As Object In ribbon.Tabs
            ApplyRibbon(ribbon.Name, tab, AddressOf ApplyRibbonLoad)
            For Each Group As Object In tab.Groups
                ApplyRibbon(ribbon.Name, Group, AddressOf ApplyRibbonLoad)
                For Each item As Object In Group.Items
                    ApplyRibbon(ribbon.Name, item, AddressOf ApplyRibbonLoad)
                    If item.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each nestedItem As Object In item.Items
                            ApplyRibbon(ribbon.Name, nestedItem, AddressOf ApplyRibbonLoad)
                        Next
                    End If

                    If item.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each nestedItem As Object In item.Buttons
                            ApplyRibbon(ribbon.Name, nestedItem, AddressOf ApplyRibbonLoad)
                        Next
                        For Each nestedItem As Object In item.Items
                            ApplyRibbon(ribbon.Name, nestedItem, AddressOf ApplyRibbonLoad)
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Mirrors LoadRibbon level by level, using the save callback.
    ''' </summary>
    Public Shared Sub SaveRibbon(ByVal ribbon As Object)
        For Each tab As Object In ribbon.Tabs
            ApplyRibbon(ribbon.Name, tab, AddressOf ApplyRibbonSave)
            For Each Group As Object In tab.Groups
                ApplyRibbon(ribbon.Name, Group, AddressOf ApplyRibbonSave)
                For Each item As Object In Group.Items
                    ApplyRibbon(ribbon.Name, item, AddressOf ApplyRibbonSave)
                    If item.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonButtonGroupImpl" Then
                        For Each nestedItem As Object In item.Items
                            ApplyRibbon(ribbon.Name, nestedItem, AddressOf ApplyRibbonSave)
                        Next
                    End If

                    If item.GetType().ToString() = "Microsoft.Office.Tools.Ribbon.RibbonGalleryImpl" Then
                        For Each nestedItem As Object In item.Buttons
                            ApplyRibbon(ribbon.Name, nestedItem, AddressOf ApplyRibbonSave)
                        Next
                        For Each nestedItem As Object In item.Items
                            ApplyRibbon(ribbon.Name, nestedItem, AddressOf ApplyRibbonSave)
                        Next
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gets a value from dictionary
    ''' </summary>
    Friend Shared Function GetValue(ByVal name As String) As Object
        Dim value As String = Nothing
        If dicLoaded.TryGetValue(name, value) OrElse dicDefault.TryGetValue(name, value) Then
            ' Prepares text for a ribbon XML attribute: a literal \r\n becomes "&#13;" and double
            ' quotes become single quotes.
            Return value.Replace("\r\n", "&#13;").Replace("""", "'")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Temporary state read by TranslateNode. It is set by TranslateRibbonXml and reset to Nothing
    ''' after translation.
    ''' </summary>
    Shared _RibbonName As String = Nothing
    Shared _CloneIDList As IDictionary(Of String, String) = Nothing


    ''' <summary>
    ''' Translate a node of the Ribbon XML and its children in the actual language
    ''' </summary>
    Private Shared Sub TranslateNode(ByVal root As System.Xml.XmlNode)
        Dim att As System.Xml.XmlAttribute = root.Attributes("id")
        If att Is Nothing Then att = root.Attributes("idQ")
        If att IsNot Nothing Then
            Dim itemId As String = att.Value
            If itemId.Contains(":") Then
                ' InStr is 1-based, so this keeps the text after the first colon. For example,
                ' "x:button1" gives "button1".
                itemId = itemId.Substring(InStr(itemId, ":"))
            End If
            Dim originalId As String = Nothing
            ' A cloned control is mapped back to its original id, so clones reuse the original's
            ' translations.
            If _CloneIDList Is Nothing Then
            ElseIf _CloneIDList.TryGetValue(itemId, originalId) Then
                itemId = originalId
            End If

            For Each propertyName In New String() {"label", "screentip", "supertip"}
                att = root.Attributes(propertyName)
                If att IsNot Nothing Then
                    Dim key As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", _RibbonName, itemId, propertyName)
                    Dim value As Object = GetValue(key)
                    If value IsNot Nothing Then
                        ' Attributes with no dictionary entry keep their XML text.
                        att.Value = CStr(value).Replace("""", "&quot;")
                    End If
                End If
            Next
        End If
        If root.HasChildNodes Then
            For i As Integer = 0 To root.ChildNodes.Count - 1
                TranslateNode(root.ChildNodes(i))
            Next
        End If
    End Sub

    Public Shared Function TranslateRibbonXml(ByVal ribbonName As String, ByVal xml As String) As String
        Return TranslateRibbonXml(ribbonName, xml, Nothing)
    End Function


    ''' <summary>
    ''' Translates a ribbon XML string with the current dictionaries and returns the whole document
    ''' as a string. An empty or null xml throws ArgumentNullException.
    ''' </summary>
    Public Shared Function TranslateRibbonXml(ByVal ribbonName As String, ByVal xml As String, ByVal cloneIdList As IDictionary(Of String, String)) As String
        If String.IsNullOrEmpty(xml) Then Throw New ArgumentNullException("xml")

        _RibbonName = ribbonName
        _CloneIDList = cloneIdList

        Dim doc As New Xml.XmlDocument()
        ' With no resolver, external DTDs and entities are not fetched while parsing.
        doc.XmlResolver = Nothing

        doc.LoadXml(xml)

        ' Translation starts at the second top-level node, which is the root element when the XML
        ' begins with a declaration.
        TranslateNode(doc.FirstChild.NextSibling)

        _RibbonName = Nothing ' clean the temp values
        _CloneIDList = Nothing

        Return doc.OuterXml
    End Function

    ''' <summary>
    ''' Translate the xml file of the ribbon into the translations
    ''' </summary>
    Public Shared Sub SaveRibbonXmlTranslation(ByVal ribbonName As String, ByVal xml As String, ByVal cloneIdList As IDictionary(Of String, String))
        Dim doc As New Xml.XmlDocument()
        doc.XmlResolver = Nothing

        doc.LoadXml(xml)

        SaveNodeTranslation(ribbonName, doc.FirstChild.NextSibling, cloneIdList)
    End Sub

    ''' <summary>
    ''' Unlike ApplyRibbonSave, this overwrites existing dicLoaded entries with the XML's text. Ids
    ''' listed in cloneIDList are skipped, so only the originals are recorded. Children are always
    ''' visited.
    ''' </summary>
    Private Shared Sub SaveNodeTranslation(ByVal ribbonName As String, ByVal root As System.Xml.XmlNode, ByVal cloneIDList As IDictionary(Of String, String))
        Dim att As System.Xml.XmlAttribute = root.Attributes("id")
        If att Is Nothing Then att = root.Attributes("idQ")
        If att IsNot Nothing Then
            Dim ItemId As String = att.Value
            If ItemId.Contains(":") Then
                ItemId = ItemId.Substring(InStr(ItemId, ":"))
            End If

            If cloneIDList Is Nothing OrElse Not cloneIDList.ContainsKey(ItemId) Then
                For Each propertyName In New String() {"label", "screentip", "supertip"}
                    att = root.Attributes(propertyName)
                    If att IsNot Nothing Then
                        Dim key As String = String.Format(CultureInfo.InvariantCulture, "{0}.{1}.{2}", ribbonName, ItemId, propertyName)
                        dicLoaded(key) = att.Value
                    End If
                Next
            End If
        End If
        If root.HasChildNodes Then
            For i As Integer = 0 To root.ChildNodes.Count - 1
                SaveNodeTranslation(ribbonName, root.ChildNodes(i), cloneIDList)
            Next
        End If
    End Sub


    ''' <summary>
    ''' Looks up "String." + name in dicLoaded, then dicDefault. A missing key returns the name
    ''' itself, so GetString("Cancel") gives "Cancel" with no entry. Nothing is returned only when
    ''' the lookup fails and name is Nothing. Literal "\r\n" becomes a line break.
    ''' </summary>
    Public Shared Function GetString(ByVal name As String) As String
        Dim key As String = "String." & name
        Dim value As String = Nothing
        If dicLoaded.TryGetValue(key, value) OrElse dicDefault.TryGetValue(key, value) Then
        Else
            value = name
        End If

        If value Is Nothing Then Return Nothing
        Return value.Replace("\r\n", vbCrLf)
    End Function

    ''' <summary>
    ''' Formats the looked-up text with invariant culture, for example "Saved {0} rows" with 5 gives
    ''' "Saved 5 rows". When formatting fails, for example because of unbalanced braces, the
    ''' unformatted text is returned.
    ''' </summary>
    Public Shared Function GetString(ByVal name As String, ByVal ParamArray args() As Object) As String
        Dim value As String = GetString(name)
        Try
            Return String.Format(CultureInfo.InvariantCulture, value, args)
        Catch ex As ArgumentNullException

        Catch ex As FormatException

        End Try
        Return value
    End Function

    ''' <summary>
    ''' Registers a built-in default text under "String." + name. The first registration wins, and
    ''' it never replaces a loaded translation, because lookups check dicLoaded first.
    ''' </summary>
    Public Shared Sub AddString(ByVal name As String, ByVal value As String)
        Dim key As String = "String." & name
        If Not dicDefault.ContainsKey(key) Then
            dicDefault.Add(key, value)
        End If
    End Sub
End Class

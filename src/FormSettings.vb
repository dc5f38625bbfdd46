' Persists per-form layout (window state, location, size, splitter distances, grid column widths)
' and arbitrary named form values as user-scoped settings, through one synchronized instance
' backed by a LocalFileSettingsProvider. Each public entry point first sets SettingsKey to the
' form's type name, which keeps different form classes apart. It then registers the needed
' settings properties at runtime, with a string default, before reloading or saving. Loading and
' saving walk the form's control tree recursively and dispatch to the SplitContainer and
' DataGridView overloads. A name must be registered before it can be read or written.
Option Strict On
Option Infer Off

Imports System.Configuration
Imports System.Windows.Forms
Imports System.Collections.Specialized
Imports System.Globalization

Public Class FormSettings : Inherits ApplicationSettingsBase

    ''' <summary>
    ''' Every property added at runtime by RegisterSettingsProperty is bound to this provider.
    ''' </summary>
    Private DefaultProvider As New LocalFileSettingsProvider
    ''' <summary>
    ''' The constructor is private, so this wrapped instance is the only one. Its SettingsKey and
    ''' Properties are shared by every caller, so calls for different forms must not interleave.
    ''' </summary>
    Private Shared DefaultInstance As FormSettings =
     DirectCast(Synchronized(New FormSettings), FormSettings)

    Private Sub New()
        ' The provider is initialized before it is added to the Providers collection.
        DefaultProvider.Initialize("LocalFileSettingsProvider", New NameValueCollection())
        MyBase.Providers.Add(DefaultProvider)
    End Sub

    Public Shared ReadOnly Property [Default]() As FormSettings
        Get
            Return DefaultInstance
        End Get
    End Property

    Private Shared Sub RegisterSettingsProperty(propertyName As String, propertyType As Type, defaultValue As String)
        ' A name that is already registered returns early, so the type and default from its first
        ' registration win for the rest of the run.
        If [Default].Properties(propertyName) IsNot Nothing Then Return

        Dim provider As SettingsProvider = [Default].DefaultProvider
        Dim attributes As New SettingsAttributeDictionary
        ' The user-scoped attribute, keyed by its TypeId, lets the provider write the value back
        ' to the user's settings.
        Dim attr As SettingAttribute = New UserScopedSettingAttribute
        attributes.Add(attr.TypeId, attr)
        ' Not read-only; the default is stored as a string and converted to the property type;
        ' both trailing flags make serialization errors throw.
        Dim settingsProp As SettingsProperty = New SettingsProperty(propertyName, propertyType,
                                                 provider, False, defaultValue,
                                                 SettingsSerializeAs.String, attributes, True, True)
        [Default].Properties.Add(settingsProp)
    End Sub

    Private Shared Sub SaveSettingsProperty(propertyName As String, value As Object)
        Dim registered As SettingsProperty = [Default].Properties(propertyName)
        ' Names that were never registered are skipped silently. Otherwise the value changes only
        ' in memory until Save is called.
        If registered Is Nothing Then Return
        [Default](propertyName) = value
    End Sub

#Region "Callers for form properties"

    Public Shared Function LoadFormProperty(form As Form, propertyName As String,
     propertyType As Type, defaultValue As String) As Object

        If form Is Nothing Then
            Return Nothing
        End If

        Try
            ' Values are separated by form class, so two open instances of the same class read and
            ' write the same keys.
            [Default].SettingsKey = form.GetType.Name
            RegisterSettingsProperty(propertyName, propertyType, defaultValue)
            ' Reload drops cached values, so Item re-reads the store under the current key. If
            ' nothing is stored, it converts the registered default.
            [Default].Reload()
            Return [Default].Item(propertyName)

        Catch ex As ArgumentException
            Return Nothing
        Catch ex As ConfigurationException
            Return Nothing
        End Try
    End Function

    Public Shared Sub SaveFormProperty(form As Form, propertyName As String,
     propertyType As Type, value As Object)

        If form Is Nothing Then
            Return
        End If

        Try
            [Default].SettingsKey = form.GetType.Name
            ' The current value's text becomes the default, or an empty string for Nothing; it
            ' only matters on first registration.
            RegisterSettingsProperty(propertyName, propertyType,
             If(value Is Nothing, "", value.ToString))
            ' Save is not called here; the value reaches the file only when a later Save runs, for
            ' example in SaveFormState.
            SaveSettingsProperty(propertyName, value)

        Catch ex As ArgumentException
        Catch ex As ConfigurationException
            ' Only a ConfigurationException shows its message; an ArgumentException is swallowed
            ' without one.
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

#Region "Callers for form state"

    Private Shared Sub SetFormSizeAndLocation(form As Form, location As Point, [size] As Size)
        ' A zero dimension means no size was stored (the registered default is "0, 0"), so the
        ' form keeps its designer bounds.
        If [size].Width = 0 OrElse [size].Height = 0 Then
            Return
        End If

        ' The size is clamped to the working area of the screen holding the saved location. For
        ' example, 2500x1200 on a 1920x1040 area becomes 1920x1040. The location itself is not
        ' adjusted.
        Dim screenToUse As Screen = Screen.FromPoint(location)
        Dim screenArea As Rectangle = screenToUse.WorkingArea

        ' If the size specified is larger than what's available on screen
        ' you usually wind up with frames sitting on the seam between 2 screens
        [size].Width = Math.Min([size].Width, screenArea.Width)
        [size].Height = Math.Min([size].Height, screenArea.Height)

        form.Location = location
        form.Size = [size]
    End Sub

    ''' <summary>
    ''' Loads form state. allowing the form to restore to the same place,
    ''' size and window state as when it was last closed.
    ''' </summary>
    ''' <param name="form">Form to read the parameters from.</param>
    ''' <remarks>Reads form location, size, and WindowState. Also loads splitter
    ''' distances and grid column widths of the form's controls.</remarks>
    Public Shared Sub LoadFormState(form As Form)
        Dim location As Point
        Dim formSize As Size
        Dim formState As FormWindowState
        Dim CollectionControl As Control
        Dim defLocation As New Point()
        Dim defSize As New Size()

        If form Is Nothing Then
            Return
        End If

        Try
            [Default].SettingsKey = form.GetType.Name
            RegisterSettingsProperty("WindowState", GetType(FormWindowState), "Normal")
            RegisterSettingsProperty("Location", GetType(Point), "0, 0")
            RegisterSettingsProperty("Size", GetType(Size), "0, 0")
            [Default].Reload()
            formState = CType([Default].Item("WindowState"), FormWindowState)

            ' Any stored state other than Normal, including Minimized, restores as Maximized. Only
            ' the Normal branch applies the saved bounds and control settings.
            If formState <> FormWindowState.Normal Then
                form.WindowState = FormWindowState.Maximized
            Else
                ' Can't be minimized when starting
                form.WindowState = FormWindowState.Normal
                Dim temp As Object = [Default].Item("Location")
                ' When a value is missing, the empty defaults fall through to the zero-size check
                ' in SetFormSizeAndLocation, which leaves the form unchanged.
                location = If(temp IsNot Nothing, CType(temp, Point), defLocation)
                temp = [Default].Item("Size")
                formSize = If(temp IsNot Nothing, CType(temp, Size), defSize)
                SetFormSizeAndLocation(form, location, formSize)

                For Each CollectionControl In form.Controls
                    LoadControl(CollectionControl)
                Next
            End If

        Catch ex As ArgumentException
        Catch ex As ConfigurationException
        End Try
    End Sub

    ''' <summary>
    ''' Saves form state. allowing the form to restore to the same place,
    ''' size and window state as when it was last closed.
    ''' </summary>
    ''' <param name="form">Form to read the parameters from.</param>
    ''' <remarks>Writes form location, size, and WindowState. Also saves splitter
    ''' distances and grid column widths of the form's controls.</remarks>
    Public Shared Sub SaveFormState(form As Form)
        Dim CollectionControl As Control

        If form Is Nothing Then
            Return
        End If

        Try
            [Default].SettingsKey = form.GetType.Name
            ' WindowState is always saved, but bounds only in Normal state. This keeps maximized
            ' bounds from overwriting the restored ones.
            SaveSettingsProperty("WindowState", form.WindowState)

            If form.WindowState = FormWindowState.Normal Then
                SaveSettingsProperty("Location", form.Location)
                SaveSettingsProperty("Size", form.Size)
            End If

            ' Form-level values are written before the control walk, and everything is saved again
            ' after it.
            [Default].Save()

            ' Control settings are saved in every window state, while LoadFormState applies them
            ' only in Normal state.
            For Each CollectionControl In form.Controls
                SaveControl(CollectionControl)
            Next

            [Default].Save()

        Catch ex As ArgumentException
        Catch ex As ConfigurationException
            MsgBox(ex.Message)
        End Try
    End Sub

    Friend Shared Sub LoadControl(ctrl As Control)
        Dim CollectionControl As Control

        ' The match is on the exact type name, so subclasses skip the typed overloads, though
        ' their children are still walked.
        Select Case ctrl.GetType.ToString
            Case "System.Windows.Forms.SplitContainer"
                LoadControl(DirectCast(ctrl, SplitContainer))
            Case "System.Windows.Forms.DataGridView"
                LoadControl(DirectCast(ctrl, DataGridView))
        End Select

        ' Every child is visited recursively, including the panels of a SplitContainer and the
        ' controls inside them.
        For Each CollectionControl In ctrl.Controls
            LoadControl(CollectionControl)
        Next
    End Sub

    Friend Shared Sub SaveControl(ctrl As Control)
        Dim CollectionControl As Control

        Select Case ctrl.GetType.ToString
            Case "System.Windows.Forms.SplitContainer"
                SaveControl(DirectCast(ctrl, SplitContainer))
            Case "System.Windows.Forms.DataGridView"
                SaveControl(DirectCast(ctrl, DataGridView))
        End Select

        For Each CollectionControl In ctrl.Controls
            SaveControl(CollectionControl)
        Next
    End Sub

    ''' <summary>
    ''' Restores SplitterDistance for a SplitContainer control extracting
    ''' the data from the application settings file.
    ''' </summary>
    ''' <param name="ctrl">Control to retrieve the information to.</param>
    Friend Shared Sub LoadControl(ctrl As SplitContainer)
        ' The key is the control name plus ".SplitterDistance", so same-named controls on one form
        ' share it. With the current distance as default, an empty store gives back the current
        ' value.
        RegisterSettingsProperty(ctrl.Name & ".SplitterDistance",
         ctrl.SplitterDistance.GetType,
         ctrl.SplitterDistance.ToString("G", CultureInfo.InvariantCulture))
        ' Each SplitContainer triggers its own full reload of the store.
        [Default].Reload()
        ctrl.SplitterDistance = CInt(([Default].Item(ctrl.Name & ".SplitterDistance")))
    End Sub

    ''' <summary>
    ''' Saves SplitterDistance for a SplitContainer control
    ''' inserting it into the application settings file.
    ''' </summary>
    ''' <param name="ctrl">Control to retrieve the information from.</param>
    Friend Shared Sub SaveControl(ctrl As SplitContainer)
        RegisterSettingsProperty(ctrl.Name & ".SplitterDistance",
         ctrl.SplitterDistance.GetType,
         ctrl.SplitterDistance.ToString("G", CultureInfo.InvariantCulture))
        SaveSettingsProperty(ctrl.Name & ".SplitterDistance", ctrl.SplitterDistance)
    End Sub

    Friend Shared Sub LoadControl(ctrl As DataGridView)
        Dim Column As DataGridViewColumn

        ' Register modifiable columns
        For Each Column In ctrl.Columns
            ' Only columns without automatic sizing are registered, since the grid manages the
            ' widths of auto-sized columns.
            Select Case Column.AutoSizeMode
                Case DataGridViewAutoSizeColumnMode.NotSet, DataGridViewAutoSizeColumnMode.None
                    RegisterSettingsProperty(ctrl.Name & "." & Column.Name & ".Width",
                     Column.Width.GetType,
                     Column.Width.ToString("G", CultureInfo.InvariantCulture))
            End Select
        Next

        ' Reload saved data
        [Default].Reload()

        ' Set column width if it is resizable and if it was modifiable
        For Each Column In ctrl.Columns
            ' Columns are applied only if resizable and not auto-sized. A non-resizable column is
            ' registered above but its width is left as is.
            If Column.Resizable <> DataGridViewTriState.False Then
                Select Case Column.AutoSizeMode
                    Case DataGridViewAutoSizeColumnMode.NotSet,
                     DataGridViewAutoSizeColumnMode.None
                    Case Else
                        Continue For
                End Select
                ' The key is grid name, column name and ".Width", for example
                ' "grid1.colName.Width".
                Column.Width = CInt(([Default].Item(ctrl.Name & "." & Column.Name & ".Width")))
            End If
        Next
    End Sub

    Friend Shared Sub SaveControl(ctrl As DataGridView)
        Dim Column As DataGridViewColumn
        For Each Column In ctrl.Columns
            ' The same two filters as in loading decide which widths are saved, so only columns
            ' that loading applies are stored.
            If Column.Resizable <> DataGridViewTriState.False Then
                Select Case Column.AutoSizeMode
                    Case DataGridViewAutoSizeColumnMode.NotSet,
                     DataGridViewAutoSizeColumnMode.None
                    Case Else
                        Continue For
                End Select
                RegisterSettingsProperty(ctrl.Name & "." & Column.Name & ".Width",
                 Column.Width.GetType,
                 Column.Width.ToString("G", CultureInfo.InvariantCulture))
                SaveSettingsProperty(ctrl.Name & "." & Column.Name & ".Width", Column.Width)
            End If
        Next
    End Sub

#End Region

End Class

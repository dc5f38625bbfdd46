' Reads appSettings values as strings, integers, booleans and time spans, and builds config file
' paths. Values come from the running executable's config, from a config file mapped beside the
' executing assembly, or from a supplied settings collection. The typed getters read the raw
' string with Nothing as the default and pass it to a parser that falls back to the caller's
' default, so a missing key and an unparsable value give the same result. Every call opens the
' configuration again, and nothing is cached.
Imports System.Configuration
Imports System.IO
Imports System.Globalization

Friend NotInheritable Class ConfigurationHelper
    Private Sub New()   'no instantiation of this class
    End Sub

    Friend Shared Function GetAssemblyConfiguration() As System.Configuration.Configuration
        ' CodeBase is a URI string, and LocalPath turns it into a file path. Appending ".config"
        ' to that path gives the name of the mapped file beside the executing assembly.
        Dim assemblyUri = New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase)
        Dim fileMap = New ExeConfigurationFileMap()
        fileMap.ExeConfigFilename = assemblyUri.LocalPath + ".config"
        Return ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)
    End Function

    Friend Shared Function GetAssemblySettingsString(name As String, defaultValue As String) As String
        Dim config = GetAssemblyConfiguration()
        Return GetAppSettingsString(config, name, defaultValue)
    End Function

    Friend Shared Function GetAssemblySettingsInteger(name As String, defaultValue As Integer) As Integer
        ' Passing Nothing as the default lets ParseInteger tell a missing key apart and apply the
        ' integer default.
        Dim s = GetAssemblySettingsString(name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function

    Friend Shared Function GetAssemblySettingsBoolean(name As String, defaultValue As Boolean) As Boolean
        Dim s = GetAssemblySettingsString(name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function

    ''' <summary>
    ''' Integer.TryParse uses the current culture. For example, "12" gives 12, while Nothing or
    ''' "abc" gives defaultValue.
    ''' </summary>
    Private Shared Function ParseInteger(s As String, defaultValue As Integer) As Integer
        If s Is Nothing Then Return defaultValue

        Dim value As Integer
        If Integer.TryParse(s, value) Then Return value

        Return defaultValue
    End Function

    ''' <summary>
    ''' "true" or "False" in any letter case goes through Boolean.TryParse. A number is accepted
    ''' next: "1" gives True, while "0" or "-3" gives False. Any other text, such as "yes", gives
    ''' the default.
    ''' </summary>
    Friend Shared Function ParseBoolean(s As String, defaultValue As Boolean) As Boolean
        If s Is Nothing Then Return defaultValue
        Dim value As Boolean
        If Boolean.TryParse(s, value) Then Return value

        Dim number As Integer
        If Integer.TryParse(s, number) Then Return number > 0

        Return defaultValue
    End Function

    Friend Shared Function GetAppSettingsString(config As System.Configuration.Configuration, name As String, defaultValue As String) As String
        Dim s As String
        Dim appSettings As AppSettingsSection = config.AppSettings
        Dim setting As KeyValueConfigurationElement = appSettings.Settings(name)
        ' A setting that exists but has a Nothing value is treated like a missing key. An empty
        ' string is returned as it is, so the typed getters then fail to parse it and use their
        ' defaults.
        If setting Is Nothing OrElse setting.Value Is Nothing Then
            s = defaultValue
        Else
            s = setting.Value
        End If
        Return s
    End Function

    Friend Shared Function GetAppSettingsString(name As String, defaultValue As String) As String
        ' Opens the running executable's own config file, which can differ from the
        ' assembly-mapped file used by the GetAssembly methods.
        Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Return GetAppSettingsString(config, name, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsInteger(config As System.Configuration.Configuration, name As String, defaultValue As Integer) As Integer
        Dim s As String = GetAppSettingsString(config, name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsInteger(name As String, defaultValue As Integer) As Integer
        Dim s As String = GetAppSettingsString(name, Nothing)
        Return ParseInteger(s, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsBoolean(config As System.Configuration.Configuration, name As String, defaultValue As Boolean) As Boolean
        Dim s As String = GetAppSettingsString(config, name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsBoolean(name As String, defaultValue As Boolean) As Boolean
        Dim s As String = GetAppSettingsString(name, Nothing)
        Return ParseBoolean(s, defaultValue)
    End Function

    Friend Shared Function GetString(settings As KeyValueConfigurationCollection, name As String, defaultValue As String) As String
        Try
            Dim value = settings(name)
            If value Is Nothing Then Return defaultValue

            Return value.Value
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    Friend Shared Function GetInteger(settings As KeyValueConfigurationCollection, name As String, defaultValue As Integer) As Integer
        Try
            Dim value = settings(name)
            If value Is Nothing Then Return defaultValue

            ' Convert.ToInt32 with the invariant culture turns a Nothing value into 0, not into
            ' the default. Non-numeric text raises FormatException and gives the default.
            Return Convert.ToInt32(value.Value, CultureInfo.InvariantCulture)
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    Friend Shared Function GetBoolean(settings As KeyValueConfigurationCollection, name As String, defaultValue As Boolean) As Boolean
        Try
            Dim value = settings(name)
            If value Is Nothing Then Return defaultValue

            ' Unlike ParseBoolean, this accepts only "True" or "False". "1" raises FormatException
            ' and gives the default, and a Nothing value converts to False.
            Return Convert.ToBoolean(value.Value, CultureInfo.InvariantCulture)
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function
    Friend Shared Function GetTimeSpan(settings As KeyValueConfigurationCollection, name As String, defaultValue As TimeSpan) As TimeSpan
        Dim value As KeyValueConfigurationElement = Nothing
        Try
            value = settings(name)
            If value Is Nothing OrElse value.Value Is Nothing Then Return defaultValue

            Dim span As TimeSpan

            ' A time span is tried first, so "01:30:00" gives 1.5 hours. If that fails, a date and
            ' time is tried and only its time of day is kept, so "2:30 PM" gives 14:30.
            If TimeSpan.TryParse(value.Value, CultureInfo.InvariantCulture, span) Then Return span

            Dim result As DateTime
            If DateTime.TryParse(value.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result.TimeOfDay

            Return defaultValue
        Catch ex As FormatException
            Return defaultValue
        End Try
    End Function

    Friend Shared Function GetAppCulture() As CultureInfo
        Dim appCulture As String = GetAppSettingsString("appCulture", Nothing)
        ' An absent or empty appCulture, or a name the runtime does not recognise, falls back to
        ' the current culture.
        If String.IsNullOrEmpty(appCulture) Then
            Return CultureInfo.CurrentCulture
        End If
        Try
            Return CultureInfo.GetCultureInfo(appCulture)
        Catch ex As CultureNotFoundException
            Return CultureInfo.CurrentCulture
        End Try
    End Function

    Friend Shared Function GetLocalConfigurationFileName() As String
        ' The folder comes from the current working directory, so the result follows
        ' Environment.CurrentDirectory. GetConfigurationFileName instead uses the assembly's own
        ' location.
        Return Path.Combine(Environment.CurrentDirectory, Path.GetFileName(Reflection.Assembly.GetExecutingAssembly().Location) + ".config")
    End Function

    Friend Shared Function GetConfigurationFileName() As String
        Return Reflection.Assembly.GetExecutingAssembly().Location + ".config"
    End Function
    Friend Shared Function GetUserConfigurationFileName(appRoot As String) As String
        ' appRoot is joined with no separator added after it, so it needs its own trailing
        ' backslash to form a subfolder. For example, "App\" yields LocalApplicationData\App\
        ' followed by the assembly file name and ".config".
        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + appRoot + Path.GetFileName(Reflection.Assembly.GetExecutingAssembly().Location) & ".config"
    End Function
End Class

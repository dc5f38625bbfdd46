Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Provides methods for loading and displaying the application's help file.
''' </summary>
Public NotInheritable Class AppHelp

    ''' <summary>
    ''' Private constructor; the class exposes only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Stays Nothing until Load runs, and also when no file was found, so ShowHelp then does
    ''' nothing.
    ''' </summary>
    Friend Shared Property HelpFile() As String = Nothing

    ''' <summary>
    ''' Determines the path of the help file and initializes the help system.
    ''' </summary>
    ''' <param name="path">The path to start searching the file from.</param>
    ''' <param name="baseFileName">
    ''' The base file name (without extension or language code) of the help file to load.
    ''' The complete name of the help file is determined after finding which
    ''' language-specific file is available.
    ''' </param>
    ''' <param name="cultureInfo">The language which help to display.</param>
    ''' <remarks>
    ''' Load() method must be called only once when the applications start and
    ''' before any other call to methods of this class.
    ''' </remarks>
    Public Shared Sub Load(path As String, baseFileName As String, cultureInfo As CultureInfo)

        HelpFile = FindHelpFile(path, baseFileName, cultureInfo)
    End Sub

    ''' <summary>
    ''' Locates a help file by searching in various predetermined locations, in the
    ''' base path specified.
    ''' </summary>
    ''' <param name="path">The path to start searching the file from.</param>
    ''' <param name="baseFileName">
    ''' The name to search for. A trailing .chm extension is removed before searching.
    ''' </param>
    ''' <param name="cultureInfo">The language which help to search.</param>
    ''' <returns>The full name of the help file found, or nothing.</returns>
    Public Shared Function FindHelpFile(path As String, baseFileName As String,
                                         cultureInfo As CultureInfo) As String
        Dim seq As Integer
        Dim locations() As String
        Dim suffix As String
        ' Used when no culture is given; its language is "en", so no extra language suffixes are
        ' tried.
        Const defaultCulture As String = "en-US"

        If String.IsNullOrEmpty(baseFileName) Then
            Return Nothing
        End If

        If (cultureInfo Is Nothing) Then
            cultureInfo = New CultureInfo(defaultCulture)
        End If

        ' The extension is removed so that the language suffix goes before it, e.g. "App.chm" with
        ' French searches "App-fr.chm".
        If baseFileName.EndsWith(".chm", StringComparison.OrdinalIgnoreCase) Then
            baseFileName = baseFileName.Substring(0, baseFileName.Length - 4)
        End If

        Dim suffixes As New List(Of String)

        ' English adds no language suffixes here because the "-en" and "_en" entries below are
        ' always tried.
        If cultureInfo.TwoLetterISOLanguageName <> "en" Then
            suffixes.AddRange(New String() {"-" & cultureInfo.TwoLetterISOLanguageName,
                                             "_" & cultureInfo.TwoLetterISOLanguageName})
        End If

        ' Search order is the user's language, then English, then no suffix. For German: App-de,
        ' App_de, App-en, App_en, App.
        suffixes.AddRange(New String() {"-en", "_en", ""})

        ' The "help" subfolder is tried with every suffix before the base folder, so any match
        ' there wins over a better-language file in the base folder.
        locations = New String() {path & "\help", path}

        For seq = 0 To locations.Length - 1
            path = locations(seq)
            For Each suffix In suffixes
                If File.Exists(path & "\" & baseFileName & suffix & ".chm") Then
                    Return path & "\" & baseFileName & suffix & ".chm"
                End If
            Next
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Displays the application's help file (or just brings it to the front if already
    ''' being displayed) and navigates the file according to the options specified in the
    ''' arguments.
    ''' </summary>
    ''' <param name="parent">The window to be used as parent of the help file.</param>
    ''' <remarks>
    ''' This method must be called every time the application needs to display help about
    ''' itself or its components. The application must call the <see cref="Load"/> method
    ''' at startup before making any call to this methods.
    ''' </remarks>
    Public Shared Sub ShowHelp(parent As Control, command As HelpNavigator, parameter As Object)

        ' Calls before Load, or after a search that found nothing, are ignored.
        If Not String.IsNullOrEmpty(HelpFile) Then
            Help.ShowHelp(parent, HelpFile, command, parameter)
        End If
    End Sub
End Class

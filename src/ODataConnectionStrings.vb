' Reads and writes the semicolon-separated key=value settings of an OData connection string.
' GetTerm finds a key by case-insensitive substring search and cuts its value at a closing quote,
' a closing brace or the next semicolon; each reader tries its key or keys in order and returns
' the first non-empty value, or Nothing. MakeConnectionString builds the reverse, writing the
' service URL under both keys that ServiceUrl reads and quoting an Accept value that contains a
' semicolon, so GetTerm reads it back whole.
Imports System.Text

Friend NotInheritable Class ODataConnectionStrings

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Takes the text after the first case-insensitive occurrence of name, trimmed: a value
    ''' starting with a double quote or { runs to the next " or } (empty if there is none),
    ''' otherwise to the next semicolon or the end, and a trailing quote is dropped. A missing key
    ''' or empty value gives String.Empty. E.g. key Accept= in Accept="a;b";Scope=x gives a;b.
    ''' </summary>
    <DebuggerStepThrough> _
    Private Shared Function GetTerm(s As String, name As String) As String
        Dim p As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
        If (p < 0) Then
            Return String.Empty
        End If
        s = s.Substring((p + name.Length)).Trim
        If String.IsNullOrEmpty(s) Then
            Return String.Empty
        End If
        If (s.Substring(0, 1) = """") Then
            If ((s.Length = 1) OrElse (s.IndexOf(""""c, 1) < 0)) Then
                Return String.Empty
            End If
            s = s.Substring(1, (s.IndexOf(""""c, 1) - 1)).Trim
        ElseIf (s.Substring(0, 1) = "{") Then
            If ((s.Length = 1) OrElse (s.IndexOf("}"c, 1) < 0)) Then
                Return String.Empty
            End If
            s = s.Substring(1, (s.IndexOf("}"c, 1) - 1)).Trim
        ElseIf (s.IndexOf(";"c) >= 0) Then
            s = s.Substring(0, s.IndexOf(";"c)).Trim
        End If
        If s.EndsWith("""", StringComparison.Ordinal) Then
            s = s.Substring(0, (s.Length - 1)).Trim
        End If
        Return s
    End Function

    Friend Shared Function ServiceUrl(connectionString As String) As String
        Dim term As String
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        End If
        ' The first non-empty value wins, so Data Source is read only when Service Document Url is
        ' absent or empty.
        For Each key As String In New String() {"Service Document Url=", "Data Source="}
            term = GetTerm(connectionString, key)
            If Not String.IsNullOrEmpty(term) Then
                Return term
            End If
        Next
        Return Nothing
    End Function

    Friend Shared Function HasMetadata(connectionString As String) As Boolean
        Dim term As String
        If String.IsNullOrEmpty(connectionString) Then
            Return False
        End If
        For Each key As String In New String() {"HasMetadata="}
            term = GetTerm(connectionString, key)
            If Not String.IsNullOrEmpty(term) Then
                ' Only TRUE or YES in any case count; other text and a missing key give False.
                ' MakeConnectionString writes Boolean.ToString, True, which reads back as TRUE.
                Select Case UCase(term)
                    Case "TRUE", "YES"
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        Next
        Return False
    End Function

    Friend Shared Function AuthProvider(connectionString As String) As String
        Dim term As String
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        End If
        For Each key As String In New String() {"OAuth Provider="}
            term = GetTerm(connectionString, key)
            If Not String.IsNullOrEmpty(term) Then
                Return term
            End If
        Next
        Return Nothing
    End Function

    Friend Shared Function Scope(connectionString As String) As String
        Dim term As String
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        End If
        For Each key As String In New String() {"Scope="}
            term = GetTerm(connectionString, key)
            If Not String.IsNullOrEmpty(term) Then
                Return term
            End If
        Next
        Return Nothing
    End Function

    Friend Shared Function Accept(connectionString As String) As String
        Dim term As String
        If String.IsNullOrEmpty(connectionString) Then
            Return Nothing
        End If
        For Each key As String In New String() {"Accept="}
            term = GetTerm(connectionString, key)
            If Not String.IsNullOrEmpty(term) Then
                Return term
            End If
        Next
        Return Nothing
    End Function

    Friend Shared Function ConnectionString(provider As DbProvider, serviceUrl As String, hasMetadata As Boolean, authProvider As String, scope As String, accept As String) As String
        Return MakeConnectionString(provider, serviceUrl, hasMetadata, authProvider, scope, accept)
    End Function
    Private Shared Function MakeConnectionString(provider As DbProvider, serviceUrl As String, hasMetadata As Boolean, authProvider As String, scope As String, accept As String) As String
        Dim sb As StringBuilder
        If (provider Is Nothing) Then
            Return Nothing
        End If
        sb = New StringBuilder
        sb.Append(provider.ProviderName)
        ' A Nothing serviceUrl still writes both keys with empty values, which ServiceUrl then
        ' returns as Nothing.
        sb.AppendFormat(";Data Source={0}", serviceUrl)
        sb.AppendFormat(";Service Document Url={0}", serviceUrl)
        If (hasMetadata) Then
            ' Written only when True; a missing key reads back as False.
            sb.AppendFormat(";HasMetadata={0}", hasMetadata)
        End If
        If Not String.IsNullOrEmpty(authProvider) Then
            sb.AppendFormat(";OAuth Provider={0}", authProvider)
        End If
        If Not String.IsNullOrEmpty(scope) Then
            sb.AppendFormat(";Scope={0}", scope)
        End If
        If Not String.IsNullOrEmpty(accept) Then
            ' Wrapping a value containing ";" in double quotes lets GetTerm read up to the closing
            ' quote instead of stopping at the inner semicolon.
            sb.AppendFormat(";Accept={0}", If(accept.Contains(";"), """" & accept & """", accept))
        End If
        Return sb.ToString()
    End Function

End Class

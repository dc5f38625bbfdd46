''' <summary>
''' One row of the connection wizard's provider list, bound to its grid and comment box.
''' </summary>
Public Class DbProviderInfo

    Private ReadOnly _Provider As DbProvider

    Public Sub New(ByVal provider As DbProvider)
        _Provider = provider
    End Sub

    Public ReadOnly Property Provider() As DbProvider
        Get
            Return _Provider
        End Get
    End Property

    Public ReadOnly Property ServerTypeName() As String
        Get
            Return _Provider.Server.Name
        End Get
    End Property

    Public ReadOnly Property ProviderClassTypeName() As String
        Get
            Return _Provider.ProviderClassType.ToString()
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return _Provider.Description
        End Get
    End Property

    ' The comment under the grid names the provider the connection string will use.
    Public ReadOnly Property Message() As String
        Get
            Return _Provider.ProviderName
        End Get
    End Property

End Class

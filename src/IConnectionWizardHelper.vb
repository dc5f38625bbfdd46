''' <summary>
''' Declares the lookups a connection wizard can hand off: server and database lists, connection
''' string and credential lookup for a DbObjectConnection, change candidates, and URLs.
''' </summary>
Public Interface IConnectionWizardHelper

    Function GetServerList(ByVal server As DbServer) As ICollection(Of String)
    Function GetDatabaseList(ByVal connection As DbObjectConnection) As ICollection(Of String)

    Sub FindServerConnectionString(ByVal connection As DbObjectConnection)
    Sub FindUserPassword(ByVal connection As DbObjectConnection)

    Function GetObjectsToChangeConnection(ByVal connection As DbObjectConnection) As ICollection(Of IChangeConnectionInfo)

    Function GetUrlList() As String()

End Interface

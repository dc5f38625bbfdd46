''' <summary>
''' The wizard's default helper. This program keeps no store of servers, databases or passwords,
''' so its lists are empty and the Find methods leave the connection as it is.
''' </summary>
Public Class ConnectionWizardHelper : Implements IConnectionWizardHelper

    Public Function GetServerList(ByVal server As DbServer) As ICollection(Of String) Implements IConnectionWizardHelper.GetServerList
        Return New List(Of String)
    End Function

    Public Function GetDatabaseList(ByVal connection As DbObjectConnection) As ICollection(Of String) Implements IConnectionWizardHelper.GetDatabaseList
        Return New List(Of String)
    End Function

    Public Sub FindServerConnectionString(ByVal connection As DbObjectConnection) Implements IConnectionWizardHelper.FindServerConnectionString
    End Sub

    Public Sub FindUserPassword(ByVal connection As DbObjectConnection) Implements IConnectionWizardHelper.FindUserPassword
    End Sub

    Public Function GetObjectsToChangeConnection(ByVal connection As DbObjectConnection) As ICollection(Of IChangeConnectionInfo) Implements IConnectionWizardHelper.GetObjectsToChangeConnection
        Return New List(Of IChangeConnectionInfo)
    End Function

    Public Function GetUrlList() As String() Implements IConnectionWizardHelper.GetUrlList
        Return New String() {}
    End Function

End Class

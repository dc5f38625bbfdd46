' Describes one item, identified by sheet and list object names, whose server, database, user and
' query object can be read and then repointed through ChangeConnection.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows.Forms.VisualStyles

Public Interface IChangeConnectionInfo

    ''' <summary>
    ''' Apply is the only writable property.
    ''' </summary>
    Property Apply() As Boolean

    ReadOnly Property SheetName() As String
    ReadOnly Property ListObjectName() As String
    ReadOnly Property Server() As String
    ReadOnly Property Database() As String
    ReadOnly Property UserName() As String
    ReadOnly Property QueryObject() As String

    Sub ChangeConnection(ByVal connection As DbObjectConnection)

End Interface

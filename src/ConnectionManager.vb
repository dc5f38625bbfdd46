' Declares the shared enumerations that classify database provider families, specific providers,
' server kinds, execution outcomes and spreadsheet value kinds, plus a generic reader callback and
' a tool strip renderer. Most of the enums start at NotInitialized = 0, so a field of those types
' that was never assigned reads as not initialized rather than as a real choice.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient

Public Enum DbProviderClassType
    NotInitialized = 0
    [Unknown]
    [Net]
    [OleDb]
    [Odbc]
    [Dsn]
    [Web]
    [Text]
End Enum

Public Enum DbProviderType
    ''' <summary>
    ''' Only the first member is numbered here, so the rest count up by one: Unknown is 1,
    ''' SqlServerNet 2, SqlServerOleDb 3. Inserting a member shifts every value after it.
    ''' </summary>
    NotInitialized = 0
    'Unknown Db and Connection
    [Unknown]
    'SQL Server Data store
    [SqlServerNet]
    [SqlServerOleDb]
    [SqlServerOleDb10]
    [SqlServerOleDb11]
    [SqlServerOdbc]
    SqlServerOdbc10
    SqlServerOdbc11
    'Oracle
    [OracleNet]
    [OracleOleDb]
    [OracleOleDbMS]
    [OracleOdbc]
    [OracleOdbcMS]
    'DB2
    [DB2Net]
    [DB2OleDb]
    [DB2OleDbMS]
    [DB2Odbc]
    [MySqlNet]
    [MySqlOleDb]
    [MySqlOdbc]
    [NuoDbNet]
    [NuoDbOdbc]
    [SqlServerCeNet]
    [SqlServerCeOleDb]
    [GaltarioText]
    [GaltarioWeb]
End Enum

''' <summary>
''' Unlike the other enums, every value here is pinned explicitly, so reordering or inserting
''' members leaves the existing numbers unchanged.
''' </summary>
Public Enum DbServerType
    'Unknown Db and Connection
    [NotInitialized] = 0
    [Unknown] = 1
    'SQL Server Data store
    [SqlServer] = 2
    'Oracle
    [Oracle] = 3
    'DB2
    [DB2] = 4
    [MySql] = 5
    SqlServerCE = 6
    [OData] = 7
    [Text] = 8
    [NuoDB] = 9
End Enum

Public Enum DbExecuteStatus
    [NotInitialized] = 0
    [Ok]
    BadConnectionString
    ServerNotFound
    DatabaseNotFound
    LoginNotFound
    SqlError
    GeneralError
    CertificateNotTrusted
    EncryptionNotSupported
    SysNotSupported
    BracketsNotSupported
    ProviderNotInstalled
    NoPermission
    UnknownProviderName
    EmptyConnectionString
    UnhandledException
End Enum

Public Enum DbExcelType
    Unknown
    NotSupported
    NullType
    StringType
    IntegerType
    DoubleType
    BooleanType
    DateTimeType
    DateType
    TimeType
    DateTimeOffsetType
    GuidType
    VariantType ' maps to object
    RefCursor
    ImageType
End Enum

''' <summary>
''' The context is passed ByRef, so the callback can replace the caller's value outright, not only
''' change the object it refers to.
''' </summary>
Public Delegate Sub DbDataReaderProcessor(Of T)(ByVal dataReader As IDataReader, ByRef context As T)


Public Class CustomToolStripProfessionalRenderer

    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' Turning RoundedEdges off makes tool strips drawn with this renderer use square corners.
    ''' </summary>
    Public Sub New()
        Me.RoundedEdges = False
    End Sub

End Class

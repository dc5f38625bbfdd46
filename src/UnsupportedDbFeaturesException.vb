Option Strict On

Imports System.Runtime.Serialization

''' <summary>
''' Represents exception if current database feature is not supported.
''' </summary>
<Serializable()> _
Public Class UnsupportedDbFeaturesException
    Inherits Exception
    ''' <summary>
    ''' Initializes a new instance of the <see cref="UnsupportedDbFeaturesException"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="UnsupportedDbFeaturesException"/> class.
    ''' </summary>
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="UnsupportedDbFeaturesException"/> class.
    ''' </summary>
    Public Sub New(serverType As DbServerType)
        ' The message carries the enum name of the server type.
        MyBase.New("Unknown server type: " & serverType.ToString())
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="UnsupportedDbFeaturesException"/> class.
    ''' </summary>
    Public Sub New(providerType As DbProviderType)
        ' The message carries the enum name of the provider type.
        MyBase.New("Unknown provider type: " & providerType.ToString())
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="UnsupportedDbFeaturesException"/> class.
    ''' </summary>
    Public Sub New(message As String, inner As Exception)
        MyBase.New(message, inner)
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="UnsupportedDbFeaturesException"/> class.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        ' Needed so the Serializable exception can be rebuilt when deserialized. Without it,
        ' deserialization fails with a missing-constructor error.
        MyBase.New(info, context)
    End Sub
End Class

Public Class NamePropertyComparer(Of T)
    Implements IComparer(Of T)
    Public Property PropertyName As String
        Get
            Return mPropertyName
        End Get
        Set(value As String)
            mPropertyName = value
        End Set
    End Property
    Dim mPropertyName As String
    Public Sub New(ByVal propertyName As String)
        Me.PropertyName = propertyName
    End Sub
    Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
        ' Nothing sorts before any item.
        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is null and y is null, they're
                ' equal.
                Return 0
            Else
                ' If x is null and y is not null, y
                ' is greater.
                Return -1
            End If
        Else
            ' If x is not null and y is null, x
            ' is greater.
            If y Is Nothing Then
                Return 1
            End If
            ' Get the property information based on the type of each parameter.
            Dim propertyInfoX As System.Reflection.PropertyInfo = x.[GetType]().GetProperty(PropertyName)
            Dim propertyInfoY As System.Reflection.PropertyInfo = y.[GetType]().GetProperty(PropertyName)
            ' Ordinal compares character codes, so "Zeta" sorts before "alpha". A property value
            ' of Nothing stays Nothing after CStr and sorts before any string.
            Return [String].Compare(CStr(propertyInfoX.GetValue(x, Nothing)), CStr(propertyInfoY.GetValue(y, Nothing)), StringComparison.Ordinal)
        End If
    End Function

End Class

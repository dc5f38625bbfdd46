' Describes one database column type: the Excel value kind and DbType it maps to, plus composite
' format strings for its type name, its SELECT expression and its SQL literals. Instances come
' from the Friend constructor, from Clone or from GetNotSupported. Callers that need a per-column
' variant clone a stored entry first and then change the copy. IsReadOnly is computed from
' ExcelType and SqlValueFormat on each read, so setting either one on a copy changes it.
Option Strict On
Imports System.ComponentModel
Imports System.Data
Imports System.Globalization
Imports System.Sql

''' <summary>
''' Database data type.
''' </summary>
Public Class DbDataTypeProperties
    Public Property DataType() As String
    Public Property ExcelType() As DbExcelType = DbExcelType.Unknown
    Public Property DbType() As DbType = DbType.Object
    Public Property DataTypeNameFormat() As String
    Public Property SelectFieldFormat() As String
    Public Property IsWhereSuitable() As Boolean
    Public Property SqlValueFormat() As String
    Public Property ToStringFormat() As String
    Public Property MaxSelectLength() As Integer
    Public Property MaxSelectFieldFormat() As String
    ''' <summary>
    ''' True when ExcelType is NotSupported, Unknown or ImageType, or when there is no
    ''' SqlValueFormat from which to build a literal.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return Me.ExcelType = DbExcelType.NotSupported OrElse Me.ExcelType = DbExcelType.Unknown OrElse Me.ExcelType = DbExcelType.ImageType OrElse String.IsNullOrEmpty(Me.SqlValueFormat)
        End Get
    End Property

    ''' <summary>
    ''' Used by GetNotSupported; every string stays Nothing and DbType stays Object.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Sub New(dataType As String, excelType As DbExcelType, dbType As DbType, dataTypeNameFormat As String, selectFieldFormat As String,
                    isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String, maxSelectLength As Integer, maxSelectFieldFormat As String)
        Me.DataType = dataType
        Me.ExcelType = excelType
        Me.DbType = dbType
        Me.DataTypeNameFormat = dataTypeNameFormat
        Me.SelectFieldFormat = selectFieldFormat
        Me.IsWhereSuitable = isWhereSuitable
        Me.SqlValueFormat = sqlValueFormat
        Me.ToStringFormat = toStringFormat
        Me.MaxSelectLength = maxSelectLength
        Me.MaxSelectFieldFormat = maxSelectFieldFormat
    End Sub

    ''' <summary>
    ''' Copies all ten stored values into a new instance, so the copy can be changed without
    ''' altering the shared entry it came from.
    ''' </summary>
    Friend Function Clone() As DbDataTypeProperties
        Return New DbDataTypeProperties(Me.DataType, Me.ExcelType, Me.DbType, Me.DataTypeNameFormat, Me.SelectFieldFormat, Me.IsWhereSuitable, Me.SqlValueFormat,
                                        Me.ToStringFormat, Me.MaxSelectLength, Me.MaxSelectFieldFormat)
    End Function

    ''' <summary>
    ''' The result is read-only, and its FormatDataType returns Nothing because DataType is Nothing.
    ''' </summary>
    Friend Shared Function GetNotSupported() As DbDataTypeProperties
        Dim res = New DbDataTypeProperties()
        res.ExcelType = DbExcelType.NotSupported

        Return res
    End Function

    ''' <summary>
    ''' The name format receives {0} the type name, {1} maxLength, {2} precision and {3} scale, and
    ''' empty values leave "()" or "(,)", which are removed. For example, "{0}({1})" with "varchar"
    ''' and an empty length gives "varchar", and with "varbinary" and "-1" gives "varbinary(max)".
    ''' </summary>
    Public Function FormatDataType(maxLength As String, precision As String, scale As String) As String
        If String.IsNullOrEmpty(Me.DataType) OrElse String.IsNullOrEmpty(Me.DataTypeNameFormat) Then
            Return Nothing
        ElseIf String.Equals(Me.DataType, "DECFLOAT", StringComparison.OrdinalIgnoreCase)
            ' A precision of "8" yields DECFLOAT(16); any other value, including Nothing, yields
            ' DECFLOAT(34).
            If precision = "8" Then
                Return "DECFLOAT(16)"
            Else
                Return "DECFLOAT(34)"
            End If
        Else
            Return String.Format(CultureInfo.InvariantCulture, Me.DataTypeNameFormat, DataType, maxLength, precision, scale).
                Replace("(,)", "").Replace("()", "").Replace("varbinary(-1)", "varbinary(max)")
        End If
    End Function

    Public Function FormatSelectField(fieldName As String) As String
        Dim isCasted As Boolean
        Return FormatSelectField(fieldName, isCasted)
    End Function

    ''' <summary>
    ''' Returns an empty string when the field name or the select format is empty, leaving isCasted
    ''' as passed; otherwise isCasted is true exactly when the format contains an opening
    ''' parenthesis.
    ''' </summary>
    Public Function FormatSelectField(fieldName As String, ByRef isCasted As Boolean) As String
        If String.IsNullOrEmpty(fieldName) Then
            Return String.Empty
        ElseIf String.IsNullOrEmpty(Me.SelectFieldFormat) Then
            Return String.Empty
        End If

        isCasted = Me.SelectFieldFormat.Contains("(")

        Return String.Format(CultureInfo.InvariantCulture, Me.SelectFieldFormat, fieldName)
    End Function
End Class

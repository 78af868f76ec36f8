Option Strict On
Option Explicit On


''' <summary>
''' One column of a SqlDataPanel or SqlDataForm: its name, the value to write as text, its
''' SQL Server type and the schema facts that shape the generated input. Serializable, since
''' the list of fields is kept in ViewState.
''' </summary>
<Serializable()> _
Public Class DataField

    Private _dataFieldName As String
    Private _dataFieldValue As String
    Private _dataFieldType As System.Data.SqlDbType
    Private _dataFieldSize As Integer
    Private _dataFieldReadOnly As Boolean
    Private _dataFieldAllowNull As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal name As String, ByVal value As String, ByVal type As System.Data.SqlDbType)
        _dataFieldName = name
        _dataFieldValue = value
        _dataFieldType = type
    End Sub

    Public Property DataFieldName() As String
        Get
            Return _dataFieldName
        End Get
        Set(ByVal Value As String)
            _dataFieldName = Value
        End Set
    End Property

    Public Property DataFieldValue() As String
        Get
            Return _dataFieldValue
        End Get
        Set(ByVal Value As String)
            _dataFieldValue = Value
        End Set
    End Property

    Public Property DataFieldType() As System.Data.SqlDbType
        Get
            Return _dataFieldType
        End Get
        Set(ByVal Value As System.Data.SqlDbType)
            _dataFieldType = Value
        End Set
    End Property

    Public Property DataFieldSize() As Integer
        Get
            Return _dataFieldSize
        End Get
        Set(ByVal Value As Integer)
            _dataFieldSize = Value
        End Set
    End Property

    Public Property DataFieldReadOnly() As Boolean
        Get
            Return _dataFieldReadOnly
        End Get
        Set(ByVal Value As Boolean)
            _dataFieldReadOnly = Value
        End Set
    End Property

    Public Property DataFieldAllowNull() As Boolean
        Get
            Return _dataFieldAllowNull
        End Get
        Set(ByVal Value As Boolean)
            _dataFieldAllowNull = Value
        End Set
    End Property
End Class

Option Strict On
Option Explicit On


''' <summary>
''' Radio button that records the database column it edits, that column's SQL Server type, and
''' whether it may be written back.
''' </summary>
Public Class DataRadioButton
    Inherits System.Web.UI.WebControls.RadioButton
    Implements IDataFormInterface

    ''' <summary>
    ''' No initializer, so DataField is Nothing until assigned.
    ''' </summary>
    Private _dataField As String

    Public Overloads Property DataReadOnly() As Boolean Implements IDataFormInterface.DataReadOnly
        Get
            Return _dataReadOnly
        End Get
        Set(ByVal Value As Boolean)
            _dataReadOnly = Value
        End Set
    End Property

    Private _dataReadOnly As Boolean = False

    Public Overloads Property DataField() As String Implements IDataFormInterface.DataField
        Get
            Return _dataField
        End Get
        Set(ByVal Value As String)
            _dataField = Value
        End Set
    End Property

    Public Overloads Property DataType() As System.Data.SqlDbType Implements IDataFormInterface.DataType
        Get
            Return _dataType
        End Get
        Set(ByVal Value As System.Data.SqlDbType)
            _dataType = Value
        End Set
    End Property

    ''' <summary>
    ''' No initializer: the zero value, BigInt, is what Save and Update send as an untyped
    ''' parameter, as the OleDb twin does with Empty.
    ''' </summary>
    Private _dataType As System.Data.SqlDbType
End Class

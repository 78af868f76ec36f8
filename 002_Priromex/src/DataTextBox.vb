Option Strict On
Option Explicit On


''' <summary>
''' Text box that records the database column it edits, that column's SQL Server type, and whether it
''' may be written back.
''' </summary>
Public Class DataTextBox
    Inherits System.Web.UI.WebControls.TextBox
    Implements IDataFormInterface

    ''' <summary>
    ''' Starts empty rather than Nothing.
    ''' </summary>
    Private _dataField As String = String.Empty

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
    ''' Unlike the list controls, which start untyped, this defaults to VarChar, so an untyped
    ''' text box reports a string column.
    ''' </summary>
    Private _dataType As System.Data.SqlDbType = SqlDbType.VarChar
End Class

' Turns a TextBox into a data form field by implementing IOleDbDataFormInterface through
' DataField, DataType and DataReadOnly, each of which only stores its value in a private field.
' These values are not kept in ViewState, so they have to be set again on every request.
Option Strict On
Option Explicit On


Public Class OleDbDataTextBox
    Inherits System.Web.UI.WebControls.TextBox
    Implements IOleDbDataFormInterface

    ''' <summary>
    ''' Starts as String.Empty rather than Nothing before DataField is set.
    ''' </summary>
    Private _dataField As String = String.Empty

    Public Overloads Property DataReadOnly() As Boolean Implements IOleDbDataFormInterface.DataReadOnly
        Get
            Return _dataReadOnly
        End Get
        Set(ByVal Value As Boolean)
            _dataReadOnly = Value
        End Set
    End Property

    Private _dataReadOnly As Boolean = False

    Public Overloads Property DataField() As String Implements IOleDbDataFormInterface.DataField
        Get
            Return _dataField
        End Get
        Set(ByVal Value As String)
            _dataField = Value
        End Set
    End Property

    Public Overloads Property DataType() As System.Data.OleDb.OleDbType Implements IOleDbDataFormInterface.DataType
        Get
            Return _dataType
        End Get
        Set(ByVal Value As System.Data.OleDb.OleDbType)
            _dataType = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as VarChar, so the type is already set before anyone assigns one.
    ''' </summary>
    Private _dataType As System.Data.OleDb.OleDbType = OleDb.OleDbType.VarChar
End Class

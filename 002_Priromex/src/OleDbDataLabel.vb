' Turns a Label into a data form field by implementing IOleDbDataFormInterface through DataField,
' DataType and DataReadOnly, each of which only stores its value in a private field. These values
' are not kept in ViewState, so they have to be set again on every request.
Option Strict On
Option Explicit On


Public Class OleDbDataLabel
    Inherits System.Web.UI.WebControls.Label
    Implements IOleDbDataFormInterface

    Private _dataField As String

    Public Overloads Property DataReadOnly() As Boolean Implements IOleDbDataFormInterface.DataReadOnly
        Get
            Return _dataReadOnly
        End Get
        Set(ByVal Value As Boolean)
            _dataReadOnly = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as True, and the Label is the only control in these files that starts read-only.
    ''' </summary>
    Private _dataReadOnly As Boolean = True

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
    ''' Starts as Empty until a type is assigned.
    ''' </summary>
    Private _dataType As System.Data.OleDb.OleDbType = OleDb.OleDbType.Empty
End Class

''' <summary>
''' Declares matching OLE DB and SQL Server contracts: field interfaces give a control's column,
''' database type and read-only flag, while container interfaces locate one row by table, key field
''' and key value and offer Refresh.
''' </summary>
Public Interface IOleDbDataFormInterface

	Property DataField() As String
	Property DataType() As System.Data.OleDb.OleDbType
	Property DataReadOnly() As Boolean

End Interface

Public Interface IDataFormInterface

	Property DataField() As String
	Property DataType() As System.Data.SqlDbType
	Property DataReadOnly() As Boolean

End Interface

Public Interface ISqlDataControlContainer

	Property DataKeyValue() As String
	Property TableName() As String
	Property DataKeyField() As String

	Sub Refresh()

End Interface

Public Interface IOleDbDataControlContainer

	Property DataKeyValue() As String
	Property TableName() As String
	Property DataKeyField() As String

	Sub Refresh()

End Interface

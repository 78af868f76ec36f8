''' <summary>
''' Names four data form modes: custom, add record, update record, update table.
''' </summary>
Public Enum DataFormMode
	Custom
	AddRecord
	UpdateRecord
	UpdateTable
End Enum

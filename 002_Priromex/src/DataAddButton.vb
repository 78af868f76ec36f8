Option Strict On
Option Explicit On


''' <summary>
''' Button whose CommandName is "Add", so that a click inside a SqlDataPanel, SqlDataForm or
''' OleDbDataPanel bubbles up to OnBubbleEvent and runs that control's Add action.
''' </summary>
Public Class DataAddButton
    Inherits System.Web.UI.WebControls.Button

    Public Sub New()
        MyBase.New()
        Me.CommandName = "Add"
    End Sub
End Class

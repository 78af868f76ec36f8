Option Strict On
Option Explicit On


''' <summary>
''' Button whose CommandName is "Cancel", so that a click inside a SqlDataPanel, SqlDataForm or
''' OleDbDataPanel bubbles up to OnBubbleEvent and runs that control's Cancel action.
''' </summary>
Public Class DataCancelButton
    Inherits System.Web.UI.WebControls.Button

    Public Sub New()
        MyBase.New()
        Me.CommandName = "Cancel"
    End Sub
End Class

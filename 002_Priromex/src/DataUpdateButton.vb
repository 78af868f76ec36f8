Option Strict On
Option Explicit On


''' <summary>
''' Button whose CommandName is "Update", so that a click inside a SqlDataPanel, SqlDataForm or
''' OleDbDataPanel bubbles up to OnBubbleEvent and runs that control's Update action.
''' </summary>
Public Class DataUpdateButton
    Inherits System.Web.UI.WebControls.Button

    Public Sub New()
        MyBase.New()
        Me.CommandName = "Update"
    End Sub
End Class

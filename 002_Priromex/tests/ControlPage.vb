Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' The page that the library's tests request from the host (Pages/Control.aspx). On every request,
''' as markup would, it holds a SqlDataPanel inside a form, or a SqlDataForm, set up from the query
''' string: control (panel or form), table, mode, key (DataKeyValue of DataKeyField "Id", or of
''' keyfield), submit=1 (ShowSubmit), declared=1 (Data* controls and buttons inside instead of the
''' automatic form; redirect sets the buttons' CommandArgument) and navigator=1 (a SqlDataNavigator
''' over it).
''' The Events label shows the Submit and Cancel events and the navigator's BOF and EOF.
''' </summary>
Public Class ControlPage
    Inherits Page

    ''' <summary>
    ''' EnableViewState is turned off below, so the label's Text starts empty on each request and
    ''' shows only the events raised during that post, for example "Submit " after one Submit click.
    ''' </summary>
    Private ReadOnly _events As New Label

    ''' <summary>
    ''' Controls are built in OnInit so they are in the tree before ViewState and posted data are
    ''' loaded; that is what lets the containers and the navigator read their posted state and raise
    ''' their events.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        Dim query = Request.QueryString
        Dim container As Control
        Dim data As ISqlDataControlContainer
        ' Stays Nothing unless navigator=1. In that case the same connection object goes to both
        ' the container and the navigator.
        Dim connection As SqlConnection = Nothing
        If query("navigator") = "1" Then
            connection = New SqlConnection(ConfigurationManager.AppSettings("connectionString"))
        End If
        If query("control") = "form" Then
            Dim form As New SqlDataForm
            ' Enum.Parse throws when mode is absent or is not a DataFormMode name, so every
            ' request must carry a valid mode.
            form.Mode = CType([Enum].Parse(GetType(DataFormMode), query("mode")), DataFormMode)
            ' When submit is absent the query value is Nothing, which VB compares as an empty
            ' string, so ShowSubmit is False.
            form.ShowSubmit = query("submit") = "1"
            form.Connection = connection
            AddHandler form.Submit, AddressOf Submitted
            AddHandler form.Cancel, AddressOf Cancelled
            ' Both variables refer to one object: container is used as a Control for its ID,
            ' children and Parent, and data is used for the table and key settings.
            container = form
            data = form
            Controls.Add(form)
        Else
            ' Only the panel is wrapped in an HtmlForm; the SqlDataForm branch adds its control
            ' straight to the page.
            Dim form As New HtmlForm
            Dim panel As New SqlDataPanel
            panel.Mode = CType([Enum].Parse(GetType(DataFormMode), query("mode")), DataFormMode)
            panel.ShowSubmit = query("submit") = "1"
            panel.Connection = connection
            AddHandler panel.Submit, AddressOf Submitted
            AddHandler panel.Cancel, AddressOf Cancelled
            form.Controls.Add(panel)
            container = panel
            data = panel
            Controls.Add(form)
        End If
        ' A fixed ID keeps the rendered names the same between requests; the tests find fields by
        ' the end of their names, whatever prefix this adds.
        container.ID = "Data"
        data.TableName = query("table")
        ' The default "Id" applies only when keyfield is absent. A composite list such as
        ' "Id,Name" is passed through unchanged.
        data.DataKeyField = If(query("keyfield"), "Id")
        ' key may be absent, which leaves DataKeyValue Nothing, as in the AddRecord and
        ' UpdateTable requests.
        data.DataKeyValue = query("key")
        ' redirect may be Nothing. Whatever it holds becomes the CommandArgument of every declared
        ' button.
        If query("declared") = "1" Then AddDeclaredControls(container, query("redirect"))
        If query("navigator") = "1" Then
            Dim navigator As New SqlDataNavigator
            navigator.ID = "Navigator"
            navigator.ControlToNavigate = data
            navigator.Connection = connection
            AddHandler navigator.MoveFirst, AddressOf Moved
            AddHandler navigator.MovePrevious, AddressOf Moved
            AddHandler navigator.MoveNext, AddressOf Moved
            AddHandler navigator.MoveLast, AddressOf Moved
            ' AddAt(0) places the navigator ahead of the container within the container's parent.
            ' For the panel that parent is the HtmlForm, and for the form it is the page.
            container.Parent.Controls.AddAt(0, navigator)
        End If
        _events.ID = "Events"
        _events.EnableViewState = False
        Controls.Add(_events)
    End Sub

    ''' <summary>
    ''' Builds one control of each Data kind, plus a DerivedTextBox and the three buttons. Only Age
    ''' gets an explicit DataType; the others keep their class defaults.
    ''' </summary>
    Private Sub AddDeclaredControls(ByVal container As Control, ByVal redirect As String)
        Dim name As New DataTextBox
        name.ID = "Name"
        name.DataField = "Name"
        Dim notes As New DerivedTextBox
        notes.ID = "Notes"
        notes.DataField = "Notes"
        Dim id As New DataLabel
        id.ID = "IdLabel"
        id.DataField = "Id"
        Dim age As New DataTextBox
        age.ID = "Age"
        age.DataField = "Age"
        age.DataType = SqlDbType.Int
        Dim active As New DataCheckBox
        active.ID = "Active"
        active.DataField = "Active"
        Dim city As New DataDropDownList
        city.ID = "City"
        city.DataField = "City"
        city.Items.Add("Oslo")
        city.Items.Add("Rome")
        Dim color As New DataListBox
        color.ID = "Color"
        color.DataField = "Color"
        color.Items.Add("Red")
        color.Items.Add("Blue")
        Dim size As New DataCheckBoxList
        size.ID = "Size"
        size.DataField = "Size"
        size.Items.Add("S")
        size.Items.Add("M")
        Dim shape As New DataRadioButtonList
        shape.ID = "Shape"
        shape.DataField = "Shape"
        shape.Items.Add("Round")
        shape.Items.Add("Square")
        Dim vip As New DataRadioButton
        vip.ID = "Vip"
        vip.DataField = "Vip"
        ' The controls are added to the container in this order.
        For Each control As Control In New Control() {name, notes, id, age, active, city, color, size, shape, vip, _
                                                      New DataAddButton, New DataUpdateButton, New DataCancelButton}
            If TypeOf control Is Button Then
                Dim button = CType(control, Button)
                ' ID and Text both come from CommandName, so the buttons render with the texts
                ' Add, Update and Cancel that HostPage.Click looks up.
                button.ID = button.CommandName & "Button"
                button.Text = button.CommandName
                button.CommandArgument = redirect
            End If
            container.Controls.Add(control)
        Next
    End Sub

    ''' <summary>
    ''' Appends rather than assigns, so several events raised in one post accumulate in order.
    ''' </summary>
    Private Sub Submitted(ByVal s As Object, ByVal e As EventArgs)
        _events.Text &= "Submit "
    End Sub

    Private Sub Cancelled(ByVal s As Object, ByVal e As EventArgs)
        _events.Text &= "Cancel "
    End Sub

    Private Sub Moved(ByVal s As Object, ByVal e As EventArgs)
        ' This handler is attached only to the navigator's four Move events, so the sender is the
        ' navigator. BOF and EOF are read after the move has happened.
        Dim navigator = CType(s, SqlDataNavigator)
        _events.Text &= String.Format("BOF={0} EOF={1} ", navigator.BOF, navigator.EOF)
    End Sub
End Class

''' <summary>A page's own type derived from DataTextBox, which the containers match by no case.</summary>
Public Class DerivedTextBox
    Inherits DataTextBox
End Class

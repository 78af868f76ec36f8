Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel

''' <summary>
''' Pages through a table one key at a time: it loads the ordered key list, keeps the position in
''' ViewState and hands the current key to ControlToNavigate, which then refreshes itself.
''' </summary>
<ToolboxData("<{0}:SqlDataNavigator runat=server></{0}:SqlDataNavigator>")> _
Public Class SqlDataNavigator
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.INamingContainer

    ''' <summary>
    ''' Each of these events is raised at the end of its button handler, whether or not the position
    ''' actually changed.
    ''' </summary>
    Public Event MoveNext(s As Object, e As EventArgs)
    Public Event MovePrevious(s As Object, e As EventArgs)
    Public Event MoveFirst(s As Object, e As EventArgs)
    Public Event MoveLast(s As Object, e As EventArgs)

    Protected Sub OnMoveFirst(e As EventArgs)
        RaiseEvent MoveFirst(Me, e)
    End Sub

    Private Sub btnButton_MoveFirst(s As Object, e As EventArgs)
        ' The index is reset to 0 even when there are no keys; BOF and EOF are left as they are.
        CurrentRecordIndex = 0
        ' Column 0 is the key, because the query selects only the key field. With no keys
        ' nothing moves.
        If _dataKeys.Rows.Count > 0 Then
            _controlToNavigate.DataKeyValue = _dataKeys.Rows(CurrentRecordIndex).Item(0)
            _controlToNavigate.Refresh()
        End If
        OnMoveFirst(EventArgs.Empty)
    End Sub


    Protected Sub OnMovePrevious(e As EventArgs)
        RaiseEvent MovePrevious(Me, e)
    End Sub
    Private Sub btnButton_MovePrevious(s As Object, e As System.EventArgs)
        ' A step back only happens above index 0, so index 3 becomes 2. At index 0 it sets BOF
        ' instead and does not refresh the target. EOF is cleared because a step back leaves the
        ' end.
        If CurrentRecordIndex > 0 Then
            _eof = False
            CurrentRecordIndex = CurrentRecordIndex - 1
            _controlToNavigate.DataKeyValue = _dataKeys.Rows(CurrentRecordIndex).Item(0)
            _controlToNavigate.Refresh()
        Else
            _bof = True
        End If

        OnMovePrevious(EventArgs.Empty)
    End Sub
    Protected Sub OnMoveNext(e As EventArgs)
        RaiseEvent MoveNext(Me, e)
    End Sub
    Private Sub btnButton_MoveNext(s As Object, e As System.EventArgs)
        Context.Trace.Warn("Move Next")


        ' With 5 keys the last index is 4: from 3 it moves to 4, and at 4 it sets EOF. With no
        ' keys the bound is -1, so 0 < -1 fails and only EOF is set.
        If CurrentRecordIndex < _dataKeys.Rows.Count - 1 Then
            _bof = False
            CurrentRecordIndex = CurrentRecordIndex + 1
            _controlToNavigate.DataKeyValue = _dataKeys.Rows(CurrentRecordIndex).Item(0)
            _controlToNavigate.Refresh()
        Else
            _eof = True
        End If

        OnMoveNext(EventArgs.Empty)
    End Sub

    Protected Sub OnMoveLast(e As EventArgs)
        RaiseEvent MoveLast(Me, e)
    End Sub
    Private Sub btnButton_MoveLast(s As Object, e As System.EventArgs)
        ' The last index is the row count minus one; with 10 keys that is 9. With no keys
        ' nothing moves.
        If _dataKeys.Rows.Count > 0 Then
            CurrentRecordIndex = _dataKeys.Rows.Count - 1
            _controlToNavigate.DataKeyValue = _dataKeys.Rows(CurrentRecordIndex).Item(0)
            _controlToNavigate.Refresh()
        End If
        OnMoveLast(EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' _dataKeys is filled by LoadDataKeys during OnLoad, and the button click handlers run after
    ''' Load, so the table exists when they index into it.
    ''' </summary>
    Private _controlToNavigate As ISqlDataControlContainer = Nothing
    Private _connection As SqlConnection = Nothing
    Private _dataKeys As DataTable = Nothing
    ''' <summary>
    ''' EOF and BOF are plain fields and are not kept in ViewState, so they start as False on each
    ''' request and reflect only the latest click.
    ''' </summary>
    Private _eof As Boolean = False
    Private _bof As Boolean = False

    ''' <summary>
    ''' The cell is created with the control, so CreateChildControls can add it and OnPreRender can
    ''' later set its text.
    ''' </summary>
    Private _navCell As New TableCell
    Private _itemStyle As New TableItemStyle


    Dim _showRecordIndex As Boolean = True
    <Category("Appearance"), Description("Shows current record")> Property ShowRecordIndex() As Boolean
        Get
            Return _showRecordIndex
        End Get
        Set(ByVal Value As Boolean)
            _showRecordIndex = Value
        End Set
    End Property

    <Browsable(False)> ReadOnly Property ItemStyle() As System.Web.UI.WebControls.TableItemStyle
        Get
            Return _itemStyle
        End Get
    End Property


    <Browsable(False)> Property ControlToNavigate() As ISqlDataControlContainer
        Set(Value As ISqlDataControlContainer)
            _controlToNavigate = Value
        End Set
        Get
            Return _controlToNavigate
        End Get
    End Property

    <Browsable(False)> Property Connection() As Object
        Set(Value As Object)
            ' The property is typed Object, but the value is stored in a SqlConnection field, so
            ' any other type fails at this conversion.
            _connection = Value
        End Set
        Get
            Return _connection
        End Get
    End Property

    Property EOF() As Boolean
        Set(Value As Boolean)
            _eof = Value
        End Set
        Get
            Return _eof
        End Get
    End Property
    Property BOF() As Boolean
        Set(Value As Boolean)
            _bof = Value
        End Set
        Get
            Return _bof
        End Get
    End Property
    Property CurrentRecordIndex() As Integer
        Get
            ' When ViewState has no entry yet, CType of Nothing to Integer gives 0, so the
            ' position starts at the first record.
            Return CType(ViewState("CurrentRecordIndex"), Integer)
        End Get
        Set(ByVal Value As Integer)
            ViewState("CurrentRecordIndex") = Value
        End Set
    End Property

    Private Sub LoadDataKeys()
        Dim adapterDataKeys As SqlDataAdapter
        Dim dsDataKeys As DataSet

        ' On postbacks the key table cached in ViewState is reused, and the database is queried
        ' only when no table is cached.
        _dataKeys = ViewState("DataKeys")

        If _dataKeys Is Nothing Then

            Context.Trace.Warn("Retrieving Keys for Navigator")

            Dim dataKeyField As String = _controlToNavigate.DataKeyField.Trim
            Dim tableName As String = _controlToNavigate.TableName.Trim


            ' If either name is blank, nothing is queried and _dataKeys is an empty table.
            _dataKeys = New DataTable
            If dataKeyField <> String.Empty And tableName <> String.Empty Then

                ' With key field "Id" and table "Items" this gives "Select Id From Items Order by
                ' Id". The ordering sets the order in which next and previous step through the
                ' keys.
                Dim sql As String = String.Format("Select {0} From {1} Order by {0}", dataKeyField, tableName)

                adapterDataKeys = New SqlDataAdapter(sql, _connection)
                dsDataKeys = New DataSet
                ' Fill opens and closes the connection itself if it is not already open.
                adapterDataKeys.Fill(dsDataKeys)
                _dataKeys = dsDataKeys.Tables(0)
                ' Only a queried table is cached. When a name is blank, the empty table is not
                ' stored, so the names are checked again on the next request.
                ViewState("DataKeys") = _dataKeys

                ' The first record is selected only on the first request, and only when there is
                ' one. On postbacks the position comes from ViewState instead.
                If Not Page.IsPostBack And _dataKeys.Rows.Count > 0 Then
                    CurrentRecordIndex = 0
                    _controlToNavigate.DataKeyValue = _dataKeys.Rows(CurrentRecordIndex).Item(0)
                    _controlToNavigate.Refresh()
                End If

            End If

        End If
    End Sub
    Protected Overrides Sub CreateChildControls()
        ' Builds a one-row table with four buttons in the order first, previous, next, last, plus
        ' an optional counter cell. Handlers are attached every time the row is built, so clicks
        ' are routed after a postback.
        Dim tblContainer As New Table
        Dim tblRow As TableRow
        Dim btnButton As Button
        Dim tblCell As TableCell

        tblRow = New TableRow

        btnButton = New Button
        btnButton.Text = "<<"
        ' CausesValidation is off so that failing validators elsewhere on the page do not block
        ' navigation.
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MoveFirst
        tblCell = New TableCell
        tblCell.Controls.Add(btnButton)
        tblRow.Cells.Add(tblCell)

        btnButton = New Button
        btnButton.Text = "<"
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MovePrevious
        tblCell = New TableCell
        tblCell.Controls.Add(btnButton)
        tblRow.Cells.Add(tblCell)

        btnButton = New Button
        btnButton.Text = ">"
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MoveNext
        tblCell = New TableCell
        tblCell.Controls.Add(btnButton)
        tblRow.Cells.Add(tblCell)

        btnButton = New Button
        btnButton.Text = ">>"
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MoveLast
        tblCell = New TableCell
        tblCell.Controls.Add(btnButton)
        tblRow.Cells.Add(tblCell)

        ' The field is read here, so ShowRecordIndex must be set before the child controls are
        ' created to have an effect.
        If _showRecordIndex Then
            _navCell.ApplyStyle(_itemStyle)
            tblRow.Cells.Add(_navCell)
        End If

        tblContainer.Rows.Add(tblRow)
        Controls.Add(tblContainer)

    End Sub
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)

        ' ControlToNavigate must be assigned before Load, because LoadDataKeys reads its key field
        ' and table name.
        If _controlToNavigate Is Nothing Then
            Throw New System.ArgumentException("SqlDataNavigator could not find a control to navigate!")
        End If

        ' Keys are loaded before MyBase.OnLoad raises Load, so the page's Load handlers already
        ' see the key list and the refreshed target.
        LoadDataKeys()
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        ' The counter is written last, after any click has moved the index. Index 2 with 10 keys
        ' shows "Record 3 of 10".
        _navCell.Text = String.Format("Record {0} of {1}", CurrentRecordIndex + 1, _dataKeys.Rows.Count)
        MyBase.OnPreRender(e)
    End Sub

End Class

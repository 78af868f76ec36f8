' Draws first, previous, next and last buttons and moves through the key values of one table, one
' record at a time. Each move writes the current key into the ControlToNavigate container as its
' DataKeyValue and then calls Refresh on it. OnLoad needs ControlToNavigate to be set already. It
' loads the sorted key list from ViewState, or, on the first request, from a query through
' Connection. The click handlers run after Load and move CurrentRecordIndex, which is kept in
' ViewState. OnPreRender then writes the record position.
Option Strict On
Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Drawing.Design
Imports System.ComponentModel

<ToolboxData("<{0}:OleDbDataNavigator runat=server></{0}:OleDbDataNavigator>")> _
Public Class OleDbDataNavigator
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>
    ''' Supplies DataKeyField and TableName for the key query and receives DataKeyValue and Refresh
    ''' calls. If it is still Nothing at Load, OnLoad throws.
    ''' </summary>
    Private _controlToNavigate As IOleDbDataControlContainer = Nothing
    ''' <summary>
    ''' Used only by the key query in LoadDataKeys.
    ''' </summary>
    Private _connection As System.Data.OleDb.OleDbConnection = Nothing
    ''' <summary>
    ''' A one-column table of key values sorted by key. After the first query it is cached in
    ''' ViewState, so later postbacks reuse it without querying again.
    ''' </summary>
    Private _dataKeys As System.Data.DataTable = Nothing
    ''' <summary>
    ''' These flags are plain fields, so they reset to False on each request. A move that hits an
    ''' end sets one of them, and a move in the other direction clears it.
    ''' </summary>
    Private _eof As Boolean = False
    Private _bof As Boolean = False

    ''' <summary>
    ''' Created once and reused. CreateChildControls adds it to the button row, and OnPreRender
    ''' fills in its text.
    ''' </summary>
    Private _navCell As New TableCell
    Private _itemStyle As New TableItemStyle
    Private _showRecordIndex As Boolean = True

    ''' <summary>
    ''' Each event is raised after its button's handler runs, even when the position did not change.
    ''' </summary>
    Public Event MoveFirst(ByVal s As Object, ByVal e As System.EventArgs)
    Public Event MoveNext(ByVal s As Object, ByVal e As System.EventArgs)
    Public Event MovePrevious(ByVal s As Object, ByVal e As System.EventArgs)
    Public Event MoveLast(ByVal s As Object, ByVal e As System.EventArgs)

#Region "Properties"
    <Category("Appearance"), Description("Shows current record")> _
    Public Property ShowRecordIndex() As Boolean
        Get
            Return _showRecordIndex
        End Get
        Set(ByVal Value As Boolean)
            _showRecordIndex = Value
        End Set
    End Property


    <Browsable(False)> _
    Public ReadOnly Property ItemStyle() As TableItemStyle
        Get
            Return _itemStyle
        End Get
    End Property

    <Browsable(False)> _
    Public Property ControlToNavigate() As IOleDbDataControlContainer
        Get
            Return _controlToNavigate
        End Get
        Set(ByVal Value As IOleDbDataControlContainer)
            _controlToNavigate = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Property Connection() As Object
        Get
            Return _connection
        End Get
        Set(ByVal Value As Object)
            ' CType throws for anything that is not an OleDbConnection, but Nothing passes through
            ' unchanged.
            _connection = CType(Value, OleDb.OleDbConnection)
        End Set
    End Property

    ''' <summary>
    ''' Setting EOF or BOF only changes the flag and never moves the position.
    ''' </summary>
    Public Property EOF() As Boolean
        Get
            Return _eof
        End Get
        Set(ByVal Value As Boolean)
            _eof = Value
        End Set
    End Property

    Public Property BOF() As Boolean
        Get
            Return _bof
        End Get
        Set(ByVal Value As Boolean)
            _bof = Value
        End Set
    End Property

    Public Property CurrentRecordIndex() As Integer
        Get
            ' Before anything stores an index, the ViewState entry is Nothing and CInt turns it
            ' into 0, so the first record is assumed.
            Return CInt(ViewState("CurrentRecordIndex"))
        End Get
        Set(ByVal Value As Integer)
            ViewState("CurrentRecordIndex") = Value
        End Set
    End Property

#End Region

#Region "Movement Events"
    Protected Sub OnMoveFirst(ByVal e As EventArgs)
        RaiseEvent MoveFirst(Me, e)
    End Sub
    Private Sub btnButton_MoveFirst(ByVal s As Object, ByVal e As System.EventArgs)
        CurrentRecordIndex = 0
        ' The key is passed on as a string, so key column values must convert with CStr. With
        ' no keys nothing moves.
        If _dataKeys.Rows.Count > 0 Then
            _controlToNavigate.DataKeyValue = CStr(_dataKeys.Rows(CurrentRecordIndex).Item(0))
            _controlToNavigate.Refresh()
        End If
        OnMoveFirst(EventArgs.Empty)
    End Sub
    Protected Sub OnMovePrevious(ByVal e As EventArgs)
        RaiseEvent MovePrevious(Me, e)
    End Sub

    ''' <summary>
    ''' For example, index 3 becomes 2. Stepping back leaves the last record, so EOF is cleared. At
    ''' index 0 only BOF is set.
    ''' </summary>
    Private Sub btnButton_MovePrevious(ByVal s As Object, ByVal e As System.EventArgs)
        If CurrentRecordIndex > 0 Then
            _eof = False
            CurrentRecordIndex -= 1
            _controlToNavigate.DataKeyValue = CStr(_dataKeys.Rows(CurrentRecordIndex).Item(0))
            _controlToNavigate.Refresh()
        Else
            _bof = True
        End If
        OnMovePrevious(EventArgs.Empty)
    End Sub

    Protected Sub OnMoveNext(ByVal e As EventArgs)
        RaiseEvent MoveNext(Me, e)
    End Sub
    Private Sub btnButton_MoveNext(ByVal s As Object, ByVal e As System.EventArgs)
        Context.Trace.Warn("Move Next")
        ' With 5 keys, the index advances only while it is below 4, and reaching 4 sets EOF. With
        ' no keys the limit is -1, so EOF is set at once.
        If CurrentRecordIndex < (_dataKeys.Rows.Count - 1) Then
            _bof = False
            CurrentRecordIndex += 1
            _controlToNavigate.DataKeyValue = CStr(_dataKeys.Rows(CurrentRecordIndex).Item(0))
            _controlToNavigate.Refresh()
        Else
            _eof = True
        End If
        OnMoveNext(EventArgs.Empty)
    End Sub
    Protected Sub OnMoveLast(ByVal e As EventArgs)
        RaiseEvent MoveLast(Me, e)
    End Sub
    Private Sub btnButton_MoveLast(ByVal s As Object, ByVal e As System.EventArgs)
        ' The last row is Count - 1, e.g. 4 when there are 5 keys. With no keys nothing moves.
        If _dataKeys.Rows.Count > 0 Then
            CurrentRecordIndex = _dataKeys.Rows.Count - 1
            _controlToNavigate.DataKeyValue = CStr(_dataKeys.Rows(CurrentRecordIndex).Item(0))
            _controlToNavigate.Refresh()
        End If
        OnMoveLast(EventArgs.Empty)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Loads the navigation keys. The cached table is used when present. Otherwise a single-column
    ''' query on the key field and table fills it, stores it in ViewState and shows the first
    ''' record.
    ''' </summary>
    Private Sub LoadDataKeys()
        ' CType gives Nothing when ViewState has no DataKeys entry, and that is what triggers the
        ' query.
        _dataKeys = CType(ViewState("DataKeys"), System.Data.DataTable)
        If _dataKeys Is Nothing Then
            Context.Trace.Warn("Retrieving Keys for Navigator")
            Dim keyField As String = _controlToNavigate.DataKeyField.Trim
            Dim keyTable As String = _controlToNavigate.TableName.Trim
            ' Without a key field or table name no query runs, and _dataKeys is an empty table.
            _dataKeys = New System.Data.DataTable
            If keyField = String.Empty Or keyTable = String.Empty Then
                Exit Sub
            End If
            ' The key field and table name are placed into the SQL text exactly as given, and the
            ' key column is used both to select and to sort.
            Dim sql As String = String.Format("Select {0} From {1} Order by {0}", keyField, keyTable)
            Dim da As New System.Data.OleDb.OleDbDataAdapter(sql, _connection)
            Dim ds As New System.Data.DataSet
            ' When the connection is closed, Fill opens it for the query and then closes it again.
            da.Fill(ds)
            _dataKeys = ds.Tables(0)
            ' The keys are stored on the first load, so records added to the table later do not
            ' show up in this navigator until the ViewState is gone.
            ViewState("DataKeys") = _dataKeys
            ' On a postback the position comes from ViewState, so only the first request moves
            ' to record 0, when there is one.
            If Page.IsPostBack Or _dataKeys.Rows.Count = 0 Then
                Exit Sub
            End If
            CurrentRecordIndex = 0
            _controlToNavigate.DataKeyValue = CStr(_dataKeys.Rows(CurrentRecordIndex).Item(0))
            _controlToNavigate.Refresh()
        End If
    End Sub

#End Region

#Region "Render"

    ''' <summary>
    ''' Builds a single-row table of four buttons, plus the record cell when ShowRecordIndex is
    ''' True. Each button has its click handler attached here. CausesValidation is False so that
    ''' failing validators on the page cannot block navigation.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Dim tabButtons As New Table
        Dim rowButtons As New TableRow
        Dim cellButton As TableCell
        Dim btnButton As Button

        btnButton = New Button
        btnButton.Text = "<<"
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MoveFirst
        cellButton = New TableCell
        cellButton.Controls.Add(btnButton)
        rowButtons.Cells.Add(cellButton)

        btnButton = New Button
        btnButton.Text = "<"
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MovePrevious
        cellButton = New TableCell
        cellButton.Controls.Add(btnButton)
        rowButtons.Cells.Add(cellButton)

        btnButton = New Button
        btnButton.Text = ">"
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MoveNext
        cellButton = New TableCell
        cellButton.Controls.Add(btnButton)
        rowButtons.Cells.Add(cellButton)

        btnButton = New Button
        btnButton.Text = ">>"
        btnButton.CausesValidation = False
        AddHandler btnButton.Click, AddressOf btnButton_MoveLast
        cellButton = New TableCell
        cellButton.Controls.Add(btnButton)
        rowButtons.Cells.Add(cellButton)

        ' ShowRecordIndex and ItemStyle are read only when the child controls are built, so
        ' changes made after that do not reach the cell.
        If _showRecordIndex Then
            _navCell.ApplyStyle(_itemStyle)
            rowButtons.Cells.Add(_navCell)
        End If

        tabButtons.Rows.Add(rowButtons)

        ' Because the control implements INamingContainer, its buttons get IDs scoped to this
        ' control, which lets each postback click reach the handler attached above.
        Me.Controls.Add(tabButtons)

    End Sub

    ''' <summary>
    ''' The keys must be loaded here because ASP.NET raises postback click events after Load. The
    ''' handlers index into _dataKeys and depend on it being filled.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        If _controlToNavigate Is Nothing Then
            Throw New ArgumentException("OleDbDataNavigator could not find a control to navigate!")
        End If
        Me.LoadDataKeys()
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        ' The index is zero-based and shown one-based. For example, index 2 with 5 keys displays
        ' "Record 3 of 5".
        _navCell.Text = String.Format("Record {0} of {1}", CurrentRecordIndex + 1, _dataKeys.Rows.Count)
        MyBase.OnPreRender(e)
    End Sub

#End Region

End Class

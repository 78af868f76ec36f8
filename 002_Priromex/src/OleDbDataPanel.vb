' Builds and runs a database-backed entry form inside a Web Forms panel. When it is first built,
' it reads the column schema of TableName, or of CommandText, over OLE DB. It then renders one
' labelled input with validators for each writable column, plus Submit, Cancel, Add and Update
' buttons as the mode allows. The column list is cached in view state, so postbacks rebuild the
' same controls without another schema query. On the first request, PreRender loads the row picked
' by DataKeyField/DataKeyValue into every child control whose DataField matches a column name; on
' postback, Add and Update walk the child tree, collect values and run a parameterized INSERT or
' UPDATE through one shared connection that InitConnection opens on demand.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports System.ComponentModel
Imports System.Configuration

''' <summary>
''' A panel that generates its own child form from table metadata. It implements INamingContainer so
''' that the generated control IDs, which are the column names, are scoped to this panel and do not
''' collide with IDs elsewhere on the page.
''' </summary>
<ToolboxData("<{0}:OleDbDataPanel runat=server></{0}:OleDbDataPanel>")> _
  <DefaultProperty("TableName")> _
  Public Class OleDbDataPanel
Inherits System.Web.UI.WebControls.Panel

Implements Priromex.IOleDbDataControlContainer, INamingContainer

    ''' <summary>
    ''' Raised only by the Submit button; nothing is stored when it fires, so any saving must be
    ''' done by the handler.
    ''' </summary>
    Public Event Submit(ByVal s As Object, ByVal e As System.EventArgs)


    ''' <summary>
    ''' The connection used by every query. It is either supplied through the Connection property or
    ''' created by InitConnection.
    ''' </summary>
    Private _connection As OleDbConnection = Nothing
    ''' <summary>
    ''' Used by InitConnection ahead of the appSettings "connectionString" entry, but ignored
    ''' whenever Connection is already set.
    ''' </summary>
    Private _connectionString As String = String.Empty
    ''' <summary>
    ''' Set on the first InitConnection call so that later calls on the same instance reuse the
    ''' connection instead of opening another.
    ''' </summary>
    Private _conOpened As Boolean = False
    ''' <summary>
    ''' True when an existing connection was already open before InitConnection saw it;
    ''' DisposeConnection then leaves it open for whoever opened it.
    ''' </summary>
    Private _conInitialState As Boolean = False
    ''' <summary>
    ''' Holds two kinds of list at different times: first the column schema built by
    ''' InitDataFieldsFromDB (name, type, size, nullability, read-only), then, once Save or Update
    ''' runs, the name/value/type entries collected from the child controls, which replace it.
    ''' </summary>
    Private _dataFields As ArrayList
    ''' <summary>
    ''' Read by RenderAutoForm, where it overrides the Show* button flags. It lives only in a field,
    ''' so it must be set again on every request, for example from markup.
    ''' </summary>
    Private _dataFormMode As DataFormMode = DataFormMode.AddRecord
    ''' <summary>
    ''' When not empty, it replaces TableName only for reading the schema. Save, Update and Refresh
    ''' always build their SQL from TableName.
    ''' </summary>
    Private _commandText As String
    ''' <summary>
    ''' Receives the provider's exception message when an INSERT or UPDATE fails. It is not cleared
    ''' again within the request, and OnBubbleEvent treats Nothing as success.
    ''' </summary>
    Private _dataError As String
    Private _showAdd As Boolean = True
    Private _showCancel As Boolean = True
    Private _showUpdate As Boolean = False
    Private _showSubmit As Boolean = False
    ''' <summary>
    ''' Caption given to the generated Add button.
    ''' </summary>
    Private _addText As String = "Add Record"


    ''' <summary>
    ''' Shared by all instances in the application; it decides which literal CreateChildControls
    ''' appends after the form.
    ''' </summary>
    Private Shared _isLicensed As Boolean = False
    Private Shared _licenseString As String = String.Empty

    ''' <summary>
    ''' Status line in the first table row. RenderAutoForm turns its view state off, so an error
    ''' text appears only on the response that set it.
    ''' </summary>
    Private lblMessage As New Label


    Private _dataKeyField As String = String.Empty    'Unique key field
    Private _dataKeyValue As String = String.Empty    'value of key field

    Private _showDataNavigator As Boolean = False

    ''' <summary>
    ''' Backs the GridLines, CellPadding and CellSpacing properties and is applied to the generated
    ''' outer table.
    ''' </summary>
    Private _tableStyle As New System.Web.UI.WebControls.TableStyle
    ''' <summary>
    ''' Applied to each cell that shows a column name.
    ''' </summary>
    Private _labelStyle As New TableItemStyle
    ''' <summary>
    ''' Applied to each cell that holds a column's input control.
    ''' </summary>
    Private _fieldStyle As New TableItemStyle
    Private _headerStyle As New TableItemStyle
    Private _footerStyle As New TableItemStyle
    ''' <summary>
    ''' Applied to every generated button.
    ''' </summary>
    Private _buttonStyle As New Style

    'Style
    Private _formStyle As New Style

    ''' <summary>
    ''' Maps each character to one byte by its character code; Convert.ToByte raises
    ''' OverflowException for a character above 255. The array is declared with upper bound
    ''' chars.Length, so it has one trailing element more than the string, left at zero: "ab" gives
    ''' three bytes.
    ''' </summary>
    Private Shared Function Convert2ByteArray(ByVal s As String) As Byte()
        Dim bytes As Byte()
        Dim chars As Char() = s.ToCharArray()
        bytes = New Byte(chars.Length) {}
        Dim i As Integer
        For i = 0 To chars.Length - 1
            bytes(i) = Convert.ToByte(chars(i))
        Next
        Return bytes
    End Function

    <Browsable(False)> _
    Public ReadOnly Property FooterStyle() As TableItemStyle
        Get
            Return _footerStyle
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property FieldStyle() As TableItemStyle
        Get
            Return _fieldStyle
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property FormStyle() As Style
        Get
            Return _formStyle
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property TableStyle() As Style
        Get
            Return _tableStyle
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property LabelStyle() As TableItemStyle
        Get
            Return _labelStyle
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ButtonStyle() As Style
        Get
            Return _buttonStyle
        End Get
    End Property

    ''' <summary>
    ''' GridLines, CellPadding and CellSpacing only forward to _tableStyle, so values set in the
    ''' designer reach the outer table when RenderAutoForm applies that style.
    ''' </summary>
    <System.ComponentModel.DescriptionAttribute("Display borders around items"), _
    System.ComponentModel.CategoryAttribute("AutoForm")> _
    Public Property GridLines() As GridLines
        Get
            Return _tableStyle.GridLines
        End Get
        Set(ByVal Value As GridLines)
            _tableStyle.GridLines = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("AutoForm"), _
    System.ComponentModel.DescriptionAttribute("Space within cells")> _
    Public Property CellPadding() As Integer
        Get
            Return _tableStyle.CellPadding
        End Get
        Set(ByVal Value As Integer)
            _tableStyle.CellPadding = Value
        End Set
    End Property

    <System.ComponentModel.DescriptionAttribute("Space between cells"), _
    System.ComponentModel.CategoryAttribute("AutoForm")> _
    Public Property CellSpacing() As Integer
        Get
            Return _tableStyle.CellSpacing
        End Get
        Set(ByVal Value As Integer)
            _tableStyle.CellSpacing = Value
        End Set
    End Property

    ''' <summary>
    ''' RenderAutoForm overwrites this from Mode, so for the AddRecord, UpdateRecord and UpdateTable
    ''' modes the value set here does not decide what is rendered. The same holds for ShowCancel,
    ''' ShowAdd and ShowUpdate.
    ''' </summary>
    <System.ComponentModel.DescriptionAttribute("Show record navigator"), _
    System.ComponentModel.CategoryAttribute("AutoForm")> _
    Public Property ShowDataNavigator() As Boolean
        Get
            Return _showDataNavigator
        End Get
        Set(ByVal Value As Boolean)
            _showDataNavigator = Value
        End Set
    End Property

    <System.ComponentModel.CategoryAttribute("Database"), _
    System.ComponentModel.DescriptionAttribute("Error returned from database")> _
    Public ReadOnly Property DataError() As String
        Get
            Return _dataError
        End Get
    End Property

    ''' <summary>
    ''' Comma-separated key column names, kept in view state so they survive postbacks. They must
    ''' pair one-to-one with DataKeyValue: "OrderId,LineNo" goes with "10,3".
    ''' </summary>
    Public Property DataKeyField() As String Implements Priromex.IOleDbDataControlContainer.DataKeyField
        Get
            Return CStr(ViewState("DataKeyField"))
        End Get
        Set(ByVal Value As String)
            ViewState("DataKeyField") = Value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated key values, in the same order as DataKeyField and also kept in view state.
    ''' An empty value makes Refresh skip loading.
    ''' </summary>
    Public Property DataKeyValue() As String Implements Priromex.IOleDbDataControlContainer.DataKeyValue
        Get
            Return CStr(ViewState("DataKeyValue"))
        End Get
        Set(ByVal Value As String)
            ViewState("DataKeyValue") = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the same list object as _dataFields, so its contents depend on whether Save or
    ''' Update has already replaced the schema list.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property DataFields() As ArrayList
        Get
            Return _dataFields
        End Get
    End Property

    <System.ComponentModel.CategoryAttribute("AutoForm"), _
    System.ComponentModel.DescriptionAttribute("Show Cancel button")> _
    Public Property ShowCancel() As Boolean
        Get
            Return _showCancel
        End Get
        Set(ByVal Value As Boolean)
            _showCancel = Value
        End Set
    End Property

    ''' <summary>
    ''' Not changed by Mode, so it is the only button flag that is always taken as set.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("AutoForm"), _
    System.ComponentModel.DescriptionAttribute("Show Submit button")> _
    Public Property ShowSubmit() As Boolean
        Get
            Return _showSubmit
        End Get
        Set(ByVal Value As Boolean)
            _showSubmit = Value
        End Set
    End Property

    <System.ComponentModel.DescriptionAttribute("Show Add button"), _
    System.ComponentModel.CategoryAttribute("AutoForm")> _
    Public Property ShowAdd() As Boolean
        Get
            Return _showAdd
        End Get
        Set(ByVal Value As Boolean)
            _showAdd = Value
        End Set
    End Property

    <System.ComponentModel.DescriptionAttribute("Show Update button"), _
    System.ComponentModel.CategoryAttribute("AutoForm")> _
    Public Property ShowUpdate() As Boolean
        Get
            Return _showUpdate
        End Get
        Set(ByVal Value As Boolean)
            _showUpdate = Value
        End Set
    End Property

    ''' <summary>
    ''' The defaults go through the properties, so CellPadding and CellSpacing land in _tableStyle.
    ''' The panel starts at 200 by 100 pixels, light gray, with a solid black border.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Width = New Unit("200px")
        Me.Height = New Unit("100px")
        Me.CellPadding = 5
        Me.CellSpacing = 0
        Me.BackColor = Color.LightGray
        Me.BorderColor = Color.Black
        Me.BorderStyle = BorderStyle.Solid
    End Sub

    <System.ComponentModel.CategoryAttribute("Database"), _
System.ComponentModel.DescriptionAttribute("SQL Select statement")> _
Public Property CommandText() As String
        Get
            Return _commandText
        End Get
        Set(ByVal Value As String)
            _commandText = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only while the child controls are created, to choose which buttons and whether the
    ''' navigator appear.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("AutoForm"), _
    System.ComponentModel.DescriptionAttribute("Display mode")> _
    Public Property Mode() As DataFormMode
        Get
            Return _dataFormMode
        End Get
        Set(ByVal Value As DataFormMode)
            _dataFormMode = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, InitConnection uses this connection, opening it if it is closed. DisposeConnection
    ''' later closes it only if it was closed when InitConnection found it.
    ''' </summary>
    <Browsable(False)> _
      Public Property Connection() As OleDbConnection
        Get
            Return _connection
        End Get
        Set(ByVal Value As OleDbConnection)
            _connection = Value
        End Set
    End Property


    ''' <summary>
    ''' Used only when Connection is not set. When both are empty, the appSettings entry is the last
    ''' source tried.
    ''' </summary>
    <System.ComponentModel.CategoryAttribute("Database"), _
    System.ComponentModel.DescriptionAttribute("Provider=xx;UID=xx;PWD=xx;Database=xx;Server=xx")> _
    Public Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
        Set(ByVal Value As String)
            _connectionString = Value
        End Set
    End Property



    ''' <summary>
    ''' Kept in view state. Save, Update and Refresh insert it directly into their SQL text, so it
    ''' must be a table name the provider accepts.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public Property TableName() As String Implements Priromex.IOleDbDataControlContainer.TableName
        Get
            Return CStr(ViewState("TableName"))
        End Get
        Set(ByVal Value As String)
            ViewState("TableName") = Value
        End Set
    End Property


    '=================== Events ========================
    Protected Sub OnSubmit(ByVal e As EventArgs)
        RaiseEvent Submit(Me, e)
    End Sub

    ''' <summary>
    ''' Raised after the Cancel handler has reloaded the stored record, so listeners see the
    ''' database values again.
    ''' </summary>
    Public Event Cancel(ByVal s As Object, ByVal e As System.EventArgs)
    '=================== Events ========================
    Private Sub btnSubmit_Click(ByVal s As Object, ByVal e As EventArgs)
        Me.OnSubmit(EventArgs.Empty)
    End Sub


    Protected Sub OnCancel(ByVal e As EventArgs)
        RaiseEvent Cancel(Me, e)
    End Sub


    Private Sub btnCancel_Click(ByVal s As Object, ByVal e As EventArgs)
        ' Reloads the stored record before raising Cancel, discarding the user's edits. With no
        ' key set, Refresh does nothing and the edits stay.
        refresh()
        Me.OnCancel(EventArgs.Empty)
    End Sub

    '*** Button Click Handler
    Private Sub btnAdd_Click(ByVal s As Object, ByVal e As EventArgs)
        ' The trace loop lists whatever _dataFields holds at this point (the schema list from
        ' InitDataFieldsFromDB); Save then replaces it with the collected values.
        Dim dff As OleDbDataField
        For Each dff In _dataFields
            Me.Context.Trace.Warn("btnAdd" & dff.DataFieldName & " = " & dff.DataFieldType.ToString)
        Next

        ' IsValid reflects the validators this click already ran, since a Button causes validation
        ' by default. If any validator fails, nothing is saved and the validators show their own
        ' messages.
        If Me.Page.IsValid Then
            If Save() Then
                ' After a successful insert, the text boxes and check boxes are emptied for the
                ' next entry; list controls keep their selection.
                Clear()
            Else
                'error
                lblMessage.ForeColor = Color.Red
                lblMessage.BackColor = Color.LightYellow
                lblMessage.Text = _dataError

            End If
        End If

    End Sub

    Private Sub btnUpdate_Click(ByVal s As Object, ByVal e As EventArgs)
        If Me.Page.IsValid Then
            ' On a failed UPDATE the error is shown and Refresh reloads the stored row, so the
            ' values the user typed are replaced by the database values.
            If Not Update() Then
                lblMessage.ForeColor = Color.Red
                lblMessage.BackColor = Color.LightYellow
                lblMessage.Text = _dataError
                refresh()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Resets only OleDbDataTextBox and OleDbDataCheckBox children, at any depth; other data
    ''' controls keep their values.
    ''' </summary>
    Public Sub Clear()
        ClearRecurse(Me)

    End Sub



    Private Sub ClearRecurse(ByVal ctlMasterControl As Control)

        Dim ctlChildControl As Control
        For Each ctlChildControl In ctlMasterControl.Controls

            ' GetInterface matches the interface by its simple name; the Select below then matches
            ' the exact full type name, so a derived class is not cleared.
            If Not ctlChildControl.GetType().GetInterface("IOleDbDataFormInterface") Is Nothing Then
                Select Case ctlChildControl.GetType.ToString
                    Case "Priromex.OleDbDataTextBox"
                        DirectCast(ctlChildControl, OleDbDataTextBox).Text = String.Empty
                    Case "Priromex.OleDbDataCheckBox"
                        DirectCast(ctlChildControl, OleDbDataCheckBox).Checked = False
                End Select
            End If

            If ctlChildControl.HasControls() Then
                ' Recursion is needed because RenderAutoForm places every input inside table rows
                ' and cells, several levels below the panel.
                ClearRecurse(ctlChildControl)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Loop through controls that implement IOleDbDataForm interface
    ''' and populate _DataField with field name, data and type.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BuildDataFields(ByVal ctlMasterControl As Control)

        Dim DataFieldName As String
        Dim DataFieldVal As Object
        Dim DataFieldType As OleDbType


        Dim ctlChildControl As Control
        For Each ctlChildControl In ctlMasterControl.Controls
            If Not ctlChildControl.GetType().GetInterface("IOleDbDataFormInterface") Is Nothing Then
                ' Controls marked DataReadOnly are never collected, which keeps them out of both
                ' the INSERT and the UPDATE.
                If Not DirectCast(ctlChildControl, IOleDbDataFormInterface).DataReadOnly Then
                    DataFieldName = DirectCast(ctlChildControl, IOleDbDataFormInterface).DataField
                    DataFieldType = DirectCast(ctlChildControl, IOleDbDataFormInterface).DataType
                    Me.Context.Trace.Warn(DataFieldName & "DataType=" & DataFieldType.ToString)
                    DataFieldVal = Nothing
                    ' The match is on the exact full type name, so a class derived from one of
                    ' these controls is not handled by any case and is left out.
                    Select Case ctlChildControl.GetType.ToString
                        Case "Priromex.OleDbDataTextBox"
                            DataFieldVal = DirectCast(ctlChildControl, OleDbDataTextBox).Text

                        Case "Priromex.OleDbDataDropDownList"
                            ' Reads SelectedItem directly. A DropDownList that has items always
                            ' reports one as selected.
                            DataFieldVal = DirectCast(ctlChildControl, OleDbDataDropDownList).SelectedItem.Value

                        Case "Priromex.OleDbDataListBox", "Priromex.OleDbDataCheckBoxList", "Priromex.OleDbDataRadioButtonList"
                            ' SelectedValue is the first selected item's value, or an empty string
                            ' when none is selected, so a multi-select list contributes a single
                            ' value.
                            DataFieldVal = DirectCast(ctlChildControl, ListControl).SelectedValue

                        Case "Priromex.OleDbDataCheckBox"
                            If DirectCast(ctlChildControl, OleDbDataCheckBox).Checked Then
                                ' Check boxes and radio buttons yield a Boolean rather than text.
                                DataFieldVal = True
                            Else
                                DataFieldVal = False
                            End If
                        Case "Priromex.OleDbDataRadioButton"
                            If DirectCast(ctlChildControl, OleDbDataRadioButton).Checked Then
                                DataFieldVal = True
                            Else
                                DataFieldVal = False
                            End If

                    End Select

                    ' Only the control types listed above produce a value; a matching control of
                    ' any other type adds no field.
                    If DataFieldVal IsNot Nothing Then _dataFields.Add(New OleDbDataField(DataFieldName, DataFieldVal, DataFieldType))
                End If
            End If

            'recursive here
            If ctlChildControl.HasControls() Then
                BuildDataFields(ctlChildControl)
            End If

        Next

    End Sub


    Public Function Update() As Boolean
        Dim SQLset As String
        Dim SQLWhere As String
        _dataFields = New ArrayList
        BuildDataFields(Me)

        If _dataFields.Count > 0 Then
            Dim ovp As OleDbParameter
            Dim SQLUpdate As String
            Dim AryDataKeyFields As String()
            Dim AryDataKeyValues As String()
            Dim dff As OleDbDataField
            Dim i As Integer
            For Each dff In _dataFields
                SQLset &= dff.DataFieldName & "= @" & dff.DataFieldName & ","
            Next
            ' Removes the trailing comma the loop leaves; there is always at least one field at
            ' this point.
            SQLset = SQLset.Remove(SQLset.Length - 1, 1)

            'SQL Where
            AryDataKeyFields = DataKeyField.Split(",")
            AryDataKeyValues = DataKeyValue.Split(",")
            ' A count mismatch, such as two key names with one value, throws before any SQL runs,
            ' and the exception is not caught in this class.
            If AryDataKeyFields.Length <> AryDataKeyValues.Length Then
                Throw New ArgumentException("DataKeyField and DataKeyValue have different number of values!")
            Else
                For i = 0 To AryDataKeyFields.Length - 1
                    SQLWhere &= AryDataKeyFields(i) & "= @key_" & AryDataKeyFields(i).Trim
                    If i < AryDataKeyFields.Length - 1 Then
                        SQLWhere &= " And "
                    End If
                Next

            End If
            SQLUpdate = String.Format("Update {0} Set {1} Where {2}", TableName, SQLset, SQLWhere)
            Dim cmd As OleDbCommand

            ' Opens or reuses the shared connection only after the SQL text is fully built.
            InitConnection()

            cmd = New OleDbCommand(SQLUpdate, _connection)

            ' Parameters are added in the same order as their markers appear in the SQL: SET
            ' fields first, keys after. OleDbCommand binds parameters by position, not by name.
            For Each dff In _dataFields
                ' An enum compared with Nothing is compared with its zero value, OleDbType.Empty.
                ' Such fields get an untyped parameter whose type is inferred from the value.
                If dff.DataFieldType = Nothing Then
                    cmd.Parameters.Add(New OleDbParameter("@" & dff.DataFieldName, dff.DataFieldValue))
                Else
                    ovp = New OleDbParameter("@" & dff.DataFieldName, dff.DataFieldType)
                    Select Case dff.DataFieldType
                        Case OleDbType.Integer
                            ' For the numeric and date types, an empty string becomes DBNull, so a
                            ' blank optional field stores NULL. Other text is parsed, and a parse
                            ' failure throws here, outside the Try, rather than setting DataError.
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = SqlInt32.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.SmallInt
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ' Each Sql*.Parse enforces its type's range: "40000" fails
                                ' SqlInt16.Parse and "300" fails SqlByte.Parse.
                                ovp.Value = SqlInt16.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.TinyInt
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = SqlByte.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.Decimal
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ' Decimal.Parse and DateTime.Parse use the current thread culture,
                                ' so the decimal separator and date order follow the server's
                                ' regional settings.
                                ovp.Value = Decimal.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTime
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = DateTime.Parse(dff.DataFieldValue)
                            End If
                        Case Else
                            ' Every other type, including text and Booleans, is bound unchanged;
                            ' here an empty string stays an empty string rather than NULL.
                            ovp.Value = dff.DataFieldValue
                    End Select
                    cmd.Parameters.Add(ovp)
                End If
            Next

            For i = 0 To AryDataKeyFields.Length - 1
                ' Key values are trimmed, so DataKeyValue "10, 3" binds 10 and 3.
                cmd.Parameters.Add(New OleDbParameter("@key_" & AryDataKeyFields(i), AryDataKeyValues(i).Trim))
            Next

            Try
                ' Only execution is guarded: a database error sets DataError and returns False,
                ' and the shared connection stays open for later calls.
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                _dataError = ex.Message
                Update = False
                Exit Function
            End Try


        End If
        ' Also reached when no field was collected, so True does not prove that a row changed.
        Return True

    End Function

    ''' <summary>
    ''' Collects and binds values exactly as Update does, but builds an INSERT with positional ?
    ''' markers. Fields Name and Age give "Insert Into People (Name,Age) Values (?,?)". It returns
    ''' True with no database call when nothing was collected, and False with DataError set when the
    ''' command fails.
    ''' </summary>
    Public Function Save() As Boolean
        Dim OleDbFieldNames As String
        Dim OleDbFieldValues As String

        _dataFields = New ArrayList
        BuildDataFields(Me)
        Dim dff As OleDbDataField
        For Each dff In _dataFields
            ' Trace output appears only when ASP.NET tracing is on; it has no other effect.
            Me.Context.Trace.Warn(dff.GetType.ToString & "=" & dff.DataFieldType.ToString)
        Next

        If _dataFields.Count > 0 Then

            For Each dff In _dataFields
                OleDbFieldNames &= dff.DataFieldName & ","
                OleDbFieldValues &= "?,"
            Next

            ' Removes the trailing comma from both lists; both have at least one entry here.
            OleDbFieldNames = OleDbFieldNames.Remove(OleDbFieldNames.Length - 1, 1)
            OleDbFieldValues = OleDbFieldValues.Remove(OleDbFieldValues.Length - 1, 1)

            Dim SQLInsert As String
            SQLInsert = String.Format("Insert Into {0} ({1}) Values ({2})", TableName, OleDbFieldNames, OleDbFieldValues)
            Me.Context.Trace.Warn(SQLInsert)

            Dim cmd As OleDbCommand
            InitConnection()
            cmd = New OleDbCommand(SQLInsert, _connection)
            Dim ovp As OleDbParameter

            ' The ? markers ignore parameter names, so the order of this loop must stay the same
            ' as the column order in the INSERT.
            For Each dff In _dataFields
                If dff.DataFieldType = Nothing Then
                    cmd.Parameters.Add(New OleDbParameter("@" & dff.DataFieldName, dff.DataFieldValue))
                Else
                    ovp = New OleDbParameter("@" & dff.DataFieldName, dff.DataFieldType)
                    Select Case dff.DataFieldType
                        Case OleDbType.Integer
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = SqlInt32.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.SmallInt
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = SqlInt16.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.TinyInt
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = SqlByte.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.Decimal
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = Decimal.Parse(dff.DataFieldValue)
                            End If
                        Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTime
                            If dff.DataFieldValue = String.Empty Then
                                ovp.Value = DBNull.Value
                            Else
                                ovp.Value = DateTime.Parse(dff.DataFieldValue)
                            End If
                        Case Else
                            ovp.Value = dff.DataFieldValue
                    End Select
                    cmd.Parameters.Add(ovp)
                End If

            Next

            Try
                ' As in Update, only execution is caught; parse errors raised while binding have
                ' already propagated.
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                _dataError = ex.Message
                Save = False
                Exit Function
            End Try

            Return True

        Else
            Return True
        End If

    End Function

    Public Sub Refresh() Implements Priromex.IOleDbDataControlContainer.Refresh

        'select data from database
        Dim SqlSelect As String

        If DataKeyField <> String.Empty And DataKeyValue <> Nothing Then
            SqlSelect = String.Format("Select * from {0} Where ", TableName)
            'SQL Where
            Dim AryDataKeyFields As String()
            Dim AryDataKeyValues As String()
            Dim i As Integer
            AryDataKeyFields = DataKeyField.Split(",")
            AryDataKeyValues = DataKeyValue.Split(",")
            ' A key count mismatch throws here too, before the connection is touched.
            If AryDataKeyFields.Length <> AryDataKeyValues.Length Then
                Throw New ArgumentException("DataKeyField and DataKeyValue have different number of values!")
            Else
                For i = 0 To AryDataKeyFields.Length - 1
                    SqlSelect &= AryDataKeyFields(i) & "= @" & AryDataKeyFields(i)
                    If i < AryDataKeyFields.Length - 1 Then
                        SqlSelect &= " And "
                    End If
                Next
            End If

            Dim cmd As OleDbCommand
            InitConnection()
            cmd = New OleDbCommand(SqlSelect, _connection)

            For i = 0 To AryDataKeyFields.Length - 1
                ' Adds one parameter per key, in WHERE order, with names and values both trimmed.
                cmd.Parameters.Add(New OleDbParameter("@" & AryDataKeyFields(i).Trim, AryDataKeyValues(i).Trim))
            Next

            Dim Records As OleDbDataReader
            Dim j As Integer

            ' SingleRow asks the provider for at most one row; further matches are ignored.
            Records = cmd.ExecuteReader(CommandBehavior.SingleRow)

            If Records.Read Then
                'Assign Values
                For j = 0 To Records.FieldCount - 1
                    ' A column with no matching control is still passed along; it simply changes
                    ' nothing.
                    AssignDataField(Records.GetName(j), Records(j))
                Next
            End If
            ' Closing the reader frees the shared connection for the next command on it.
            Records.Close()

        End If


    End Sub


    ''' <summary>
    ''' Starts the search at the panel, so every nested control bound to fieldName receives the
    ''' value; several controls may show the same column.
    ''' </summary>
    Private Function AssignDataField(ByVal fieldName As String, ByVal fieldValue As Object)

        AssignDataFieldRecurse(Me, fieldName, fieldValue)

    End Function

    Private Function AssignDataFieldRecurse(ByVal ctlMasterControl As Control, ByVal fieldName As String, ByVal fieldValue As Object)

        Dim ctlChildControl As Control
        Dim tmpddl As OleDbDataDropDownList
        Dim tmplstItem As ListItem
        Dim tmplst As ListControl

        For Each ctlChildControl In ctlMasterControl.Controls

            If Not ctlChildControl.GetType().GetInterface("IOleDbDataFormInterface") Is Nothing Then
                If DirectCast(ctlChildControl, IOleDbDataFormInterface).DataField = fieldName Then
                    Select Case ctlChildControl.GetType.ToString
                        Case "Priromex.OleDbDataLabel"
                            ' Labels and text boxes get fieldValue.ToString, so a NULL column
                            ' (DBNull) shows as empty text.
                            DirectCast(ctlChildControl, OleDbDataLabel).Text = fieldValue.ToString
                        Case "Priromex.OleDbDataTextBox"
                            DirectCast(ctlChildControl, OleDbDataTextBox).Text = fieldValue.ToString
                        Case "Priromex.OleDbDataCheckBox"
                            DirectCast(ctlChildControl, OleDbDataCheckBox).Checked = convertBoolean(fieldValue)
                        Case "Priromex.OleDbDataDropDownList"
                            tmpddl = DirectCast(ctlChildControl, OleDbDataDropDownList)
                            ' Clearing the selection first means a NULL column, or a value that
                            ' matches no item, leaves no item selected.
                            tmpddl.SelectedIndex = -1
                            If fieldValue IsNot DBNull.Value Then
                                For Each tmplstItem In tmpddl.Items
                                    ' The comparison is late bound, so a numeric column value 5
                                    ' matches an item whose Value is "5".
                                    If tmplstItem.Value = fieldValue Then
                                        tmplstItem.Selected = True
                                    End If
                                Next
                            End If
                        Case "Priromex.OleDbDataListBox", "Priromex.OleDbDataCheckBoxList", "Priromex.OleDbDataRadioButtonList"
                            tmplst = DirectCast(ctlChildControl, ListControl)
                            tmplst.SelectedIndex = -1
                            If fieldValue IsNot DBNull.Value Then
                                For Each tmplstItem In tmplst.Items
                                    If tmplstItem.Value = fieldValue Then
                                        tmplstItem.Selected = True
                                    End If
                                Next
                            End If

                    End Select
                End If
            End If

            If ctlChildControl.HasControls() Then
                AssignDataFieldRecurse(ctlChildControl, fieldName, fieldValue)
            End If

        Next
    End Function

    ''' <summary>
    ''' Nothing and DBNull give False. Any other value is turned into text and read by
    ''' Boolean.Parse, so a Boolean column works, but text other than True or False (in any letter
    ''' case), such as 1, raises FormatException.
    ''' </summary>
    Public Function convertBoolean(ByVal theValue As Object) As Boolean

        If theValue Is Nothing Or theValue Is DBNull.Value Then
            Return False
        Else
            Return Boolean.Parse(theValue)
        End If

    End Function

    ''' <summary>
    ''' With no HTTP context, as on a design surface, nothing is built. At run time the form is
    ''' generated only when the panel has no children yet, so controls declared inside the panel in
    ''' markup take its place. The trailing literal is appended either way.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        If System.Web.HttpContext.Current Is Nothing Then
            RenderDesigner()
        Else
            If Not Me.HasControls Then
                RenderAutoForm()
            End If
            If Not _isLicensed Then
                ' An empty literal when unlicensed, otherwise an HTML comment carrying the license
                ' text.
                Me.Controls.Add(New LiteralControl(""))
            Else
                Me.Controls.Add(New LiteralControl("<!-- Priromex DataForm Control - " & _licenseString & " -->"))
            End If

        End If

    End Sub

    Private Sub RenderDesigner()

    End Sub
    ''' <summary>
    ''' Builds the whole form as one table: a message row, an optional navigator row, one row per
    ''' writable column chosen by its OLE DB type, and a final row with a nested table of buttons.
    ''' It must run again on every postback so that the inputs and buttons exist before their posted
    ''' values and click events are processed.
    ''' </summary>
    Private Sub RenderAutoForm()
        Dim btnAdd As Button
        Dim btnCancel As Button
        Dim btnSubmit As Button
        Dim btnUpdate As Button
        Dim chk As OleDbDataCheckBox
        Dim nav As OleDbDataNavigator
        Dim dff As OleDbDataField

        ' Mode overrides the ShowAdd, ShowUpdate, ShowCancel and ShowDataNavigator settings;
        ' ShowSubmit keeps its set value.
        Select Case _dataFormMode
            Case DataFormMode.AddRecord
                _showAdd = True
                _showUpdate = False
                _showCancel = True
                _showDataNavigator = False
            Case DataFormMode.UpdateRecord
                _showUpdate = True
                _showAdd = False
                _showCancel = True
                _showDataNavigator = False
            Case DataFormMode.UpdateTable
                _showUpdate = True
                _showAdd = False
                _showCancel = True
                _showDataNavigator = True
        End Select

        ' The column list must exist before any input row can be built.
        InitDataFieldsFromDB()

        Dim tbl As New Table
        Dim tblCtl As Table
        ' The inner table takes the panel's width and height.
        tbl.Width = Me.Width
        tbl.Height = Me.Height
        tbl.ApplyStyle(_tableStyle)

        Dim tdTitle As TableCell
        Dim tr As TableRow
        lblMessage.EnableViewState = False
        tdTitle = New TableCell()
        tdTitle.ColumnSpan = 2
        tdTitle.Controls.Add(lblMessage)
        tr = New TableRow
        tr.Cells.Add(tdTitle)
        tbl.Rows.Add(tr)

        If _showDataNavigator Then
            ' When the navigator is shown, an empty DataKeyField throws while the controls are
            ' being built.
            If DataKeyField = String.Empty Then
                Throw New ArgumentException("You must set DataKeyField when using DataFormNavigator")
            End If
            tr = New TableRow
            tdTitle = New TableCell
            tdTitle.ColumnSpan = 2
            nav = New OleDbDataNavigator
            nav.ControlToNavigate = Me
            nav.Connection = _connection
            tdTitle.Controls.Add(nav)
            tr.Cells.Add(tdTitle)
            tbl.Rows.Add(tr)
        End If

        Dim td As TableCell

        For Each dff In _dataFields
            ' Auto-increment columns, marked read-only by InitDataFieldsFromDB, get no row and no
            ' control, so they are never sent in an INSERT or UPDATE.
            If Not dff.DataFieldReadOnly Then
                '** Create Row <tr>
                tr = New TableRow()
                '** Create <td>
                td = New TableCell
                td.ApplyStyle(_labelStyle)
                'Add Control to td
                td.Controls.Add(New LiteralControl(dff.DataFieldName))
                'Add td to table
                tr.Cells.Add(td)

                '** Create <td>
                td = New TableCell
                td.ApplyStyle(_fieldStyle)
                '*VARCHAR, TEXT, MEMO *
                Dim txt As OleDbDataTextBox
                Dim cpv As CompareValidator
                Dim rfv As RequiredFieldValidator
                Dim cv As CustomValidator

                ' A column whose type is not listed below still gets a row, with its name cell and
                ' an empty input cell.
                Select Case dff.DataFieldType
                    Case OleDbType.WChar, OleDbType.VarChar, OleDbType.Char, _
                         OleDbType.VarWChar, OleDbType.LongVarWChar, OleDbType.LongVarChar
                        txt = New OleDbDataTextBox
                        txt.ApplyStyle(Me._formStyle)
                        ' The column name serves as control ID, DataField and validator target.
                        ' The naming container keeps these IDs local, but two columns with the
                        ' same name would produce duplicate IDs.
                        txt.ID = dff.DataFieldName
                        txt.DataField = dff.DataFieldName
                        txt.DataType = dff.DataFieldType

                        ' Sizing follows ColumnSize: 30 gives a box 30 columns wide limited to 30
                        ' characters; 100 gives 50 columns limited to 100; 150 or more gives a
                        ' three-row multi-line box with no MaxLength set.
                        If dff.DataFieldSize < 50 Then
                            txt.Columns = dff.DataFieldSize
                            txt.MaxLength = dff.DataFieldSize
                            td.Controls.Add(txt)
                        ElseIf dff.DataFieldSize < 150 Then
                            txt.Columns = 50
                            txt.MaxLength = dff.DataFieldSize
                            td.Controls.Add(txt)
                        Else
                            txt.TextMode = TextBoxMode.MultiLine
                            txt.Columns = 50
                            txt.Rows = 3
                            txt.DataType = dff.DataFieldType
                            td.Controls.Add(txt)
                        End If

                        ' Only NOT NULL columns get a required-field check; nullable ones may be
                        ' left blank.
                        If Not dff.DataFieldAllowNull Then
                            rfv = New RequiredFieldValidator
                            rfv.ControlToValidate = dff.DataFieldName
                            rfv.Text = "(Required)"
                            rfv.Display = ValidatorDisplay.Dynamic
                            td.Controls.Add(rfv)
                        End If

                    Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTime
                        txt = New OleDbDataTextBox()
                        txt.ID = dff.DataFieldName
                        txt.DataField = dff.DataFieldName
                        txt.DataType = dff.DataFieldType
                        td.Controls.Add(txt)

                        If Not dff.DataFieldAllowNull Then
                            rfv = New RequiredFieldValidator
                            rfv.ControlToValidate = dff.DataFieldName
                            rfv.Text = "(Required)"
                            rfv.Display = ValidatorDisplay.Dynamic
                            td.Controls.Add(rfv)
                        End If

                        ' This check runs on the server only, through validateDate. A
                        ' CustomValidator skips empty text by default, so a blank date passes
                        ' unless the column is NOT NULL.
                        cv = New CustomValidator
                        cv.ControlToValidate = dff.DataFieldName
                        cv.Text = "(Must be date/time)"
                        AddHandler cv.ServerValidate, New ServerValidateEventHandler(AddressOf validateDate)
                        td.Controls.Add(cv)


                    Case OleDbType.Integer, OleDbType.SmallInt, OleDbType.Decimal, OleDbType.TinyInt   'Int, small, decimal, tiny
                        txt = New OleDbDataTextBox()
                        txt.ID = dff.DataFieldName
                        ' Numeric boxes are as wide as the ColumnSize the provider reports.
                        txt.Columns = dff.DataFieldSize
                        txt.DataField = dff.DataFieldName
                        txt.DataType = dff.DataFieldType
                        td.Controls.Add(txt)

                        If Not dff.DataFieldAllowNull Then
                            rfv = New RequiredFieldValidator
                            rfv.ControlToValidate = dff.DataFieldName
                            rfv.Text = "(Required)"
                            rfv.Display = ValidatorDisplay.Dynamic
                            td.Controls.Add(rfv)
                        End If

                        cpv = New CompareValidator
                        cpv.ControlToValidate = dff.DataFieldName
                        ' DataTypeCheck only tests that the text converts to the given type and
                        ' sets no range, so limits such as TinyInt's 0 to 255 are enforced only
                        ' when Save or Update parses the value.
                        cpv.Operator = ValidationCompareOperator.DataTypeCheck
                        Select Case dff.DataFieldType
                            Case OleDbType.Integer, OleDbType.SmallInt, OleDbType.TinyInt
                                cpv.Type = ValidationDataType.Integer
                                cpv.Text = "(Must be integer)"
                            Case OleDbType.Numeric
                                cpv.Type = ValidationDataType.Currency
                                cpv.Text = "(Must be numeric)"
                            Case OleDbType.Decimal
                                cpv.Type = ValidationDataType.Currency
                                cpv.Text = "(Must be money amount)"
                        End Select
                        td.Controls.Add(cpv)


                    Case OleDbType.Boolean
                        '<BR>
                        td.Controls.Add(New LiteralControl("<br>"))
                        ' Unlike the text boxes, the check box is given no DataType here.
                        chk = New OleDbDataCheckBox()
                        chk.ID = dff.DataFieldName
                        chk.DataField = dff.DataFieldName
                        td.Controls.Add(chk)

                End Select

                '** Add td to tr
                tr.Cells.Add(td)

                '** Add tr to table
                tbl.Rows.Add(tr)
            End If
        Next

        ' The buttons sit in a nested table that spans both columns, so their number does not
        ' disturb the two-column layout.
        Dim tblLastRow As New Table

        tr = New TableRow()

        If _showSubmit Then
            td = New TableCell
            btnSubmit = New Button
            btnSubmit.ApplyStyle(Me._buttonStyle)
            btnSubmit.Text = "Submit"
            AddHandler btnSubmit.Click, AddressOf btnSubmit_Click
            td.Controls.Add(btnSubmit)
            tr.Cells.Add(td)
        End If
        If _showCancel Then
            td = New TableCell
            btnCancel = New Button
            btnCancel.ApplyStyle(Me._buttonStyle)
            btnCancel.Text = "Cancel"
            ' Cancel skips validation so it works even while inputs are invalid or missing.
            btnCancel.CausesValidation = False
            AddHandler btnCancel.Click, AddressOf btnCancel_Click
            td.Controls.Add(btnCancel)
            tr.Cells.Add(td)
        End If

        If _showAdd Then
            td = New TableCell
            btnAdd = New Button

            btnAdd.ApplyStyle(Me._buttonStyle)
            btnAdd.Text = _addText
            ' Handlers are attached each time the form is built, which is what lets the click be
            ' raised on the postback.
            AddHandler btnAdd.Click, AddressOf btnAdd_Click
            td.Controls.Add(btnAdd)
            tr.Cells.Add(td)
        End If
        If _showUpdate Then
            td = New TableCell
            btnUpdate = New Button
            btnUpdate.ApplyStyle(Me._buttonStyle)
            btnUpdate.Text = "Update"
            AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
            td.Controls.Add(btnUpdate)
            tr.Cells.Add(td)
        End If

        tblLastRow.Rows.Add(tr)
        tr = New TableRow
        td = New TableCell
        td.ColumnSpan = 2
        td.Controls.Add(tblLastRow)
        tr.Cells.Add(td)

        tbl.Rows.Add(tr)

        'assign child controls
        Me.Controls.Add(tbl)


    End Sub

    ''' <summary>
    ''' IsDate accepts any text that VB can convert to a date in the current culture, including a
    ''' time alone.
    ''' </summary>
    Public Sub validateDate(ByVal s As Object, ByVal e As ServerValidateEventArgs)

        If IsDate(e.Value) Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If

    End Sub

    ''' <summary>
    ''' Loading happens in PreRender, after the child controls exist and before view state is
    ''' saved, so the loaded values are kept in view state as well as posted. They are
    ''' loaded only on the first request, never on a postback, so user edits are not overwritten
    ''' by the stored record.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        'Refresh data if not post back
        If Not System.Web.HttpContext.Current Is Nothing Then
            If Not Me.Page.IsPostBack Then
                Refresh()
            End If
        End If

        MyBase.OnPreRender(e)
    End Sub

    ''' <summary>
    ''' Fills _dataFields with one entry per column, taken from view state when present. Otherwise
    ''' it queries the schema, so the database is read for metadata only on the first build; the
    ''' cached list is stored in view state and so must be serializable.
    ''' </summary>
    Private Sub InitDataFieldsFromDB()

        Dim cmd As OleDbCommand
        Dim dr As DataRow
        Dim dtSchema As DataTable
        Dim dff As OleDbDataField
        Dim dff2 As OleDbDataField
        Dim Records As OleDbDataReader
        Dim sqlCmd As String


        _dataFields = CType(ViewState("DataFields"), ArrayList)
        If _dataFields Is Nothing Then
            _dataFields = New ArrayList

            'Get Schema Info
            If Me._commandText <> String.Empty Then
                sqlCmd = _commandText
            Else
                If TableName <> String.Empty Then
                    ' The condition 1<>1 is never true, so the query yields the columns of
                    ' TableName with no rows.
                    sqlCmd = String.Format("select * from {0} where 1<>1", TableName)
                Else
                    Throw New ArgumentException("You must provide either a TableName or CommandText!")
                End If
            End If

            InitConnection()

            cmd = New OleDbCommand(sqlCmd, _connection)
            ' SchemaOnly returns column metadata without rows. GetSchemaTable gives one row per
            ' column, with ColumnName, ProviderType, ColumnSize and AllowDBNull read below.
            Records = cmd.ExecuteReader(CommandBehavior.SchemaOnly)
            dtSchema = Records.GetSchemaTable
            Records.Close()

            'Build array list of fields in form
                For Each dr In dtSchema.Rows
                    dff = New OleDbDataField
                    dff.DataFieldName = CStr(dr("ColumnName"))
                    ' ProviderType is the OleDbType number that RenderAutoForm, Save and Update
                    ' switch on.
                    dff.DataFieldType = CInt(dr("ProviderType"))
                    dff.DataFieldSize = CInt(dr("ColumnSize"))
                    dff.DataFieldAllowNull = CBool(dr("AllowDBNull"))
                    Me.Context.Trace.Warn(dff.DataFieldName & "=" & dff.DataFieldType.ToString)
                    _dataFields.Add(dff)
                Next

            ' Fill with AddWithKey adds key and auto-increment information to the resulting
            ' DataTable columns. For the TableName query it fetches no rows, but a CommandText
            ' query is run in full.
            Dim da As New OleDbDataAdapter(sqlCmd, _connection)
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            Dim ds As New DataSet
            da.Fill(ds)

            dtSchema = ds.Tables(0)

            For Each dff2 In _dataFields
                ' Auto-increment columns become read-only. The lookup by name relies on the fill
                ' returning the same columns as the schema reader.
                dff2.DataFieldReadOnly = dtSchema.Columns(dff2.DataFieldName).AutoIncrement
            Next
            ' Cached so that postbacks rebuild identical controls without another schema query.
            ViewState("DataFields") = _dataFields
        End If

        For Each dff In _dataFields
            Me.Context.Trace.Warn(dff.DataFieldName & " = " & dff.DataFieldType.ToString)
        Next

    End Sub

    ''' <summary>
    ''' Resolves the connection once per instance, in this order: the Connection property (opened if
    ''' it is closed), then ConnectionString, then the appSettings entry "connectionString"; when
    ''' none is available it throws ArgumentException. _conInitialState records whether an existing
    ''' connection was already open, so DisposeConnection can leave it that way.
    ''' </summary>
    Public Sub InitConnection()
        'we do not have to know what the Context.State is
        If Not _conOpened Then
            _conOpened = True
            If _connection Is Nothing Then
                'we have to open the connection
                _conInitialState = False
                If _connectionString = String.Empty Then
                    ' A missing appSettings key reads as Nothing, which compares equal to an empty
                    ' string here, so it also leads to the exception.
                    If ConfigurationSettings.AppSettings("connectionString") <> String.Empty Then
                        _connection = New OleDbConnection
                        _connection.ConnectionString = ConfigurationSettings.AppSettings("connectionString")
                        _connection.Open()
                    Else
                        Throw New ArgumentException("No connection information supplied!")
                    End If
                Else
                    _connection = New OleDbConnection
                    _connection.ConnectionString = _connectionString
                    _connection.Open()
                End If

            Else
                'Connection set
                'Check for state
                If _connection.State = ConnectionState.Closed Then
                    _connection.Open()
                    _conInitialState = False
                Else
                    'Connection already open, keep track
                    _conInitialState = True
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Closes only a connection this control opened or reopened. One that was open before
    ''' InitConnection, or one never initialised, is left alone.
    ''' </summary>
    Private Sub DisposeConnection()
        If _conOpened And Not _conInitialState And Not _connection Is Nothing Then
            _connection.Close()
        End If
    End Sub

    Public Overrides Sub Dispose()
        ' Releases the connection before the base panel is disposed.
        Me.DisposeConnection()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Catches command events bubbled up from child controls whose CommandName is Add, Update or
    ''' Cancel, runs the matching handler and returns True so the event stops here. Any other event
    ''' returns False and keeps bubbling toward the page. The generated buttons have no CommandName
    ''' and are handled through their Click handlers instead.
    ''' </summary>
    Protected Overrides Function OnBubbleEvent(ByVal source As System.Object, ByVal args As System.EventArgs) As Boolean
        Dim ret As Boolean = False
        'Cancel, Submit, Update, Add
        If TypeOf args Is System.Web.UI.WebControls.CommandEventArgs Then
            Dim Cmd As System.Web.UI.WebControls.CommandEventArgs = CType(args, System.Web.UI.WebControls.CommandEventArgs)

            If Cmd.CommandName = "Add" Then
                btnAdd_Click(source, args)
                ret = True
                ' A non-blank CommandArgument is used as a redirect URL after the handler
                ' runs, unless it failed. Response.Redirect ends the current response.
                If Cmd.CommandArgument.Trim <> String.Empty AndAlso Me.Page.IsValid AndAlso _dataError Is Nothing Then
                    Me.Context.Response.Redirect(CStr(Cmd.CommandArgument))
                End If

            End If

            If Cmd.CommandName = "Update" Then
                btnUpdate_Click(source, args)
                ret = True
                'we want ret to always be true, otherwise updates will bubble to page
                'need to check return URL and redirect if needed
                If Cmd.CommandArgument.Trim <> String.Empty AndAlso Me.Page.IsValid AndAlso _dataError Is Nothing Then
                    Me.Context.Response.Redirect(CStr(Cmd.CommandArgument))
                End If

            End If

            If Cmd.CommandName = "Cancel" Then
                btnCancel_Click(source, args)
                ret = True
                'we want ret to always be true, otherwise updates will bubble to page
                'need to check return URL and redirect if needed
                If Cmd.CommandArgument.Trim <> String.Empty Then
                    Me.Context.Response.Redirect(CStr(Cmd.CommandArgument))
                End If
            End If

        End If

        ' False lets the event continue to the parent controls.
        Return ret
    End Function

End Class

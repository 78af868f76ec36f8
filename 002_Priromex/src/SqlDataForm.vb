' An ASP.NET server form that edits one SQL Server table row, either through inputs it generates
' from the table's column schema or through child controls declared in markup that implement
' IDataFormInterface. CreateChildControls keeps declared children or calls RenderAutoForm, which
' reads column metadata through InitDataFieldsFromDB and builds a table of labelled inputs,
' validators and buttons. On the first request OnPreRender calls Refresh, which selects the row
' named by DataKeyField and DataKeyValue and pushes each column value into the bound control of
' the same field name. Button clicks and bubbled commands call Save or Update, which walk the
' control tree into _dataFields and run a parameterised INSERT or UPDATE. Every command shares the
' single connection set up by InitConnection, which Dispose closes if the control opened it.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.ComponentModel.Design
Imports Microsoft.Win32
Imports System.Resources


''' <summary>
''' Derives from HtmlForm so it renders as a form element; INamingContainer scopes the generated
''' input IDs, which are column names, and the container interface is met through TableName,
''' DataKeyField, DataKeyValue and Refresh.
''' </summary>
<ToolboxData("<{0}:SqlDataForm runat=server></{0}:SqlDataForm>")> _
Public Class SqlDataForm
    Inherits System.Web.UI.HtmlControls.HtmlForm
    Implements ISqlDataControlContainer, INamingContainer

    ''' <summary>
    ''' Connection used by every command in the request; the page can supply it through Connection,
    ''' otherwise InitConnection creates it.
    ''' </summary>
    Dim _connection As SqlConnection = Nothing
    Dim _connectionString As String = String.Empty
    ''' <summary>
    ''' _conOpened makes InitConnection run its setup once per instance; _conInitialState is True
    ''' only when a supplied connection was already open, which tells DisposeConnection to leave it
    ''' open.
    ''' </summary>
    Dim _conOpened As Boolean = False
    Dim _conInitialState As Boolean = False
    Dim _tableName As String = String.Empty
    ''' <summary>
    ''' Holds schema entries after InitDataFieldsFromDB and is replaced by a list of posted values
    ''' whenever Save or Update runs, so its content depends on which ran last.
    ''' </summary>
    Dim _dataFields As ArrayList
    ''' <summary>
    ''' Read only by RenderAutoForm, which derives the Add, Update, Cancel and navigator flags from
    ''' it.
    ''' </summary>
    Dim _dataFormMode As DataFormMode = DataFormMode.AddRecord
    Dim _commandText As String
    ''' <summary>
    ''' Nothing at the start of each request because the control is rebuilt per request; set only
    ''' when ExecuteNonQuery throws in Save or Update, and OnBubbleEvent checks it before
    ''' redirecting.
    ''' </summary>
    Dim _dataError As String
    ''' <summary>
    ''' Add, Update and Cancel flags are overwritten by RenderAutoForm from the mode; ShowSubmit
    ''' keeps whatever the page set.
    ''' </summary>
    Dim _showAdd As Boolean = True
    Dim _showCancel As Boolean = True
    Dim _showUpdate As Boolean = False
    Dim _showSubmit As Boolean = False
    Dim _addText As String = "Add Record"
    ''' <summary>
    ''' Top row of the generated table; RenderAutoForm disables its view state, so an error text
    ''' shows only in the response that set it.
    ''' </summary>
    Dim lblMessage As New Label

    Dim _dataKeyField As String = String.Empty
    Dim _dataKeyValue As String = String.Empty

    Dim _showDataNavigator As Boolean = False

    ''' <summary>
    ''' Style objects are plain fields, not view state; RenderAutoForm copies them onto generated
    ''' controls with ApplyStyle, so changes made after child controls exist do not reach that
    ''' request's table.
    ''' </summary>
    Dim _tableStyle As New TableStyle
    Dim _labelStyle As New TableItemStyle
    Dim _fieldStyle As New TableItemStyle
    Dim _headerStyle As New TableItemStyle
    Dim _footerStyle As New TableItemStyle
    Dim _buttonStyle As New Style
    Dim _formStyle As New Style

    Public Event Submit As SubmitEventHandler
    Public Event Cancel As CancelEventHandler

    ' Properties passed through to _tableStyle
    ' Specifically, web-related properties
    Public Shadows Property Width() As Unit
        Get
            ' Sizes and colours set on the form are read back only through _tableStyle, which
            ' RenderAutoForm applies to the generated table rather than to the form element.
            Return _tableStyle.Width
        End Get

        Set(ByVal Value As Unit)
            _tableStyle.Width = Value
        End Set
    End Property

    Public Shadows Property Height() As Unit
        Get
            Return _tableStyle.Height
        End Get

        Set(ByVal Value As Unit)
            _tableStyle.Height = Value
        End Set
    End Property

    Public Shadows Property BackColor() As Color
        Get
            Return _tableStyle.BackColor
        End Get

        Set(ByVal Value As Color)
            _tableStyle.BackColor = Value
        End Set
    End Property

    Public Shadows Property BorderColor() As Color
        Get
            Return _tableStyle.BorderColor
        End Get

        Set(ByVal Value As Color)
            _tableStyle.BorderColor = Value
        End Set
    End Property

    Public Shadows Property BorderStyle() As BorderStyle
        Get
            Return _tableStyle.BorderStyle
        End Get

        Set(ByVal Value As BorderStyle)
            _tableStyle.BorderStyle = Value
        End Set
    End Property

    Public Shadows Property BorderWidth() As Unit
        Get
            Return _tableStyle.BorderWidth
        End Get

        Set(ByVal Value As Unit)
            _tableStyle.BorderWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared by every instance in the application domain; CreateChildControls reads them to pick
    ''' which HTML comment it appends.
    ''' </summary>
    Shared _isLicensed As Boolean = False
    Shared _licenseString As String = String.Empty

    ''' <summary>
    ''' Maps each character to one byte for Base64 encoding; a character above 255 makes
    ''' Convert.ToByte throw OverflowException.
    ''' </summary>
    Private Shared Function Convert2ByteArray(ByVal s As String) As Byte()
        Dim carray() As Char = s.ToCharArray()
        ' VB sizes the array by upper bound, so it holds one more element than there are
        ' characters, and that last byte stays zero.
        Dim arr(carray.Length) As Byte

        For i As Integer = 0 To carray.Length - 1
            arr(i) = Convert.ToByte(carray(i))
        Next
        Return arr
    End Function

    ''' <summary>
    ''' Style objects are exposed read-only and hidden from the property grid, so pages change their
    ''' subproperties instead of replacing them.
    ''' </summary>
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

    ''' <summary>
    ''' Returns _tableStyle typed as Style; GridLines, CellPadding and CellSpacing are reached
    ''' through the form's own wrapper properties.
    ''' </summary>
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
    ''' Defaults go through the shadowing properties, so all of them land in _tableStyle and reach
    ''' the generated table.
    ''' </summary>
    Public Sub New()
        Width = New Unit("200px")
        Height = New Unit("100px")
        ' CellPadding and CellSpacing exist only as the wrappers below, which write to _tableStyle
        ' like the size and colour properties.
        CellPadding = 5
        CellSpacing = 0
        BackColor = Color.LightGray
        BorderColor = Color.Black
        BorderStyle = BorderStyle.Solid
    End Sub

    <Category("AutoForm"), Description("Display borders around items")> _
   Public Shadows Property GridLines() As GridLines
        Get
            Return _tableStyle.GridLines
        End Get

        Set(ByVal Value As GridLines)
            _tableStyle.GridLines = Value
        End Set
    End Property

    <Category("AutoForm"), Description("Space within cells")> _
    Public Shadows Property CellPadding() As Integer
        Get
            Return _tableStyle.CellPadding
        End Get

        Set(ByVal Value As Integer)
            _tableStyle.CellPadding = Value
        End Set
    End Property

    <Category("AutoForm"), Description("Space between cells")> _
    Public Shadows Property CellSpacing() As Integer
        Get
            Return _tableStyle.CellSpacing
        End Get

        Set(ByVal Value As Integer)
            _tableStyle.CellSpacing = Value
        End Set
    End Property

    ''' <summary>
    ''' RenderAutoForm assigns _showDataNavigator for each of the three modes it handles, so this
    ''' setter only matters for a mode outside those cases.
    ''' </summary>
    <Category("AutoForm"), Description("Show record navigator")> _
      Public Property ShowDataNavigator() As Boolean
        Get
            Return _showDataNavigator
        End Get

        Set(ByVal Value As Boolean)
            _showDataNavigator = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, InitDataFieldsFromDB reads the column schema from this query instead of TableName;
    ''' Save, Update and Refresh still write and read through TableName.
    ''' </summary>
    <Description("SQL Select statement"), Category("Database")> _
    Public Property CommandText() As String
        Get
            Return _commandText
        End Get
        Set(ByVal Value As String)
            _commandText = Value
        End Set
    End Property

    <Category("Database"), Description("Error returned from database")> _
    Public ReadOnly Property DataError() As String
        Get
            Return _dataError
        End Get
    End Property


    ''' <summary>
    ''' Comma-separated key column names held in view state so they survive postbacks; when unset
    ''' the getter returns Nothing, which VB string comparison treats as equal to String.Empty in
    ''' Refresh and RenderAutoForm.
    ''' </summary>
    Public Property DataKeyField() As String Implements ISqlDataControlContainer.DataKeyField
        Get
            Return ViewState("DataKeyField")
        End Get

        Set(ByVal Value As String)
            ViewState("DataKeyField") = Value
        End Set
    End Property

    ''' <summary>
    ''' Comma-separated key values matched by position with DataKeyField; for example field
    ''' "Id,Code" with value "5,A" gives two columns with two values.
    ''' </summary>
    Public Property DataKeyValue() As String Implements ISqlDataControlContainer.DataKeyValue
        Get
            Return ViewState("DataKeyValue")
        End Get

        Set(ByVal Value As String)
            ViewState("DataKeyValue") = Value
        End Set
    End Property


    ''' <summary>
    ''' Exposes whichever list _dataFields currently holds: schema entries after child controls are
    ''' built, posted values after Save or Update.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property DataFields() As ArrayList
        Get
            Return _dataFields
        End Get
    End Property

    <Description("Display mode"), Category("AutoForm")> _
    Public Property Mode() As DataFormMode
        Get
            Return _dataFormMode
        End Get
        Set(ByVal Value As DataFormMode)
            _dataFormMode = Value
        End Set
    End Property


    ''' <summary>
    ''' A connection set here takes priority in InitConnection; if it is open it stays open after
    ''' Dispose, if closed the control opens it and later closes it. Setting it after InitConnection
    ''' has run has no effect.
    ''' </summary>
    <Browsable(False)> _
    Public Property Connection() As SqlConnection
        Get
            Return _connection
        End Get
        Set(ByVal Value As SqlConnection)
            _connection = Value
        End Set
    End Property


    ''' <summary>
    ''' Used only when Connection is Nothing; when both are empty InitConnection falls back to the
    ''' appSettings key connectionString.
    ''' </summary>
    <Description("Server=xx;UID=xx;PWD=xx;Database=xx"), Category("Database")> _
    Public Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
        Set(ByVal Value As String)
            _connectionString = Value
        End Set
    End Property


    ''' <summary>
    ''' Kept in view state and pasted as text into the schema query and the INSERT, UPDATE and
    ''' SELECT statements, since a table name cannot be a SQL parameter.
    ''' </summary>
    Public Property TableName() As String Implements ISqlDataControlContainer.TableName
        Get
            Return ViewState("TableName")
        End Get
        Set(ByVal Value As String)
            ViewState("TableName") = Value
        End Set
    End Property

    <Category("AutoForm"), Description("Show Submit button")> _
    Public Property ShowSubmit() As Boolean
        Get
            Return _showSubmit
        End Get
        Set(ByVal Value As Boolean)
            _showSubmit = Value
        End Set
    End Property


    ''' <summary>
    ''' Raises Submit with this form as sender; the page's handler decides what a submit does.
    ''' </summary>
    Protected Sub OnSubmit(ByVal e As EventArgs)
        RaiseEvent Submit(Me, e)
    End Sub

    ''' <summary>
    ''' Raises Submit only, with no validity check and no database work.
    ''' </summary>
    Private Sub btnSubmit_Click(ByVal s As Object, ByVal e As EventArgs)
        OnSubmit(EventArgs.Empty)
    End Sub


    Protected Sub OnCancel(ByVal e As EventArgs)
        RaiseEvent Cancel(Me, e)
    End Sub

    ''' <summary>
    ''' Refresh runs first, so a Cancel handler sees the controls restored to the stored record, or
    ''' unchanged when no key is set.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal s As Object, ByVal e As EventArgs)
        Refresh()
        OnCancel(EventArgs.Empty)

    End Sub


    <Category("AutoForm"), Description("Show Cancel button")> _
    Public Property ShowCancel() As Boolean
        Get
            Return _showCancel
        End Get
        Set(ByVal Value As Boolean)
            _showCancel = Value
        End Set
    End Property


    <Category("AutoForm"), Description("Show Add button")> _
    Public Property ShowAdd() As Boolean
        Get
            Return _showAdd
        End Get
        Set(ByVal Value As Boolean)
            _showAdd = Value
        End Set
    End Property


    <Category("AutoForm"), Description("Show Update button")> _
    Public Property ShowUpdate() As Boolean
        Get
            Return _showUpdate
        End Get
        Set(ByVal Value As Boolean)
            _showUpdate = Value
        End Set
    End Property

    ''' <summary>
    ''' Page.IsValid reflects the validators run for the clicked button. On success Clear empties
    ''' the inputs for another entry; on failure the database message goes to lblMessage and the
    ''' trace while the user's input stays in place.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal s As Object, ByVal e As EventArgs)
        If Me.Page.IsValid Then
            If Save() Then
                Clear()
            Else
                lblMessage.ForeColor = Color.Red
                lblMessage.BackColor = Color.LightYellow
                lblMessage.Text = _dataError
                Me.Context.Trace.Warn(_dataError)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A successful update leaves the inputs as posted and shows no message; on failure the message
    ''' is shown and Refresh reloads the stored row, replacing the user's edits with database
    ''' values.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal s As Object, ByVal e As EventArgs)
        If Me.Page.IsValid Then
            If Not Update() Then
                lblMessage.ForeColor = Color.Red
                lblMessage.BackColor = Color.LightYellow
                lblMessage.Text = _dataError
                Refresh()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handler shapes for the Submit and Cancel events; both receive this form as sender and
    ''' EventArgs.Empty from the click handlers.
    ''' </summary>
    Public Delegate Sub SubmitEventHandler(ByVal s As Object, ByVal e As System.EventArgs)
    Public Delegate Sub CancelEventHandler(ByVal s As Object, ByVal e As System.EventArgs)


    ''' <summary>
    ''' Resets bound inputs anywhere in the form; only text boxes and check boxes are reset, and
    ''' list controls keep their selection.
    ''' </summary>
    Public Sub Clear()
        Call ClearRecurse(Me)
    End Sub

    Private Sub ClearRecurse(ByVal ctlMasterControl As Control)
        Dim ctlControl As Control
        Dim sControlType As String

        For Each ctlControl In ctlMasterControl.Controls

            ' Bound controls are found by interface name through reflection, then handled by exact
            ' runtime type name, so a subclass of DataTextBox or DataCheckBox is not cleared.
            If Not ctlControl.GetType().GetInterface("IDataFormInterface") Is Nothing Then

                sControlType = ctlControl.GetType().ToString

                If sControlType = "Priromex.DataTextBox" Then
                    DirectCast(ctlControl, DataTextBox).Text = String.Empty
                ElseIf sControlType = "Priromex.DataCheckBox" Then
                    DirectCast(ctlControl, DataCheckBox).Checked = False
                End If

            End If

            ' Recurses into every control that has children, so inputs nested inside panels or
            ' table cells are reached.
            If ctlControl.HasControls() Then
                ClearRecurse(ctlControl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects the current input values into _dataFields in control-tree order, depth first.
    ''' That order becomes the column order of the INSERT and UPDATE statements. Inputs flagged
    ''' DataReadOnly, and inputs of a type that no case below names, are left out, so they are
    ''' never written.
    ''' </summary>
    Private Sub BuildDataFields(ByVal ctlMasterControl As Control)
        Dim ctlControl As Control
        Dim sFieldName As String
        Dim sFieldType As SqlDbType
        Dim objValue


        For Each ctlControl In ctlMasterControl.Controls
            If Not ctlControl.GetType().GetInterface("IDataFormInterface") Is Nothing Then
                If Not DirectCast(ctlControl, IDataFormInterface).DataReadOnly Then

                    sFieldName = DirectCast(ctlControl, IDataFormInterface).DataField
                    sFieldType = DirectCast(ctlControl, IDataFormInterface).DataType

                    ' Writes each bound control's type name to the page trace, which helps when an
                    ' input is skipped because no case below names its type.
                    Context.Trace.Warn(ctlControl.GetType.ToString)

                    ' Reset on each pass, so a control type with no case leaves Nothing and is
                    ' dropped by the Add check below.
                    objValue = Nothing
                    Select Case ctlControl.GetType.ToString

                        Case "Priromex.DataTextBox"
                            objValue = DirectCast(ctlControl, DataTextBox).Text

                        Case "Priromex.DataDropDownList"
                            objValue = DirectCast(ctlControl, DataDropDownList).SelectedItem.Value

                        Case "Priromex.DataListBox", "Priromex.DataCheckBoxList", "Priromex.DataRadioButtonList"
                            ' SelectedValue gives the first selected item's value, or an empty
                            ' string when nothing is selected, which then reaches the parameter
                            ' code like an empty text box.
                            objValue = DirectCast(ctlControl, ListControl).SelectedValue

                        Case "Priromex.DataCheckBox"
                            ' Check boxes and radio buttons yield a Boolean rather than text; for
                            ' a Bit column it passes through the parameter code's Case Else
                            ' unchanged.
                            If DirectCast(ctlControl, DataCheckBox).Checked Then
                                objValue = True
                            Else
                                objValue = False
                            End If

                        Case "Priromex.DataRadioButton"
                            If DirectCast(ctlControl, DataRadioButton).Checked Then
                                objValue = True
                            Else
                                objValue = False
                            End If

                    End Select

                    ' When no writable bound input exists the list stays empty, and Save and
                    ' Update then run no command and return True.
                    If objValue IsNot Nothing Then _dataFields.Add(New DataField(sFieldName, objValue, sFieldType))
                End If
            End If

            ' Recurses so inputs at any depth are collected, in the same depth-first order
            ' ClearRecurse and AssignDataFieldRecurse use.
            If ctlControl.HasControls Then
                BuildDataFields(ctlControl)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds _dataFields from the posted inputs and writes them with one UPDATE restricted by
    ''' the key columns. Returns False with _dataError set only when the command throws; returns
    ''' True without touching the database when there is nothing to write.
    ''' </summary>
    Public Function Update() As Boolean
        Dim sbWhere As String
        Dim sbSet As String

        Dim arrKeyFields() As String
        Dim arrKeyValues() As String
        Dim parm As SqlParameter
        Dim cmdUpdate As SqlCommand
        Dim i As Integer

        _dataFields = New ArrayList()
        BuildDataFields(Me)

        If _dataFields.Count > 0 Then
            For Each df As DataField In _dataFields
                ' sbSet starts as Nothing, which VB concatenates as empty; for fields Name and Age
                ' this builds "Name= @Name,Age= @Age," before the trailing comma is removed.
                sbSet += df.DataFieldName & "= @" & df.DataFieldName & ","
            Next
            sbSet = sbSet.Remove(sbSet.Length - 1, 1)

            ' Splitting on commas lets a composite key be given as "Id,Code" with values "5,A".
            arrKeyFields = DataKeyField.Split(",")

            arrKeyValues = DataKeyValue.Split(",")

            ' Mismatched counts throw before any SQL is built, so two values against one key field
            ' fail here rather than at the database.
            If arrKeyFields.Length <> arrKeyValues.Length Then
                Throw New ArgumentException("DataKeyField and DataKeyValue have different number of values!")
            End If


            For i = 0 To arrKeyFields.Length - 1
                ' Key parameters get a "key_" prefix so they never collide with a SET parameter
                ' when a key column is also an editable field; for "Id,Code" this gives "Id=
                ' @key_Id And  Code= @key_Code", with only the parameter name trimmed.
                sbWhere += arrKeyFields(i) & "= @key_" & arrKeyFields(i).Trim()
                If i < arrKeyFields.Length - 1 Then
                    sbWhere += " And "
                End If
            Next


            ' Table and column names go into the text as they are; only the values travel as
            ' parameters.
            Dim strSql As String = String.Format("Update {0} Set {1} Where {2}", TableName, sbSet, sbWhere)

            ' Reuses the connection if an earlier step in the request already set it up.
            InitConnection()

            cmdUpdate = New SqlCommand(strSql, _connection)
            For Each df As DataField In _dataFields

                ' BigInt parameters are built from the value alone, so their type is inferred from
                ' it; text from a box is sent as a string for the server to convert.
                If df.DataFieldType = SqlDbType.BigInt Then
                    cmdUpdate.Parameters.Add(New SqlParameter("@" & df.DataFieldName, df.DataFieldValue))
                Else
                    ' Other columns get a parameter typed from the schema's SqlDbType, so the
                    ' value is converted to that type before sending.
                    parm = New SqlParameter("@" & df.DataFieldName, df.DataFieldType)
                    Select Case df.DataFieldType

                        Case SqlDbType.Int
                            ' An empty box becomes NULL; otherwise the text is parsed, and a parse
                            ' failure throws out of Update because parsing happens before the Try,
                            ' so _dataError is not set.
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlInt32.Parse(CType(df.DataFieldValue, String))
                            End If
                        Case SqlDbType.SmallInt
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlInt16.Parse(CType(df.DataFieldValue, String))
                            End If
                        Case SqlDbType.TinyInt
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlByte.Parse(CType(df.DataFieldValue, String))
                            End If
                        Case SqlDbType.Money
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlMoney.Parse(CType(df.DataFieldValue, String))
                            End If
                        ' Date text is handed to the typed parameter as is and converted by the
                        ' provider when the command runs.
                        Case SqlDbType.DateTime
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = df.DataFieldValue
                            End If

                        ' Character and bit values pass through unchanged; an empty string for a
                        ' character column stays an empty string, not NULL.
                        Case Else
                            parm.Value = df.DataFieldValue
                    End Select
                    cmdUpdate.Parameters.Add(parm)
                End If
            Next

            ' Key values are trimmed and sent as strings under the same trimmed names used in the
            ' WHERE clause; the server converts them to the key column types.
            For i = 0 To arrKeyFields.Length - 1
                cmdUpdate.Parameters.Add(New SqlParameter("@key_" & arrKeyFields(i).Trim(), arrKeyValues(i).Trim()))
            Next

            ' Only execution errors are caught; the message is kept for btnUpdate_Click and
            ' OnBubbleEvent, and the connection stays open for later commands in the request.
            Try
                cmdUpdate.ExecuteNonQuery()
            Catch dbEx As Exception
                _dataError = dbEx.Message
                Return False
            End Try
        End If

        Return True
    End Function

    ''' <summary>
    ''' Inserts one row from the posted inputs, following the same field collection and
    ''' blank-to-NULL rules as Update, and returns False with _dataError set only when the INSERT
    ''' throws.
    ''' </summary>
    Public Function Save() As Boolean
        Dim sbInsert As String
        Dim sbValue As String
        Dim parm As SqlParameter

        _dataFields = New ArrayList()
        BuildDataFields(Me)

        If _dataFields.Count > 0 Then

            For Each df As DataField In _dataFields
                ' For fields Name and Age the two lists become "Name,Age" and "@Name,@Age" once
                ' the trailing commas are removed.
                sbInsert += df.DataFieldName & ","
                sbValue += "@" & df.DataFieldName & ","
            Next
            sbInsert = sbInsert.Remove(sbInsert.Length - 1, 1)
            sbValue = sbValue.Remove(sbValue.Length - 1, 1)

            ' For a table People this produces "Insert Into People (Name,Age) Values
            ' (@Name,@Age)".
            Dim strSql As String = String.Format("Insert Into {0} ({1}) Values ({2})", TableName, sbInsert, sbValue)

            InitConnection()

            Dim cmdAdd As New SqlCommand(strSql, _connection)
            ' Parameter typing matches Update case for case, so any change to a conversion rule
            ' has to be made in both methods.
            For Each df As DataField In _dataFields

                If df.DataFieldType = SqlDbType.BigInt Then
                    cmdAdd.Parameters.Add(New SqlParameter("@" & df.DataFieldName, df.DataFieldValue))
                Else
                    parm = New SqlParameter("@" & df.DataFieldName, df.DataFieldType)

                    Select Case df.DataFieldType
                        Case SqlDbType.Int
                            ' Same blank-to-NULL rule as Update.
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlInt32.Parse(CType(df.DataFieldValue, String))
                            End If
                        Case SqlDbType.SmallInt
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlInt16.Parse(CType(df.DataFieldValue, String))
                            End If
                        Case SqlDbType.TinyInt
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlByte.Parse(CType(df.DataFieldValue, String))
                            End If
                        Case SqlDbType.Money
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = SqlTypes.SqlMoney.Parse(CType(df.DataFieldValue, String))
                            End If
                        Case SqlDbType.DateTime
                            If df.DataFieldValue = String.Empty Then
                                parm.Value = DBNull.Value
                            Else
                                parm.Value = df.DataFieldValue
                            End If
                        Case Else
                            parm.Value = df.DataFieldValue
                    End Select
                    cmdAdd.Parameters.Add(parm)
                End If
            Next

            ' As in Update, a database error is reported through _dataError and the return value,
            ' while parse errors above escape as exceptions.
            Try
                cmdAdd.ExecuteNonQuery()
            Catch dbEx As Exception
                _dataError = dbEx.Message
                Return False
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs only when both key properties are non-empty; loads one row by key and pushes every
    ''' returned column into the controls bound to that column name.
    ''' </summary>
    Public Sub Refresh() Implements ISqlDataControlContainer.Refresh
        If DataKeyField <> String.Empty And Not DataKeyValue = Nothing Then

            Dim arrKeyFields() As String
            Dim arrKeyValues() As String

            Dim sSQL As String
            Dim i As Integer

            ' SELECT * returns every column; a column with no bound control is matched by nothing
            ' in AssignDataField and so is ignored.
            sSQL = String.Format("Select * from {0} Where ", TableName)

            arrKeyFields = DataKeyField.Split(",")

            arrKeyValues = DataKeyValue.Split(",")

            If arrKeyFields.Length <> arrKeyValues.Length Then
                Throw New ArgumentException("DataKeyField and DataKeyValue have different number of values!")
            End If


            For i = 0 To arrKeyFields.Length - 1
                ' Here the parameters use the bare key name, for example "Select * from People
                ' Where Id= @Id", since there are no SET parameters to clash with.
                sSQL += arrKeyFields(i) & "= @" & arrKeyFields(i).Trim
                If i < arrKeyFields.Length - 1 Then
                    sSQL += " And "
                End If
            Next


            InitConnection()

            Dim cmdSql As New SqlCommand(sSQL, _connection)
            For i = 0 To arrKeyFields.Length - 1
                cmdSql.Parameters.Add(New SqlParameter("@" & arrKeyFields(i).Trim, arrKeyValues(i).Trim))
            Next

            Dim drResult As SqlDataReader

            ' SingleRow reads at most one row; when no row matches, the controls keep whatever
            ' they held.
            drResult = cmdSql.ExecuteReader(CommandBehavior.SingleRow)

            If drResult.Read() Then
                For i = 0 To drResult.FieldCount - 1
                    Call AssignDataField(drResult.GetName(i), drResult(i))
                Next
            End If
            ' Only the reader is closed; the connection stays open for later commands and is
            ' closed in Dispose.
            drResult.Close()
        End If
    End Sub


    ''' <summary>
    ''' Starts every search from the form itself, so a bound control at any depth receives the
    ''' column value.
    ''' </summary>
    Private Function AssignDataField(ByVal fieldName As String, ByVal fieldValue As Object)
        Call AssignDataFieldRecurse(Me, fieldName, fieldValue)
    End Function

    Private Function AssignDataFieldRecurse(ByVal ctlMasterControl As Control, ByVal fieldName As String, ByVal fieldValue As Object)
        Dim ctlControl As Control
        Dim dl As DataDropDownList
        Dim li As ListItem
        Dim lst As ListControl
        Dim sControlType As String

        For Each ctlControl In ctlMasterControl.Controls

            If Not ctlControl.GetType().GetInterface("IDataFormInterface") Is Nothing Then

                If (DirectCast(ctlControl, IDataFormInterface).DataField = fieldName) Then

                    sControlType = ctlControl.GetType().ToString

                    If sControlType = "Priromex.DataLabel" Then
                        ' DBNull.ToString returns an empty string, so a NULL column shows as blank
                        ' text.
                        DirectCast(ctlControl, DataLabel).Text = fieldValue.ToString
                    ElseIf sControlType = "Priromex.DataTextBox" Then
                        DirectCast(ctlControl, DataTextBox).Text = fieldValue.ToString
                    ElseIf sControlType = "Priromex.DataCheckBox" Then
                        ' convertBoolean turns NULL into unchecked rather than throwing.
                        DirectCast(ctlControl, DataCheckBox).Checked = convertBoolean(fieldValue)
                    ElseIf sControlType = "Priromex.DataDropDownList" Then
                        dl = CType(ctlControl, DataDropDownList)
                        ' Clearing the selection first means a NULL or unmatched value leaves
                        ' nothing selected; each item whose Value equals the column value is
                        ' selected, using a late-bound comparison.
                        dl.SelectedIndex = -1
                        If Not fieldValue Is System.DBNull.Value Then
                            For Each li In dl.Items
                                If li.Value = fieldValue Then
                                    li.Selected = True
                                End If
                            Next
                        End If
                    ElseIf sControlType = "Priromex.DataListBox" Or sControlType = "Priromex.DataCheckBoxList" Or sControlType = "Priromex.DataRadioButtonList" Then
                        lst = CType(ctlControl, ListControl)
                        lst.SelectedIndex = -1
                        If Not fieldValue Is System.DBNull.Value Then
                            For Each li In lst.Items
                                If li.Value = fieldValue Then
                                    li.Selected = True
                                End If
                            Next
                        End If
                    End If
                End If
            End If

            ' Recursion continues past a match, so several controls bound to the same column all
            ' receive the value.
            If ctlControl.HasControls() Then
                AssignDataFieldRecurse(ctlControl, fieldName, fieldValue)
            End If
        Next
    End Function


    ''' <summary>
    ''' Nothing and DBNull read as False; any other value is turned into text and parsed, so a
    ''' Boolean from a bit column works as "True", while text such as "1" makes Boolean.Parse throw
    ''' FormatException.
    ''' </summary>
    Public Function convertBoolean(ByVal theValue As Object) As Boolean
        If theValue Is Nothing Or theValue Is System.DBNull.Value Then
            Return False
        Else
            Return Boolean.Parse(theValue)
        End If
    End Function


    ''' <summary>
    ''' Builds the child tree once per request; outside a live request it only calls the designer
    ''' hook.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        ' No HttpContext means the control is hosted by a designer, so no database access happens.
        If HttpContext.Current Is Nothing Then
            RenderDesigner()
        Else
            ' Declared children take precedence: when markup already supplies controls, the schema
            ' query and generated table are skipped, and Refresh, Save and Update work through
            ' those controls.
            If Not Me.HasControls Then
                RenderAutoForm()
            End If

            If Not _isLicensed Then
                ' Appends an HTML comment after the content: the Base64 form of a fixed banner
                ' when _isLicensed is False, otherwise the shared _licenseString.
                Me.Controls.Add(New LiteralControl($"<!--{ Convert.ToBase64String(Convert2ByteArray(Chr(13) & Chr(10) & "*********************************" & Chr(13) & Chr(10) & "Priromex DataForm Control" & Chr(13) & Chr(10) & "*********************************")) } -->"))
            Else
                Me.Controls.Add(New LiteralControl($"<!-- Priromex DataForm Control - {_licenseString} -->"))
            End If
        End If
    End Sub


    Private Sub RenderDesigner()
    End Sub


    ''' <summary>
    ''' Builds the whole generated form: the mode picks the buttons, the schema gives one labelled
    ''' row per writable column, and a nested button table closes it.
    ''' </summary>
    Private Sub RenderAutoForm()

        ' The mode overrides the Add, Update, Cancel and navigator flags, so ShowAdd, ShowUpdate,
        ' ShowCancel and ShowDataNavigator set by the page only matter for a mode outside these
        ' cases.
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


        ' The schema must be loaded before the row loop below, which walks _dataFields.
        InitDataFieldsFromDB()

        Dim newTable As New Table
        Dim newCell As TableCell
        Dim newRow As TableRow

        ' Width and Height are copied here, and ApplyStyle then copies them again from the same
        ' _tableStyle.
        newTable.Width = Width
        newTable.Height = Height

        newTable.ApplyStyle(_tableStyle)

        ' The message row spans both the label column and the input column.
        newCell = New TableCell
        newCell.ColumnSpan = 2
        newCell.Controls.Add(lblMessage)
        lblMessage.EnableViewState = False

        newRow = New TableRow
        newRow.Cells.Add(newCell)

        newTable.Rows.Add(newRow)

        ' DataKeyField must be known before the navigator is created, so a missing key fails while
        ' the controls are being built.
        If _showDataNavigator Then


            'See if DataKeyField is supplied

            If DataKeyField = String.Empty Then
                Throw New ArgumentException("You must set DataKeyField when using DataFormNavigator")
            End If

            newRow = New TableRow
            newCell = New TableCell

            newCell.ColumnSpan = 2
            ' The navigator receives this form and the current _connection, which is still Nothing
            ' when the schema came from view state and the page supplied no connection.
            Dim frmNavigator As New SqlDataNavigator()
            frmNavigator.ControlToNavigate = Me
            frmNavigator.Connection = _connection
            newCell.Controls.Add(frmNavigator)

            newRow.Cells.Add(newCell)
            newTable.Rows.Add(newRow)
        End If


        Dim dtbData As DataTextBox
        Dim compareVal As CompareValidator
        Dim reqVal As RequiredFieldValidator
        Dim cusVal As CustomValidator

        ' Columns the schema marks read-only get no row, so they are never posted and never
        ' written.
        For Each df As DataField In _dataFields
            If Not df.DataFieldReadOnly Then
                newRow = New TableRow
                newCell = New TableCell
                newCell.ApplyStyle(_labelStyle)
                ' The label is the raw column name, such as "FirstName".
                newCell.Controls.Add(New LiteralControl(df.DataFieldName))
                newRow.Cells.Add(newCell)


                '  Start with target column.
                newCell = New TableCell
                newCell.ApplyStyle(_fieldStyle)

                Select Case df.DataFieldType
                    ' Character columns get a text box whose width follows the column size.
                    Case SqlDbType.NText, SqlDbType.VarChar, SqlDbType.NVarChar, SqlDbType.NChar, SqlDbType.Char, SqlDbType.Text
                        dtbData = New DataTextBox

                        dtbData.ApplyStyle(_formStyle)


                        ' The column name serves as both control ID and DataField: validators find
                        ' the box by that ID, and BuildDataFields and AssignDataField match it by
                        ' DataField.
                        dtbData.ID = df.DataFieldName
                        dtbData.DataField = df.DataFieldName
                        dtbData.DataType = df.DataFieldType
                        ' A column of size 30 gets 30 columns and MaxLength 30; size 100 gets 50
                        ' columns and MaxLength 100; anything from 150 upward becomes a three-row
                        ' multi-line box.
                        If df.DataFieldSize < 50 Then
                            dtbData.Columns = df.DataFieldSize
                            dtbData.MaxLength = df.DataFieldSize
                            newCell.Controls.Add(dtbData)
                        ElseIf df.DataFieldSize < 150 Then
                            dtbData.Columns = 50
                            dtbData.MaxLength = df.DataFieldSize
                            newCell.Controls.Add(dtbData)
                        Else
                            ' Multi-line boxes get no MaxLength, so their length is checked only
                            ' by the database.
                            dtbData.TextMode = TextBoxMode.MultiLine
                            dtbData.Columns = 50
                            dtbData.Rows = 3
                            dtbData.DataType = df.DataFieldType
                            newCell.Controls.Add(dtbData)
                        End If

                        ' A column that disallows NULL gets a required validator that shows
                        ' "(Required)" beside the box.
                        If df.DataFieldAllowNull = False Then
                            reqVal = New RequiredFieldValidator
                            reqVal.ControlToValidate = df.DataFieldName
                            reqVal.Text = "(Required)"
                            reqVal.Display = ValidatorDisplay.Dynamic
                            newCell.Controls.Add(reqVal)
                        End If

                    Case SqlDbType.DateTime
                        dtbData = New DataTextBox
                        dtbData.ID = df.DataFieldName
                        dtbData.DataField = df.DataFieldName
                        dtbData.DataType = df.DataFieldType
                        newCell.Controls.Add(dtbData)
                        If df.DataFieldAllowNull = False Then
                            reqVal = New RequiredFieldValidator
                            reqVal.ControlToValidate = df.DataFieldName
                            reqVal.Text = "(Required)"
                            reqVal.Display = ValidatorDisplay.Dynamic
                            newCell.Controls.Add(reqVal)
                        End If

                        ' A CustomValidator does not run on empty input, so an empty nullable date
                        ' passes and Save or Update sends it as NULL.
                        cusVal = New CustomValidator
                        cusVal.ControlToValidate = df.DataFieldName
                        cusVal.Text = "(Must be date/time)"
                        AddHandler cusVal.ServerValidate, AddressOf validateDate
                        newCell.Controls.Add(cusVal)

                    ' The width comes from the schema's ColumnSize, which is the storage size in
                    ' bytes, for example 4 for int, so the box is that many characters wide.
                    Case SqlDbType.Int, SqlDbType.Money, SqlDbType.SmallInt, SqlDbType.TinyInt
                        dtbData = New DataTextBox

                        dtbData.ID = df.DataFieldName
                        dtbData.Columns = df.DataFieldSize
                        dtbData.DataField = df.DataFieldName
                        dtbData.DataType = df.DataFieldType
                        newCell.Controls.Add(dtbData)

                        If df.DataFieldAllowNull = False Then
                            reqVal = New RequiredFieldValidator
                            reqVal.ControlToValidate = df.DataFieldName
                            reqVal.Text = "(Required)"
                            reqVal.Display = ValidatorDisplay.Dynamic
                            newCell.Controls.Add(reqVal)
                        End If

                        compareVal = New CompareValidator
                        compareVal.ControlToValidate = df.DataFieldName
                        ' DataTypeCheck only tests that the text parses as the type, not its
                        ' range, so 300 passes for a tinyint column and SqlByte.Parse then throws
                        ' in Save or Update.
                        compareVal.Operator = ValidationCompareOperator.DataTypeCheck

                        Select Case df.DataFieldType
                            Case SqlDbType.Int, SqlDbType.SmallInt, SqlDbType.TinyInt
                                compareVal.Type = ValidationDataType.Integer
                                compareVal.Text = "(Must be integer)"
                            Case SqlDbType.Decimal
                                compareVal.Type = ValidationDataType.Currency
                                compareVal.Text = "(Must be numeric)"
                            Case SqlDbType.Money
                                compareVal.Type = ValidationDataType.Currency
                                compareVal.Text = "(Must be money amount)"
                        End Select
                        newCell.Controls.Add(compareVal)

                    ' Bit columns get a check box on its own line, with no validator, since
                    ' unchecked is a valid False.
                    Case SqlDbType.Bit
                        newCell.Controls.Add(New LiteralControl("<br>"))
                        Dim dcb As New DataCheckBox
                        dcb.ID = df.DataFieldName
                        dcb.DataField = df.DataFieldName
                        newCell.Controls.Add(dcb)

                End Select

                ' Types without a case, such as BigInt or Decimal, still get a row with the label
                ' and an empty cell, so those columns cannot be edited here.
                newRow.Cells.Add(newCell)

                'Add the new row to the table
                newTable.Rows.Add(newRow)
            End If
        Next

        ' Buttons sit in a nested table in one row spanning both columns, in the order Submit,
        ' Cancel, Add, Update.
        Dim newTableButtons As New Table
        newRow = New TableRow

        If ShowSubmit Then
            newCell = New TableCell
            Dim btnSubmit As New Button
            btnSubmit.ApplyStyle(_buttonStyle)
            btnSubmit.Text = "Submit"
            AddHandler btnSubmit.Click, AddressOf btnSubmit_Click
            newCell.Controls.Add(btnSubmit)
            newRow.Cells.Add(newCell)
        End If
        If ShowCancel Then
            newCell = New TableCell
            Dim btnCancel As New Button
            btnCancel.ApplyStyle(_buttonStyle)
            btnCancel.Text = "Cancel"
            ' Cancel skips validation so the user can leave a form with invalid or missing input.
            btnCancel.CausesValidation = False
            AddHandler btnCancel.Click, AddressOf btnCancel_Click
            newCell.Controls.Add(btnCancel)
            newRow.Cells.Add(newCell)
        End If


        If ShowAdd Then
            newCell = New TableCell
            Dim btnAdd As New Button
            btnAdd.ApplyStyle(_buttonStyle)
            ' The Add button's caption comes from _addText, which defaults to "Add Record".
            btnAdd.Text = _addText
            AddHandler btnAdd.Click, AddressOf btnAdd_Click
            newCell.Controls.Add(btnAdd)
            newRow.Cells.Add(newCell)
        End If


        If ShowUpdate Then
            newCell = New TableCell
            Dim btnUpdate As New Button
            btnUpdate.ApplyStyle(_buttonStyle)
            btnUpdate.Text = "Update"
            AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
            newCell.Controls.Add(btnUpdate)
            newRow.Cells.Add(newCell)
        End If


        newTableButtons.Rows.Add(newRow)

        newRow = New TableRow
        newCell = New TableCell
        newCell.ColumnSpan = 2
        newCell.Controls.Add(newTableButtons)

        newRow.Cells.Add(newCell)

        newTable.Rows.Add(newRow)

        ' The finished table is added last, after the inputs inside it already have their IDs and
        ' validators.
        Me.Controls.Add(newTable)

    End Sub


    ''' <summary>
    ''' IsDate judges the text by the current culture, so a date accepted here is then converted
    ''' again by the provider when the command runs.
    ''' </summary>
    Public Sub validateDate(ByVal s As Object, ByVal e As ServerValidateEventArgs)
        If IsDate(e.Value) Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If
    End Sub


    ''' <summary>
    ''' The record is loaded at PreRender, before view state is saved, and only on the first
    ''' request. Postbacks keep what the user posted, so DataKeyValue can be set anywhere up to
    ''' the page's own PreRender.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        ' Skipped in the designer; on postbacks the controls keep what the user posted instead of
        ' being reloaded.
        If Not HttpContext.Current Is Nothing Then
            If Not Me.Page.IsPostBack Then
                Me.Refresh()
            End If
        End If
        MyBase.OnPreRender(e)
    End Sub


    ''' <summary>
    ''' Loads the column schema once and caches it in view state, so postbacks rebuild the same
    ''' inputs without querying the database again.
    ''' </summary>
    Private Sub InitDataFieldsFromDB()
        ' Get schema from the DB, build _dataFields, store in ViewState

        _dataFields = ViewState("DataFields")

        If _dataFields Is Nothing Then
            _dataFields = New ArrayList()

            Dim strSQL As String

            ' CommandText wins over TableName, which lets a query choose or limit the columns
            ' shown.
            If _commandText <> String.Empty Then
                strSQL = _commandText
            ElseIf TableName <> String.Empty Then
                ' The "1<>1" filter matches no rows, so only column metadata is needed from the
                ' table.
                strSQL = String.Format("select * from {0} where 1<>1", TableName)
            Else
                Throw New ArgumentException("You must provide either a TableName or CommandText!")
            End If


            Dim cmdSql As SqlCommand
            Dim drResult As SqlDataReader
            Dim dtSchema As DataTable
            Dim drField As DataRow

            InitConnection()

            cmdSql = New SqlCommand(strSQL, _connection)
            ' SchemaOnly returns column metadata without running the query for data.
            drResult = cmdSql.ExecuteReader(CommandBehavior.SchemaOnly)
            dtSchema = drResult.GetSchemaTable()
            drResult.Close()


            Dim ptrDataField As DataField
            ' Each schema row describes one result column by name, provider type, size, read-only
            ' flag and nullability.
            For Each drField In dtSchema.Rows
                ptrDataField = New DataField
                ptrDataField.DataFieldName = drField("ColumnName")
                ' ProviderType holds the SqlDbType value as an integer, so the cast recovers the
                ' enum that drives input choice and parameter typing.
                ptrDataField.DataFieldType = CType(drField("ProviderType"), SqlDbType)
                ptrDataField.DataFieldSize = CType(drField("ColumnSize"), Integer)
                ptrDataField.DataFieldReadOnly = CType(drField("IsReadOnly"), Boolean)
                ptrDataField.DataFieldAllowNull = CType(drField("AllowDBNull"), Boolean)
                _dataFields.Add(ptrDataField)
            Next

            ' Store DataFields into ViewState for caching
            ViewState("DataFields") = _dataFields
        End If

    End Sub

    ''' <summary>
    ''' Chooses the connection in priority order: a supplied Connection, then ConnectionString, then
    ''' the appSettings key connectionString; it throws when none is available.
    ''' </summary>
    Public Sub InitConnection()

        ' After the first call this does nothing, so a Connection assigned later is ignored for
        ' the rest of the request.
        If Not _conOpened Then
            _conOpened = True
            'We don't have a connection to use
            If _connection Is Nothing Then
                _conInitialState = False
                If _connectionString = String.Empty Then
                    '...and we don't have a connectionstring
                    'so grab one from web.config and hope for the best
                    If ConfigurationSettings.AppSettings("connectionString") <> String.Empty Then
                        ' The appSettings fallback is used only when neither Connection nor
                        ' ConnectionString was set.
                        _connection = New SqlConnection
                        _connection.ConnectionString = ConfigurationSettings.AppSettings("connectionString")
                        _connection.Open()
                    Else
                        Throw New ArgumentException("No connection information supplied!")
                    End If
                Else
                    'We have no connection object but 
                    'we have a connectionstring to
                    'use. 
                    _connection = New SqlConnection
                    _connection.ConnectionString = _connectionString
                    _connection.Open()
                End If
            Else
                'we do have a connection to use
                If _connection.State = ConnectionState.Closed Then
                    ' A supplied but closed connection is opened here and marked so
                    ' DisposeConnection closes it again.
                    _connection.Open()
                    _conInitialState = False
                Else
                    _conInitialState = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the connection only when this control opened it; a connection that was already open
    ''' when supplied is left for its owner.
    ''' </summary>
    Private Sub DisposeConnection()
        If _conOpened And Not _conInitialState And Not _connection Is Nothing Then
            _connection.Close()
        End If
    End Sub

    ''' <summary>
    ''' Closes the control's own connection before the base disposal runs.
    ''' </summary>
    Public Overrides Sub Dispose()
        DisposeConnection()
        MyBase.Dispose()
    End Sub


    ''' <summary>
    ''' Command buttons placed inside the form bubble up here, and CommandName Add, Update or
    ''' Cancel runs the matching handler. A non-empty CommandArgument is a URL to redirect to
    ''' once the handler has run, unless Add or Update failed.
    ''' </summary>
    Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal args As EventArgs) As Boolean
        Dim handled As Boolean = False

        If TypeOf args Is CommandEventArgs Then
            Dim ea As CommandEventArgs = CType(args, CommandEventArgs)
            If ea.CommandName = "Add" Then
                btnAdd_Click(source, args)
                handled = True
                ' After Add the redirect happens only when validation passed and no database error
                ' was recorded; a failed Add keeps the user on the page with the message shown.
                If ea.CommandArgument.Trim <> String.Empty AndAlso Page.IsValid AndAlso _dataError Is Nothing Then
                    Context.Response.Redirect(ea.CommandArgument)
                End If
            End If
            If ea.CommandName = "Update" Then
                btnUpdate_Click(source, args)
                handled = True
                If ea.CommandArgument.Trim <> String.Empty AndAlso Page.IsValid AndAlso _dataError Is Nothing Then
                    Context.Response.Redirect(ea.CommandArgument)
                End If
            End If
            If ea.CommandName = "Cancel" Then
                btnCancel_Click(source, args)
                handled = True
                ' Cancel redirects whenever a target is given, because it neither validates nor
                ' writes.
                If ea.CommandArgument.Trim <> String.Empty Then
                    Context.Response.Redirect(ea.CommandArgument)
                End If
            End If
        End If
        ' Returning True stops the command from bubbling further up the page; other commands pass
        ' through unhandled.
        Return handled
    End Function
End Class

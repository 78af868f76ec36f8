' Builds an ASP.NET data-entry form for one SQL Server table and reads and writes one record of
' it. CreateChildControls calls RenderAutoForm unless child controls were declared in markup.
' RenderAutoForm reads the column schema through InitDataFieldsFromDB, which caches it in view
' state, then generates a labelled input, validators and buttons for each writable column. Save
' and Update walk the control tree with BuildDataFields and run an Insert or Update. Refresh
' selects the keyed row and pushes each column into matching inputs. Every database path first
' calls InitConnection, which runs once per instance; DisposeConnection closes only a connection
' that InitConnection opened.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' ToolboxData is the markup the designer inserts when the control is dropped on a page, and
''' DefaultProperty makes TableName the property selected first in the property grid.
''' </summary>
<ToolboxData("<{0}:SqlDataPanel runat=server></{0}:SqlDataPanel>"), _
DefaultProperty("TableName")> _
Public Class SqlDataPanel
    Inherits Panel
    Implements ISqlDataControlContainer, INamingContainer
    ''' <summary>
    ''' Only the generated Submit button raises this event, and nothing is saved before it is
    ''' raised, so handlers do their own work.
    ''' </summary>
    Event Submit(ByVal s As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Raised after btnCancel_Click has reloaded the stored record, so handlers see the inputs
    ''' already reset.
    ''' </summary>
    Event Cancel(ByVal s As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Shared across all instances of the control. CreateChildControls reads it to decide whether
    ''' the closing literal includes _licenseString.
    ''' </summary>
    Private Shared _isLicensed As Boolean = False
    Private Shared _licenseString As String
    ''' <summary>
    ''' Maps each character to one byte by its character code. Convert.ToByte throws
    ''' OverflowException for any character above 255.
    ''' </summary>
    Private Shared Function Convert2ByteArray(ByVal s As String) As Byte()
        Dim chars() As Char = s.ToCharArray
        Dim bytes(chars.Length) As Byte
        Dim x As Integer
        For x = 0 To chars.Length - 1
            bytes(x) = Convert.ToByte(chars(x))
        Next x
        Return bytes
    End Function 'Convert2ByteArray
    ''' <summary>
    ''' The style getters return the live objects and have no setters, so callers change these
    ''' styles in place and RenderAutoForm applies them when it builds the form.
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
    ''' <summary>
    ''' RenderAutoForm applies this only to the text inputs for character columns, not to date or
    ''' numeric inputs.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property FormStyle() As Style
        Get
            Return _formStyle
        End Get
    End Property
    ''' <summary>
    ''' Applied to the generated table, not to the panel, which keeps its own colours and border
    ''' from the constructor.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property TableStyle() As Style
        Get
            Return _tableStyle
        End Get
    End Property
    ''' <summary>
    ''' RenderAutoForm applies LabelStyle to the cell that holds the column name and FieldStyle to
    ''' the cell that holds the input.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property LabelStyle() As TableItemStyle
        Get
            Return _labelStyle
        End Get
    End Property
    ''' <summary>
    ''' Applied to each of the four generated buttons.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property ButtonStyle() As Style
        Get
            Return _buttonStyle
        End Get
    End Property
    ''' <summary>
    ''' GridLines, CellPadding and CellSpacing all forward to _tableStyle, so they affect only the
    ''' generated table.
    ''' </summary>
    <Category("AutoForm"), Description("Display borders around items")> _
    Public Property GridLines() As GridLines
        Get
            Return _tableStyle.GridLines
        End Get
        Set(ByVal Value As GridLines)
            _tableStyle.GridLines = Value
        End Set
    End Property
    <Category("AutoForm"), Description("Space within cells")> _
    Public Property CellPadding() As Integer
        Get
            Return _tableStyle.CellPadding
        End Get
        Set(ByVal Value As Integer)
            _tableStyle.CellPadding = Value
        End Set
    End Property
    <Category("AutoForm"), Description("Space between cells")> _
    Public Property CellSpacing() As Integer
        Get
            Return _tableStyle.CellSpacing
        End Get
        Set(ByVal Value As Integer)
            _tableStyle.CellSpacing = Value
        End Set
    End Property
    ''' <summary>
    ''' RenderAutoForm overwrites this flag, along with ShowAdd, ShowUpdate and ShowCancel, for the
    ''' modes AddRecord, UpdateRecord and UpdateTable. A value set here therefore survives only for
    ''' any other mode; ShowSubmit is never overwritten.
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
    ''' Holds the exception message from the last failed Save or Update and is not cleared by a
    ''' later success. It is a plain field, so it starts as Nothing on every request, which
    ''' OnBubbleEvent relies on.
    ''' </summary>
    <Category("Database"), Description("Error returned from database")> _
    Public ReadOnly Property DataError() As String
        Get
            Return _dataError
        End Get
    End Property
    Public Property DataKeyField() As String Implements ISqlDataControlContainer.DataKeyField
        Get
            Return CType(ViewState("DataKeyField"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("DataKeyField") = Value
        End Set
    End Property
    ''' <summary>
    ''' A comma-separated list of key values in the same order as DataKeyField, so no single
    ''' value may contain a comma. Refresh and Update trim each value.
    ''' </summary>
    Public Property DataKeyValue() As String Implements ISqlDataControlContainer.DataKeyValue
        Get
            Return CType(ViewState("DataKeyValue"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("DataKeyValue") = Value
        End Set
    End Property
    ''' <summary>
    ''' Contents depend on the last call. InitDataFieldsFromDB fills it with schema entries, and
    ''' Save or Update replaces it with value-carrying entries.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property DataFields() As ArrayList
        Get
            Return _dataFields
        End Get
    End Property
    <Category("AutoForm"), Description("Show Cancel button")> _
    Public Property ShowCancel() As Boolean
        Get
            Return _showCancel
        End Get
        Set(ByVal Value As Boolean)
            _showCancel = Value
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
    ''' Either supplied through Connection or created by InitConnection.
    ''' </summary>
    Private _connection As SqlConnection = Nothing
    Private _connectionString As String = String.Empty
    ''' <summary>
    ''' _conOpened marks that InitConnection has run. _conInitialState is True when a supplied
    ''' connection was already open, which tells DisposeConnection to leave it open.
    ''' </summary>
    Private _conOpened As Boolean = False
    Private _conInitialState As Boolean = False
    Private _tableName As String = String.Empty
    Private _dataFields As ArrayList
    ''' <summary>
    ''' A new panel starts in AddRecord mode, so RenderAutoForm shows Add and Cancel unless Mode is
    ''' changed.
    ''' </summary>
    Private _dataFormMode As DataFormMode = DataFormMode.AddRecord
    Private _commandText As String
    Private _dataError As String
    Private _showAdd As Boolean = True
    Private _showCancel As Boolean = True
    Private _showUpdate As Boolean = False
    Private _showSubmit As Boolean = False
    Private _addText As String = "Add Record"
    ''' <summary>
    ''' The single message label shared by both failure paths. RenderAutoForm turns its view state
    ''' off, so an error text shows only on the response where it was set.
    ''' </summary>
    Private lblMessage As New Label
    Private _dataKeyField As String = String.Empty
    Private _dataKeyValue As String = String.Empty
    Private _showDataNavigator As Boolean = False
    Private _tableStyle As New TableStyle
    Private _labelStyle As New TableItemStyle
    Private _fieldStyle As New TableItemStyle
    Private _headerStyle As New TableItemStyle
    Private _footerStyle As New TableItemStyle
    Private _buttonStyle As New Style
    Private _formStyle As New Style
    ''' <summary>
    ''' Field initialisers have already created _tableStyle before this body runs, so CellPadding
    ''' and CellSpacing can write into it here.
    ''' </summary>
    Public Sub New()
        Me.Width = New Unit("200px")
        Me.Height = New Unit("100px")
        CellPadding = 5
        CellSpacing = 0
        Me.BackColor = Color.LightGray
        Me.BorderColor = Color.Black
        Me.BorderStyle = BorderStyle.Solid
    End Sub
    ''' <summary>
    ''' When set, InitDataFieldsFromDB uses this query only to read the column schema. Save, Update
    ''' and Refresh still build their statements from TableName.
    ''' </summary>
    <Category("Database"), Description("SQL Select statement")> _
    Public Property CommandText() As String
        Get
            Return _commandText
        End Get
        Set(ByVal Value As String)
            _commandText = Value
        End Set
    End Property
    <Category("AutoForm"), Description("Display mode")> _
    Public Property Mode() As DataFormMode
        Get
            Return _dataFormMode
        End Get
        Set(ByVal Value As DataFormMode)
            _dataFormMode = Value
        End Set
    End Property
    ''' <summary>
    ''' When set before the first database call, InitConnection uses this connection instead of
    ''' creating one and leaves it open if it was already open.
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
    ''' Takes precedence over the "connectionString" application setting that InitConnection falls
    ''' back to.
    ''' </summary>
    <Category("Database"), Description("Server=xx;UID=xx;PWD=xx;Database=xx")> _
    Public Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
        Set(ByVal Value As String)
            _connectionString = Value
        End Set
    End Property
    ''' <summary>
    ''' Used as the table name in every generated statement. It is stored in view state so postbacks
    ''' keep it.
    ''' </summary>
    Public Property TableName() As String Implements ISqlDataControlContainer.TableName
        Get
            Return CType(ViewState("TableName"), String)
        End Get
        Set(ByVal Value As String)
            ViewState("TableName") = Value
        End Set
    End Property
    ''' <summary>
    ''' Protected so derived controls can raise Submit themselves.
    ''' </summary>
    Protected Sub OnSubmit(ByVal e As EventArgs)
        RaiseEvent Submit(Me, e)
    End Sub 'OnSubmit
    Private Sub btnSubmit_Click(ByVal s As Object, ByVal e As EventArgs)
        OnSubmit(EventArgs.Empty)
    End Sub
    Protected Sub OnCancel(ByVal e As EventArgs)
        RaiseEvent Cancel(Me, e)
    End Sub 'OnCancel
    ''' <summary>
    ''' Refresh reloads the stored record so edits are discarded before Cancel is raised. The
    ''' generated Cancel button has CausesValidation off, so this runs even when inputs are invalid.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal s As Object, ByVal e As EventArgs)
        Me.Refresh()
        OnCancel(EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Page.IsValid reflects validators that already ran during postback processing, so invalid
    ''' input does nothing here. On success the inputs are cleared for the next entry. On failure
    ''' the posted values stay and the error is shown in red and written to the trace.
    ''' </summary>
    Private Sub btnAdd_Click(ByVal s As Object, ByVal e As EventArgs)
        If Me.Page.IsValid = True Then
            If Me.Save() Then
                Me.Clear()
            Else
                lblMessage.ForeColor = Color.Red
                lblMessage.BackColor = Color.LightYellow
                lblMessage.Text = _dataError
                Me.Context.Trace.Warn(_dataError)
            End If
        End If
    End Sub
    ''' <summary>
    ''' On failure the error is shown and Refresh then reloads the stored values, replacing what the
    ''' user typed. On success the posted values remain as displayed.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal s As Object, ByVal e As EventArgs)
        If Me.Page.IsValid = True Then
            If Not Me.Update() Then
                lblMessage.ForeColor = Color.Red
                lblMessage.BackColor = Color.LightYellow
                lblMessage.Text = _dataError
                Me.Refresh()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only text boxes and check boxes are reset; list and drop-down selections and labels keep
    ''' their values.
    ''' </summary>
    Public Sub Clear()
        ClearRecurse(Me)
    End Sub
    Private Sub ClearRecurse(ByVal ctlMasterControl As Control)
        Dim SingleControl As Control
        Dim ThisControlType As String
        For Each SingleControl In ctlMasterControl.Controls
            ' GetInterface matches by the interface's simple name, and controls without it are
            ' skipped but still searched for children below.
            If SingleControl.GetType().GetInterface("IDataFormInterface") Is Nothing Then
            Else
                ThisControlType = SingleControl.GetType.ToString
                ' Compares the exact full type name, so a class derived from one of these inputs
                ' is not matched and is left unchanged.
                If ThisControlType = "Priromex.DataTextBox" Then
                    CType(SingleControl, DataTextBox).Text = String.Empty
                ElseIf ThisControlType = "Priromex.DataCheckBox" Then
                    CType(SingleControl, DataCheckBox).Checked = False
                End If
            End If
            ' Recursion reaches inputs nested inside the generated table cells or inside any
            ' declared container.
            If SingleControl.HasControls Then
                ClearRecurse(SingleControl)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Collects one DataField per writable input in control-tree order, and that order fixes
    ''' the column order in the SQL. Read-only inputs, and inputs of a type that no case below
    ''' names, are skipped, so identity and computed columns are never written. Every value is
    ''' turned into a string; check boxes give "True" or "False".
    ''' </summary>
    Private Sub BuildDataFields(ByVal ctlMasterControl As Control)
        Dim SingleControl As Control
        Dim DataFieldName As String
        Dim DataFieldType As Data.SqlDbType
        Dim DataFieldValue As Object
        Dim ThisControlType As String
        For Each SingleControl In ctlMasterControl.Controls
            If SingleControl.GetType().GetInterface("IDataFormInterface") Is Nothing Then
            ElseIf CType(SingleControl, IDataFormInterface).DataReadOnly = False Then
                DataFieldName = CType(SingleControl, IDataFormInterface).DataField
                DataFieldType = CType(SingleControl, IDataFormInterface).DataType
                ' Writes every input's type name to the page trace, which helps when an input is
                ' skipped because its type name matches no case.
                Me.Context.Trace.Warn(SingleControl.GetType.ToString)
                ThisControlType = SingleControl.GetType.ToString
                ' Reset for each control so that a type matching no case below leaves Nothing, and
                ' the test before Add skips it.
                DataFieldValue = Nothing
                If ThisControlType = "Priromex.DataTextBox" Then
                    DataFieldValue = CType(SingleControl, DataTextBox).Text
                ElseIf ThisControlType = "Priromex.DataDropDownList" Then
                    ' Requires an item to be selected, because SelectedItem is Nothing when there
                    ' is none.
                    DataFieldValue = CType(SingleControl, DataDropDownList).SelectedItem.Value
                ElseIf ThisControlType = "Priromex.DataListBox" OrElse ThisControlType = "Priromex.DataCheckBoxList" OrElse ThisControlType = "Priromex.DataRadioButtonList" Then
                    ' SelectedValue is an empty string when nothing is selected, and Save and
                    ' Update turn that into NULL for numeric and date columns.
                    DataFieldValue = CType(SingleControl, ListControl).SelectedValue
                ElseIf ThisControlType = "Priromex.DataCheckBox" Then
                    If CType(SingleControl, DataCheckBox).Checked Then
                        ' CStr later turns these into "True" or "False", which the Bit parameter
                        ' accepts.
                        DataFieldValue = True
                    Else
                        DataFieldValue = False
                    End If
                ElseIf ThisControlType = "Priromex.DataRadioButton" Then
                    If CType(SingleControl, DataRadioButton).Checked Then
                        DataFieldValue = True
                    Else
                        DataFieldValue = False
                    End If
                End If
                ' Only name, value text and type are carried; size, read-only and null flags stay
                ' at their defaults in these entries.
                If DataFieldValue IsNot Nothing Then _dataFields.Add(New DataField(DataFieldName, CStr(DataFieldValue), DataFieldType))
            End If
            If SingleControl.HasControls Then
                BuildDataFields(SingleControl)
            End If
        Next
    End Sub
    Public Function Update() As Boolean
        _dataFields = New ArrayList
        BuildDataFields(Me)
        If _dataFields.Count > 0 Then
            Dim whereList As String
            Dim setList As String
            Dim DataFieldParam As SqlParameter
            For Each DataField As DataField In _dataFields
                setList &= DataField.DataFieldName & "= @" & DataField.DataFieldName & ","
            Next
            ' Drops the trailing comma: "Name= @Name,Qty= @Qty," becomes "Name= @Name,Qty= @Qty".
            setList = setList.Remove(setList.Length - 1, 1)
            ' Both key properties must be set before an update, since Split is called on them
            ' directly.
            Dim keyNames As String() = DataKeyField.Split(","c)
            Dim keyValues As String() = DataKeyValue.Split(","c)
            ' A count mismatch throws instead of returning False, so callers get an exception
            ' rather than an entry in DataError.
            If keyNames.Length <> keyValues.Length Then Throw New ArgumentException("DataKeyField and DataKeyValue have different number of values!")
            Dim x As Integer
            For x = 0 To keyNames.Length - 1
                ' Appends " And " between conditions but not after the last one.
                whereList &= keyNames(x) & "= @key_" & keyNames(x).Trim
                If x < keyNames.Length - 1 Then
                    whereList &= " And "
                End If
            Next
            Dim sql As String = String.Format("Update {0} Set {1} Where {2}", TableName, setList, whereList)
            ' Opens the connection on first use; later calls in the same request reuse it.
            Me.InitConnection()
            Dim com As New SqlCommand(sql, _connection)
            For Each DataField As DataField In _dataFields
                ' BigInt values are added through the value-only constructor, so the parameter
                ' type is inferred from the string, and an empty value is sent as an empty string
                ' rather than NULL.
                If DataField.DataFieldType = SqlDbType.BigInt Then
                    com.Parameters.Add(New SqlParameter("@" & DataField.DataFieldName, DataField.DataFieldValue))
                Else
                    DataFieldParam = New SqlParameter("@" & DataField.DataFieldName, DataField.DataFieldType)
                    Select Case DataField.DataFieldType
                        Case SqlDbType.Int
                            ' An empty input becomes NULL for Int, SmallInt, TinyInt, Money and
                            ' DateTime, so a blank optional field stores NULL instead of failing
                            ' to parse.
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                ' Parse throws FormatException on non-numeric text, and this
                                ' happens before the Try block, so it propagates instead of
                                ' setting DataError. The generated CompareValidator normally stops
                                ' such text first.
                                DataFieldParam.Value = Data.SqlTypes.SqlInt32.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.SmallInt
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = Data.SqlTypes.SqlInt16.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.TinyInt
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = Data.SqlTypes.SqlByte.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.Money
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = Data.SqlTypes.SqlMoney.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.DateTime
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                ' The date stays a string on a DateTime parameter and is converted
                                ' when the command runs.
                                DataFieldParam.Value = DataField.DataFieldValue
                            End If
                        Case Else
                            ' Every other type, including Bit and character types, takes the
                            ' string as it is; an empty string stays empty rather than NULL.
                            DataFieldParam.Value = DataField.DataFieldValue
                    End Select
                    com.Parameters.Add(DataFieldParam)
                End If
            Next
            For x = 0 To keyNames.Length - 1
                ' Key values are trimmed and sent as strings whatever the key column's type.
                com.Parameters.Add(New SqlParameter("@key_" & keyNames(x).Trim, keyValues(x).Trim))
            Next
            ' Only execution errors are caught. The affected-row count is ignored, so a key that
            ' matches no row still returns True.
            Try
                com.ExecuteNonQuery()
            Catch ex As Exception
                _dataError = ex.Message
                Return False
            End Try
        End If
        Return True
    End Function
    Public Function Save() As Boolean
        _dataFields = New ArrayList
        BuildDataFields(Me)
        If _dataFields.Count > 0 Then
            Dim fieldList As String
            Dim valuesList As String
            Dim DataFieldParam As SqlParameter
            Dim DataField As DataField
            For Each DataField In _dataFields
                fieldList &= DataField.DataFieldName & ","
                valuesList &= "@" & DataField.DataFieldName & ","
            Next
            ' Removes the trailing comma from both lists so that they stay the same length.
            fieldList = fieldList.Remove(fieldList.Length - 1, 1)
            valuesList = valuesList.Remove(valuesList.Length - 1, 1)
            Dim sql As String = String.Format("Insert Into {0} ({1}) Values ({2})", TableName, fieldList, valuesList)
            Me.InitConnection()
            Dim com As New SqlCommand(sql, _connection)
            ' Parameter conversion matches Update case by case, so a change to one should be made
            ' to both.
            For Each DataField In _dataFields
                If DataField.DataFieldType = SqlDbType.BigInt Then
                    com.Parameters.Add(New SqlParameter("@" & DataField.DataFieldName, DataField.DataFieldValue))
                Else
                    DataFieldParam = New SqlParameter("@" & DataField.DataFieldName, DataField.DataFieldType)
                    Select Case DataField.DataFieldType

                        Case SqlDbType.Int
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = Data.SqlTypes.SqlInt32.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.SmallInt
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = Data.SqlTypes.SqlInt16.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.TinyInt
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = Data.SqlTypes.SqlByte.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.Money
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = Data.SqlTypes.SqlMoney.Parse(DataField.DataFieldValue)
                            End If
                        Case SqlDbType.DateTime
                            If DataField.DataFieldValue = String.Empty Then
                                DataFieldParam.Value = Convert.DBNull
                            Else
                                DataFieldParam.Value = DataField.DataFieldValue
                            End If
                        Case Else
                            DataFieldParam.Value = DataField.DataFieldValue
                    End Select
                    com.Parameters.Add(DataFieldParam)
                End If
            Next
            ' On failure the message goes to DataError and the inputs keep their posted values.
            Try
                com.ExecuteNonQuery()
            Catch ex As Exception
                _dataError = ex.Message
                Return False
            End Try
        End If
        Return True
    End Function
    Public Sub Refresh() Implements ISqlDataControlContainer.Refresh
        'refreshes the controls
        If DataKeyField <> String.Empty And DataKeyValue <> Nothing Then
            ' Key parameters here use the bare column name, such as "Id= @Id", unlike the key_
            ' prefix in Update. The check above skips loading when either key property is empty or
            ' Nothing, because VB compares a Nothing string as equal to an empty one.
            Dim sql As String = String.Format("Select * from {0} Where ", TableName)
            Dim keyNames As String() = DataKeyField.Split(","c)
            Dim keyValues As String() = DataKeyValue.Split(","c)
            If keyNames.Length <> keyValues.Length Then Throw New ArgumentException("DataKeyField and DataKeyValue have different number of values!")
            Dim x As Integer
            For x = 0 To keyNames.Length - 1
                sql &= keyNames(x) & "= @" & keyNames(x).Trim
                If x < keyNames.Length - 1 Then
                    sql &= " And "
                End If
            Next
            Me.InitConnection()
            Dim com As New SqlCommand(sql, _connection)
            For x = 0 To keyNames.Length - 1
                com.Parameters.Add(New SqlParameter("@" & keyNames(x).Trim, keyValues(x).Trim))
            Next
            ' SingleRow reads at most the first matching row. If no row matches, the inputs are
            ' left as they were.
            Dim SqlReader As SqlDataReader = com.ExecuteReader(CommandBehavior.SingleRow)
            If SqlReader.Read = True Then
                For x = 0 To SqlReader.FieldCount - 1
                    ' Every column of the row is offered to the inputs, including read-only
                    ' columns, which is how labels get their values.
                    AssignDataField(SqlReader.GetName(x), SqlReader(x))
                Next
            End If
            ' Only the reader is closed; the connection stays open until DisposeConnection.
            SqlReader.Close()
        End If
    End Sub
    ''' <summary>
    ''' Declared as a Function but returns no value, so it always yields Nothing, and Refresh
    ''' ignores it.
    ''' </summary>
    Private Function AssignDataField(ByVal fieldName As String, ByVal fieldValue As Object) As Object
        AssignDataFieldRecurse(Me, fieldName, fieldValue)
    End Function
    ''' <summary>
    ''' Sets every input whose DataField equals the column name, so two inputs bound to the same
    ''' column both receive the value.
    ''' </summary>
    Private Function AssignDataFieldRecurse(ByVal ctlMasterControl As Control, ByVal fieldName As String, ByVal fieldValue As Object) As Object
        Dim SingleControl As Control
        Dim ThisControlType As String
        Dim dropDown As DataDropDownList
        Dim listItem As ListItem
        Dim listBox As ListControl
        For Each SingleControl In ctlMasterControl.Controls
            If SingleControl.GetType().GetInterface("IDataFormInterface") Is Nothing Then
            ElseIf CType(SingleControl, IDataFormInterface).DataField = fieldName Then
                ThisControlType = SingleControl.GetType.ToString
                If ThisControlType = "Priromex.DataLabel" Then
                    ' DBNull.ToString gives an empty string, so NULL columns show as blank text.
                    CType(SingleControl, DataLabel).Text = fieldValue.ToString
                ElseIf ThisControlType = "Priromex.DataTextBox" Then
                    CType(SingleControl, DataTextBox).Text = fieldValue.ToString
                ElseIf ThisControlType = "Priromex.DataCheckBox" Then
                    CType(SingleControl, DataCheckBox).Checked = convertBoolean(fieldValue)
                ElseIf ThisControlType = "Priromex.DataDropDownList" Then
                    dropDown = CType(SingleControl, DataDropDownList)
                    ' Clears the selection first, so a NULL or unmatched value leaves nothing
                    ' selected.
                    dropDown.SelectedIndex = -1
                    If fieldValue IsNot DBNull.Value Then
                        For Each listItem In dropDown.Items
                            ' Both sides are Object, so the comparison is late-bound and converts
                            ' types at run time; an item value of "5" matches a numeric column
                            ' value of 5.
                            If CType(listItem.Value, Object) = fieldValue Then
                                listItem.Selected = True
                            End If
                        Next
                    End If
                ElseIf ThisControlType = "Priromex.DataListBox" OrElse ThisControlType = "Priromex.DataCheckBoxList" OrElse ThisControlType = "Priromex.DataRadioButtonList" Then
                    listBox = CType(SingleControl, ListControl)
                    listBox.SelectedIndex = -1
                    If fieldValue IsNot DBNull.Value Then
                        For Each listItem In listBox.Items
                            If CType(listItem.Value, Object) = fieldValue Then
                                listItem.Selected = True
                            End If
                        Next
                    End If
                End If
            End If
            If SingleControl.HasControls Then
                AssignDataFieldRecurse(SingleControl, fieldName, fieldValue)
            End If
        Next
    End Function
    ''' <summary>
    ''' Nothing and DBNull give False. Any other value is turned into a string and parsed, so a
    ''' Boolean True becomes "True" and gives True, while a value such as 1 throws FormatException.
    ''' </summary>
    Public Function convertBoolean(ByVal theValue As Object) As Boolean
        If theValue Is Nothing Or theValue Is DBNull.Value Then
            Return False
        Else
            Return Boolean.Parse(CType(theValue, String))
        End If
    End Function
    ''' <summary>
    ''' HttpContext.Current is Nothing only at design time. When the page already declared child
    ''' controls, no form is generated and those inputs are used by Save, Update and Refresh.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        If HttpContext.Current Is Nothing Then
            'we are in a designer
            RenderDesigner()
        Else
            'we are on a web form
            If Me.HasControls = False Then
                RenderAutoForm()
            End If
            ' A literal is always appended after the form. Its text depends on the shared flag.
            If _isLicensed = False Then
                Me.Controls.Add(New LiteralControl(""))
            Else
                Me.Controls.Add(New LiteralControl("<!-- Priromex DataForm Control - " & _licenseString & " -->"))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Adds nothing, so the designer shows only the panel's own box.
    ''' </summary>
    Private Sub RenderDesigner()

    End Sub
    ''' <summary>
    ''' The mode decides which buttons appear and overrides the Show properties set by the page. The
    ''' schema is loaded before any row is built, because each row comes from one schema entry.
    ''' </summary>
    Private Sub RenderAutoForm()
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
        ' On postbacks the schema comes from view state, so no database call is made here.
        InitDataFieldsFromDB()
        Dim tableData As New Table
        tableData.Width = Width
        tableData.Height = Height
        tableData.ApplyStyle(_tableStyle)
        ' With view state off, an error message disappears on the next postback unless it is set
        ' again.
        lblMessage.EnableViewState = False
        Dim newCell As TableCell
        Dim newRow As TableRow
        ' The first row always holds the message label and spans both columns.
        newCell = New TableCell
        newCell.ColumnSpan = 2
        newCell.Controls.Add(lblMessage)
        newRow = New TableRow
        newRow.Cells.Add(newCell)
        tableData.Rows.Add(newRow)
        If _showDataNavigator Then
            ' The navigator needs a key column, so UpdateTable mode throws when DataKeyField is
            ' empty.
            If DataKeyField = String.Empty Then Throw New ArgumentException("You must set DataKeyField when using DataFormNavigator")
            newRow = New TableRow
            newCell = New TableCell
            newCell.ColumnSpan = 2

            ' On postbacks InitConnection has not run yet at this point, so the connection passed
            ' on is Nothing unless Connection was set from outside.
            Dim dataNavigator As New SqlDataNavigator()
            dataNavigator.ControlToNavigate = Me
            dataNavigator.Connection = _connection
            newCell.Controls.Add(dataNavigator)
            newRow.Cells.Add(newCell)
            tableData.Rows.Add(newRow)
        End If
        Dim objText As DataTextBox
        Dim objCheckbox As DataCheckBox
        Dim objValidate As CompareValidator
        Dim requiredvalidate As RequiredFieldValidator
        Dim dateValidator As CustomValidator
        Dim DataField As DataField
        ' One row for each writable column: the name cell, then the input cell. A type matching no
        ' case below, such as BigInt, still gets a row, but its input cell is empty.
        For Each DataField In _dataFields
            If DataField.DataFieldReadOnly = False Then
                newRow = New TableRow
                newCell = New TableCell
                newCell.ApplyStyle(_labelStyle)
                newCell.Controls.Add(New LiteralControl(DataField.DataFieldName))
                newRow.Cells.Add(newCell)
                newCell = New TableCell
                newCell.ApplyStyle(_fieldStyle)
                Select Case DataField.DataFieldType
                    Case SqlDbType.Char, SqlDbType.NChar, SqlDbType.NText, SqlDbType.NVarChar, SqlDbType.Text, SqlDbType.VarChar
                        objText = New DataTextBox
                        objText.ApplyStyle(_formStyle)
                        ' The ID is the column name, so the validators can refer to the input
                        ' through ControlToValidate.
                        objText.ID = DataField.DataFieldName
                        objText.DataField = DataField.DataFieldName
                        objText.DataType = DataField.DataFieldType
                        ' Width follows column size: a size of 30 gives a 30-column box limited to
                        ' 30 characters, 100 gives 50 columns limited to 100, and 150 or more
                        ' gives a 50 by 3 multiline box with no length limit.
                        If DataField.DataFieldSize < 50 Then
                            objText.Columns = DataField.DataFieldSize
                            objText.MaxLength = DataField.DataFieldSize
                            newCell.Controls.Add(objText)
                        ElseIf DataField.DataFieldSize < 150 Then
                            objText.Columns = 50
                            objText.MaxLength = DataField.DataFieldSize
                            newCell.Controls.Add(objText)
                        Else
                            objText.TextMode = TextBoxMode.MultiLine
                            objText.Columns = 50
                            objText.Rows = 3
                            objText.DataType = DataField.DataFieldType
                            newCell.Controls.Add(objText)
                        End If
                        ' Non-nullable columns get a required validator that shows "(Required)"
                        ' only when it fails.
                        If DataField.DataFieldAllowNull = False Then
                            requiredvalidate = New RequiredFieldValidator
                            requiredvalidate.ControlToValidate = DataField.DataFieldName
                            requiredvalidate.Text = "(Required)"
                            requiredvalidate.Display = ValidatorDisplay.Dynamic
                            newCell.Controls.Add(requiredvalidate)
                        End If

                    Case SqlDbType.DateTime
                        objText = New DataTextBox
                        objText.ID = DataField.DataFieldName
                        objText.DataType = DataField.DataFieldType
                        objText.DataField = DataField.DataFieldName

                        newCell.Controls.Add(objText)
                        If DataField.DataFieldAllowNull = False Then
                            requiredvalidate = New RequiredFieldValidator
                            requiredvalidate.ControlToValidate = DataField.DataFieldName
                            requiredvalidate.Text = "(Required)"
                            requiredvalidate.Display = ValidatorDisplay.Dynamic
                            newCell.Controls.Add(requiredvalidate)
                        End If

                        ' CustomValidator has no client function here, so the check runs only on
                        ' the server, and it does not run on empty input. An empty optional date
                        ' therefore passes and is saved as NULL.
                        dateValidator = New CustomValidator
                        dateValidator.ControlToValidate = DataField.DataFieldName
                        dateValidator.Text = "(Must be date/time)"
                        AddHandler dateValidator.ServerValidate, AddressOf validateDate
                        newCell.Controls.Add(dateValidator)
                    ' For these types ColumnSize is the storage size in bytes, so an int column
                    ' gives a 4-character box and a tinyint column gives a 1-character box.
                    Case SqlDbType.Int, SqlDbType.Money, SqlDbType.SmallInt, SqlDbType.TinyInt
                        objText = New DataTextBox
                        objText.ID = DataField.DataFieldName
                        objText.Columns = DataField.DataFieldSize
                        objText.DataField = DataField.DataFieldName
                        objText.DataType = DataField.DataFieldType
                        newCell.Controls.Add(objText)
                        If DataField.DataFieldAllowNull = False Then
                            requiredvalidate = New RequiredFieldValidator
                            requiredvalidate.ControlToValidate = DataField.DataFieldName
                            requiredvalidate.Text = "(Required)"
                            requiredvalidate.Display = ValidatorDisplay.Dynamic
                            newCell.Controls.Add(requiredvalidate)
                        End If
                        objValidate = New CompareValidator
                        objValidate.ControlToValidate = DataField.DataFieldName
                        ' DataTypeCheck only checks the format of non-empty text; a blank value
                        ' passes and is caught only by the required validator.
                        objValidate.Operator = ValidationCompareOperator.DataTypeCheck
                        Select Case DataField.DataFieldType
                            Case SqlDbType.Int, SqlDbType.SmallInt, SqlDbType.TinyInt
                                objValidate.Type = ValidationDataType.Integer
                                objValidate.Text = "(Must be integer)"
                            Case SqlDbType.Decimal
                                objValidate.Type = ValidationDataType.Currency
                                objValidate.Text = "(Must be numeric)"
                            Case SqlDbType.Money
                                objValidate.Type = ValidationDataType.Currency
                                objValidate.Text = "(Must be money amount)"
                        End Select
                        newCell.Controls.Add(objValidate)
                    ' Bit columns get a check box with no validator, after a line break, and the
                    ' check box carries no DataType.
                    Case SqlDbType.Bit
                        newCell.Controls.Add(New LiteralControl("<br>"))
                        objCheckbox = New DataCheckBox
                        objCheckbox.ID = DataField.DataFieldName
                        objCheckbox.DataField = DataField.DataFieldName
                        newCell.Controls.Add(objCheckbox)
                End Select
                newRow.Cells.Add(newCell)
                tableData.Rows.Add(newRow)

            End If
        Next
        ' The buttons sit in their own one-row table in the order Submit, Cancel, Add, Update.
        Dim tableButtons As New Table
        newRow = New TableRow
        If _showSubmit = True Then
            newCell = New TableCell
            Dim btnSubmit As New Button
            btnSubmit.ApplyStyle(_buttonStyle)
            btnSubmit.Text = "Submit"
            AddHandler btnSubmit.Click, AddressOf btnSubmit_Click
            newCell.Controls.Add(btnSubmit)
            newRow.Cells.Add(newCell)
        End If
        If _showCancel = True Then
            newCell = New TableCell
            Dim btnCancel As New Button
            btnCancel.ApplyStyle(_buttonStyle)
            btnCancel.Text = "Cancel"
            ' Lets Cancel post back even when the inputs fail validation.
            btnCancel.CausesValidation = False
            AddHandler btnCancel.Click, AddressOf btnCancel_Click
            newCell.Controls.Add(btnCancel)
            newRow.Cells.Add(newCell)
        End If
        If _showAdd = True Then
            newCell = New TableCell
            Dim btnAdd As New Button
            btnAdd.ApplyStyle(_buttonStyle)
            btnAdd.Text = _addText
            AddHandler btnAdd.Click, AddressOf btnAdd_Click
            newCell.Controls.Add(btnAdd)
            newRow.Cells.Add(newCell)
        End If
        If _showUpdate = True Then
            newCell = New TableCell
            Dim btnUpdate As New Button
            btnUpdate.ApplyStyle(_buttonStyle)
            btnUpdate.Text = "Update"
            AddHandler btnUpdate.Click, AddressOf btnUpdate_Click
            newCell.Controls.Add(btnUpdate)
            newRow.Cells.Add(newCell)
        End If
        tableButtons.Rows.Add(newRow)

        ' The button table goes into a last row spanning both columns, and the whole form is added
        ' as one child table.
        newRow = New TableRow
        newCell = New TableCell
        newCell.ColumnSpan = 2
        newCell.Controls.Add(tableButtons)
        newRow.Cells.Add(newCell)
        tableData.Rows.Add(newRow)
        Me.Controls.Add(tableData)
    End Sub
    ''' <summary>
    ''' IsDate parses with the server's current culture, so the date formats it accepts depend on
    ''' the culture the server runs under.
    ''' </summary>
    Public Sub validateDate(ByVal s As Object, ByVal e As ServerValidateEventArgs)
        If IsDate(e.Value) Then
            e.IsValid = True
        Else
            e.IsValid = False
        End If
    End Sub
    ''' <summary>
    ''' The record is loaded at PreRender on the first request only, so that view state keeps
    ''' what was loaded. Keys set up to the page's own PreRender are honoured. On postbacks the
    ''' inputs keep the posted values instead of being reloaded.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        ' The HttpContext check keeps design-time rendering from querying the database.
        If Not HttpContext.Current Is Nothing _
           AndAlso Not Page.IsPostBack _
           Then
            Refresh()
        End If
        MyBase.OnPreRender(e)
    End Sub
    ''' <summary>
    ''' The schema is queried only when view state has none, so later postbacks reuse the first
    ''' request's column list. Storing the list in view state requires DataField to be serializable.
    ''' </summary>
    Private Sub InitDataFieldsFromDB()
        _dataFields = CType(ViewState("DataFields"), ArrayList)
        If _dataFields Is Nothing Then
            _dataFields = New ArrayList
            Dim sql As String
            ' CommandText takes priority. The "where 1<>1" condition returns no rows, because only
            ' the column metadata is needed.
            If _commandText <> String.Empty Then
                sql = _commandText
            ElseIf TableName <> String.Empty Then
                sql = String.Format("select * from {0} where 1<>1", TableName)
            Else
                Throw New ArgumentException("You must provide either a TableName or CommandText!")
            End If
            InitConnection()
            Dim com As New SqlCommand(sql, _connection)
            ' SchemaOnly returns column information without running the query for data.
            Dim reader As SqlDataReader = com.ExecuteReader(CommandBehavior.SchemaOnly)
            Dim dtSchemaTable As DataTable = reader.GetSchemaTable()
            reader.Close()
            Dim drField As DataRow
            Dim dfNew As DataField
            For Each drField In dtSchemaTable.Rows
                dfNew = New DataField()
                dfNew.DataFieldName = CStr(drField("ColumnName"))
                ' ProviderType holds the SqlDbType value as an integer, which the cast maps onto
                ' the enum.
                dfNew.DataFieldType = CType(drField("ProviderType"), SqlDbType)
                dfNew.DataFieldSize = CInt(drField("ColumnSize"))
                ' Identity and computed columns report IsReadOnly, so RenderAutoForm gives them no
                ' input.
                dfNew.DataFieldReadOnly = CType(drField("IsReadOnly"), Boolean)
                dfNew.DataFieldAllowNull = CType(drField("AllowDBNull"), Boolean)
                _dataFields.Add(dfNew)
            Next
            ' Saved so that postbacks rebuild the same inputs without querying the database; a
            ' schema change is picked up only on a new first request.
            ViewState("DataFields") = _dataFields
        End If

    End Sub
    ''' <summary>
    ''' Looks for a connection in this order: an outside connection, then ConnectionString, then the
    ''' "connectionString" application setting. It throws ArgumentException when none is given.
    ''' </summary>
    Public Sub InitConnection()
        If _conOpened = False Then
            ' The flag is set before any Open call, so any later call does nothing even if Open
            ' threw this time.
            _conOpened = True
            If _connection Is Nothing Then
                _conInitialState = False
                If _connectionString = String.Empty Then
                    'No Connection String in control so check web.config
                    If System.Configuration.ConfigurationSettings.AppSettings("connectionString") <> String.Empty Then
                        ' Reads the application's appSettings entry named "connectionString"
                        ' through the older ConfigurationSettings API.
                        _connection = New SqlConnection()
                        _connection.ConnectionString = System.Configuration.ConfigurationSettings.AppSettings("connectionString")
                        _connection.Open()
                    Else
                        Throw New ArgumentException("No connection information supplied!")
                    End If
                Else
                    'Use connection string from control property
                    _connection = New SqlConnection()
                    _connection.ConnectionString = _connectionString
                    _connection.Open()
                End If
            Else
                'connection defined from outside control
                If _connection.State = ConnectionState.Closed Then
                    'initialstate is closed - we need to open it
                    _connection.Open()
                    _conInitialState = False
                Else
                    'initialstate is already open - leave alone
                    _conInitialState = True
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes a connection that InitConnection created or opened itself; a supplied connection that
    ''' was already open is left open for its owner.
    ''' </summary>
    Private Sub DisposeConnection()
        If _conOpened And _conInitialState = False _
           And Not _connection Is Nothing _
           Then
            _connection.Close()
        End If

    End Sub
    ''' <summary>
    ''' The connection therefore stays open from first use until the control is disposed.
    ''' </summary>
    Public Overrides Sub Dispose()
        DisposeConnection()
        MyBase.Dispose()
    End Sub
    ''' <summary>
    ''' Lets buttons declared inside the panel trigger Add, Update or Cancel through their
    ''' CommandName. A non-blank CommandArgument is treated as a URL and redirected to after the
    ''' action, unless Add or Update failed. Returning True stops further bubbling. The generated
    ''' buttons have no CommandName and use their Click handlers instead.
    ''' </summary>
    Protected Overrides Function OnBubbleEvent(ByVal source As Object, ByVal args As EventArgs) As Boolean
        Dim handled As Boolean = False
        ' Only command events are handled; any other bubbled event returns False and keeps
        ' bubbling.
        If TypeOf args Is CommandEventArgs Then
            Dim ev As CommandEventArgs = CType(args, CommandEventArgs)
            If ev.CommandName = "Add" Then
                Me.Context.Trace.Warn("Clicked Add!")
                btnAdd_Click(source, args)
                handled = True
                ' DataError starts as Nothing on each request, so Nothing here means Add did not
                ' fail during this request.
                If ev.CommandArgument.Trim() <> String.Empty AndAlso Me.Page.IsValid AndAlso _dataError Is Nothing Then
                    ' Response.Redirect ends the current response by default, so nothing after it
                    ' runs.
                    Me.Context.Response.Redirect(ev.CommandArgument)
                End If
            End If
            If ev.CommandName = "Update" Then
                btnUpdate_Click(source, args)
                handled = True
                If ev.CommandArgument.Trim() <> String.Empty AndAlso Me.Page.IsValid AndAlso _dataError Is Nothing Then
                    Me.Context.Response.Redirect(ev.CommandArgument)
                End If
            End If
            If ev.CommandName = "Cancel" Then
                btnCancel_Click(source, args)
                handled = True
                ' Cancel redirects without checking validity, matching its CausesValidation-free
                ' button.
                If ev.CommandArgument.Trim() <> String.Empty Then
                    Me.Context.Response.Redirect(ev.CommandArgument)
                End If
            End If
        End If
        Return handled
    End Function

End Class

Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Xunit

''' <summary>
''' The rules that the jobs rest on, called on SqlDataPanel and SqlDataForm directly.
''' </summary>
Public Class RuleTests

    Public Shared ReadOnly Containers As New TheoryData(Of Func(Of Object)) From {
        Function() New SqlDataPanel, Function() New SqlDataForm}

    ''' <summary>
    ''' Connection wins over ConnectionString: the string points at port 1 with a one-second
    ''' timeout, so if InitConnection used it instead, the call would fail fast rather than open the
    ''' given connection.
    ''' </summary>
    <Theory, MemberData(NameOf(Containers))>
    Public Sub InitConnection_TakesConnectionThenConnectionString_ElseThrows(ByVal make As Func(Of Object))
        Dim given As New SqlConnection(HostPage.ConnStr)
        Dim container = make()
        container.Connection = given
        container.ConnectionString = "Server=127.0.0.1,1;Connect Timeout=1"
        container.InitConnection()
        Assert.Same(given, container.Connection)
        Assert.Equal(ConnectionState.Open, given.State)
        ' Disposing the container closes the given connection here because InitConnection opened
        ' it.
        container.Dispose()
        Assert.Equal(ConnectionState.Closed, given.State)

        ' A connection that is already open before InitConnection must still be open after
        ' Dispose, so the container closes only what it opened itself.
        given.Open()
        container = make()
        container.Connection = given
        container.InitConnection()
        container.Dispose()
        Assert.Equal(ConnectionState.Open, given.State)
        given.Close()

        ' With only a connection string, the container builds its own SqlConnection and opens it.
        container = make()
        container.ConnectionString = HostPage.ConnStr
        container.InitConnection()
        Assert.Equal(ConnectionState.Open, CType(container.Connection, SqlConnection).State)
        container.Dispose()

        ' With neither a connection nor a string, InitConnection throws an ArgumentException with
        ' this exact message.
        Dim e = Assert.Throws(Of ArgumentException)(Sub() make().InitConnection())
        Assert.Equal("No connection information supplied!", e.Message)
    End Sub

    <Theory, MemberData(NameOf(Containers))>
    Public Sub Refresh_RefusesKeyFieldsAndValuesOfDifferentCounts(ByVal make As Func(Of Object))
        Dim container = make()
        container.TableName = "People"
        ' Two comma-separated key fields against one value give counts of 2 and 1, and Refresh
        ' must throw on that mismatch even though no connection was ever set.
        container.DataKeyField = "OrderId, LineNo"
        container.DataKeyValue = "10"
        Dim e = Assert.Throws(Of ArgumentException)(Sub() container.Refresh())
        Assert.Equal("DataKeyField and DataKeyValue have different number of values!", e.Message)
    End Sub

    <Theory, MemberData(NameOf(Containers))>
    Public Sub Clear_EmptiesTextBoxesAndUnchecksCheckBoxes_KeepingListSelections(ByVal make As Func(Of Object))
        Dim container = make()
        Dim inner As New Panel
        Dim text As New DataTextBox With {.Text = "Ann"}
        Dim check As New DataCheckBox With {.Checked = True}
        Dim list As New DataDropDownList
        list.Items.Add("Oslo")
        list.Items.Add("Rome")
        list.SelectedIndex = 1
        ' The text box nested in an inner Panel is still cleared, so Clear walks child controls,
        ' while this plain TextBox and the list selection are left as they were.
        Dim plain As New TextBox With {.Text = "kept"}
        inner.Controls.Add(text)
        container.Controls.Add(inner)
        container.Controls.Add(check)
        container.Controls.Add(list)
        container.Controls.Add(plain)
        container.Clear()
        Assert.Equal("", text.Text)
        Assert.False(check.Checked)
        Assert.Equal(1, list.SelectedIndex)
        Assert.Equal("kept", plain.Text)
    End Sub

    <Theory, MemberData(NameOf(Containers))>
    Public Sub ConvertBoolean_ReadsNullAsFalseAndParsesText(ByVal make As Func(Of Object))
        Dim container = make()
        ' Nothing and DBNull.Value both read as False, other values are parsed as Boolean text,
        ' and text such as "yes" raises a FormatException.
        Assert.False(container.convertBoolean(Nothing))
        Assert.False(container.convertBoolean(DBNull.Value))
        Assert.True(container.convertBoolean(True))
        Assert.False(container.convertBoolean("false"))
        Assert.Throws(Of FormatException)(Sub() container.convertBoolean("yes"))
    End Sub

    <Theory, MemberData(NameOf(Containers))>
    Public Sub ValidateDate_AcceptsOnlyDates(ByVal make As Func(Of Object))
        Dim container = make()
        ' Each case starts IsValid at the opposite of the expected result, so both assertions show
        ' that validateDate set the flag itself.
        Dim valid As New ServerValidateEventArgs("2001-02-03 10:30", False)
        container.validateDate(Nothing, valid)
        Assert.True(valid.IsValid)
        Dim invalid As New ServerValidateEventArgs("next Tuesday", True)
        container.validateDate(Nothing, invalid)
        Assert.False(invalid.IsValid)
    End Sub
End Class

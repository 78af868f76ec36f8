Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The library's jobs on a page served by the host (Pages/Control.aspx), for SqlDataPanel and
''' SqlDataForm alike, against the SQL Server stand-in; each test has a table of its own.
''' </summary>
Public Class PageTests

    ''' <summary>
    ''' Finds a row by Name. SingleOrDefault gives Nothing when there is no match, and the UNIQUE
    ''' Name column rules out more than one. Indexes follow the CREATE TABLE order: 0 Id, 1 Name, 2
    ''' Age, 3 Pay, 4 Born, 5 Active, 6 Notes, 7 City, 8 Color, 9 Size.
    ''' </summary>
    Private Shared Function Row(ByVal table As String, ByVal name As String) As Object()
        Return HostPage.Query(String.Format("select * from {0} where Name = @p0", table), name).SingleOrDefault()
    End Function

    <Theory, InlineData("panel"), InlineData("form")>
    Public Sub AddRecordMode_BuildsTheFormFromTheSchema_ValidatesAndInsertsThenClears(ByVal control As String)
        Dim table = HostPage.NewTable()
        Dim page = HostPage.Open(String.Format("control={0}&table={1}&mode=AddRecord", control, table))
        ' The text input's size and maxlength come from the nvarchar(20) column, while the
        ' identity column Id gets no row at all.
        Assert.Contains("<td>Name</td><td><input type=""text"" size=""20"" maxlength=""20""", page.Html)
        Assert.DoesNotContain("<td>Id</td>", page.Html)
        Assert.Contains("type=""checkbox"" name=""" & page.Name("Active"), page.Html)
        Assert.Contains("<textarea cols=""50"" rows=""3"" name=""" & page.Name("Notes"), page.Html)

        ' Each bad value must produce its own message, and nothing may be inserted.
        Dim refused = page.Click("Add Record", "Name", "", "Age", "x", "Pay", "y", "Born", "z")
        Assert.Contains("(Required)", refused.Html)
        Assert.Contains("(Must be integer)", refused.Html)
        Assert.Contains("(Must be money amount)", refused.Html)
        Assert.Contains("(Must be date/time)", refused.Html)
        Assert.Empty(HostPage.Query("select * from " & table))
        ' Age is posted as the blank value loaded with the page and is nullable, so only Rank and
        ' Level each report "(Must be integer)", making exactly two.
        Dim notNumbers = page.Click("Add Record", "Name", "Ann", "Born", "2001-02-03", "Rank", "x", "Level", "y")
        Assert.Equal(2, Regex.Matches(notNumbers.Html, ">\(Must be integer\)<").Count)
        Assert.Empty(HostPage.Query("select * from " & table))

        ' The blank Age is stored as NULL because the column allows nulls, and Pay 12.5 goes into
        ' the money column.
        Dim added = page.Click("Add Record", "Name", "Ann", "Age", "", "Pay", "12.5", "Born", "2001-02-03", "Active", "on", "Notes", "Likes tea")
        Dim stored = Row(table, "Ann")
        Assert.IsType(Of DBNull)(stored(2))
        Assert.Equal(12.5D, CDec(stored(3)))
        Assert.Equal(New DateTime(2001, 2, 3), CDate(stored(4)))
        Assert.True(CBool(stored(5)))
        Assert.Equal("Likes tea", CStr(stored(6)))
        ' After a successful add the form is cleared: Name is empty and Active is unchecked, so it
        ' is absent from Fields.
        Assert.Equal("", added.Value("Name"))
        Assert.Null(added.Value("Active"))
        ' The click is sent from the cleared page, and the blank Born is stored as NULL.
        added.Click("Add Record", "Name", "Bea", "Born", "")
        Assert.IsType(Of DBNull)(Row(table, "Bea")(4))
    End Sub

    <Theory, InlineData("panel"), InlineData("form")>
    Public Sub AddRecordMode_ShowsADatabaseErrorInTheMessageLabelAndKeepsTheInput(ByVal control As String)
        Dim table = HostPage.NewTable("Ann")
        ' Inserting Ann a second time breaks the UNIQUE Name column. The message must appear in a
        ' red span, the typed Name must be kept, and the table must still hold one row.
        Dim page = HostPage.Open(String.Format("control={0}&table={1}&mode=AddRecord", control, table)).Click("Add Record", "Name", "Ann", "Born", "2001-02-03")
        Assert.Matches("<span style=""[^""]*color:Red;[^""]*"">[^<]*UNIQUE constraint failed", page.Html)
        Assert.Equal("Ann", page.Value("Name"))
        Assert.Single(HostPage.Query("select * from " & table))
    End Sub

    <Theory, InlineData("panel"), InlineData("form")>
    Public Sub UpdateRecordMode_LoadsTheRecord_UpdateWritesIt_ErrorsAndCancelReload(ByVal control As String)
        Dim table = HostPage.NewTable("Ann", "Bob")
        ' key=1 is Ann's Id, given the insertion order in NewTable.
        Dim page = HostPage.Open(String.Format("control={0}&table={1}&mode=UpdateRecord&key=1", control, table))
        Assert.Equal("Ann", page.Value("Name"))
        Assert.Equal("40", page.Value("Age"))
        Assert.DoesNotContain("Add Record", page.Html)

        ' The blank Born and Level are both written as NULL.
        page = page.Click("Update", "Name", "Anna", "Age", "41", "Born", "", "Level", "")
        Assert.Equal(41, CInt(Row(table, "Anna")(2)))
        Assert.IsType(Of DBNull)(Row(table, "Anna")(4))

        ' This page already shows "Anna", and typing Bob collides with Bob's row, so the update
        ' fails and the typed value stays.
        Dim failed = page.Click("Update", "Name", "Bob")
        Assert.Contains("UNIQUE constraint failed", failed.Html)
        Assert.Equal("Anna", failed.Value("Name"))

        ' Cancel throws away the typed "Zed", reloads the stored name and raises the Cancel event.
        Dim cancelled = page.Click("Cancel", "Name", "Zed")
        Assert.Equal("Anna", cancelled.Value("Name"))
        Assert.Contains("Cancel", cancelled.Events)

        ' The key values are matched to the key fields by position: Id gets 2 and Name gets " Bob"
        ' (%20 decodes to a space), and the test expects that leading space not to stop the match.
        Dim composite = HostPage.Open(String.Format("control={0}&table={1}&mode=UpdateRecord&keyfield=Id,Name&key=2,%20Bob", control, table))
        Assert.Equal("Bob", composite.Value("Name"))
        composite.Click("Update", "Age", "52")
        Assert.Equal(52, CInt(Row(table, "Bob")(2)))
    End Sub

    <Theory, InlineData("panel"), InlineData("form")>
    Public Sub UpdateTableMode_AddsANavigatorThatMovesBetweenRecords(ByVal control As String)
        Dim table = HostPage.NewTable("Ann", "Bob")
        ' There is no key here. UpdateTable mode supplies its own navigator, which starts on the
        ' first of the two rows.
        Dim page = HostPage.Open(String.Format("control={0}&table={1}&mode=UpdateTable", control, table))
        Assert.Contains("Record 1 of 2", page.Html)
        Assert.Equal("Ann", page.Value("Name"))
        ' ">" is the text of the navigator's next-record button.
        page = page.Click(">")
        Assert.Contains("Record 2 of 2", page.Html)
        Assert.Equal("Bob", page.Value("Name"))
        ' The update is written to the record the navigator is on, which is Bob.
        page.Click("Update", "Age", "50")
        Assert.Equal(50, CInt(Row(table, "Bob")(2)))
    End Sub

    <Theory, InlineData("panel"), InlineData("form")>
    Public Sub DeclaredControls_RefreshFillsThem_TheButtonsAddUpdateAndCancel(ByVal control As String)
        Dim table = HostPage.NewTable("Ann")
        ' Fills every declared column of row 1, so each declared control has a stored value to
        ' display.
        HostPage.Query(String.Format("update {0} set Active = 1, Notes = 'Likes tea', City = 'Rome', Color = 'Blue', Size = 'M', Shape = 'Square' where Id = 1", table))
        Dim page = HostPage.Open(String.Format("control={0}&table={1}&mode=Custom&declared=1&key=1", control, table))
        Assert.Equal("Ann", page.Value("Name"))
        ' The label's id may or may not carry the container's prefix, depending on which control
        ' is used.
        Assert.Matches("<span id=""(Data_)?IdLabel"">1</span>", page.Html)
        Assert.Equal("40", page.Value("Age"))
        Assert.Equal("on", page.Value("Active"))
        Assert.Equal("Rome", page.Value("City"))
        Assert.Equal("Blue", page.Value("Color"))
        ' Check box list items post under indexed names, and "M" is item 1.
        Assert.Equal("M", page.Value("Size$1"))
        Assert.Equal("Square", page.Value("Shape"))

        ' Active posted as Nothing is unchecked and stored as False, and the blank Age becomes
        ' NULL.
        page = page.Click("Update", "Name", "Anna", "Age", "", "Active", Nothing, "City", "Oslo", "Color", "Red",
                          "Size$1", "M", "Shape", "Square", "Vip", "Vip")
        ' Notes keeps its stored text because it sits in a DerivedTextBox. Born keeps its NewTable
        ' value, and Pay, Rank and Level, never set, stay NULL.
        Assert.Equal(New Object() {1, "Anna", DBNull.Value, DBNull.Value, New DateTime(2000, 1, 1), False, "Likes tea", "Oslo", "Red", "M", "Square", True, DBNull.Value, DBNull.Value},
                     Row(table, "Anna"))
        Assert.Matches("<span id=""(Data_)?IdLabel"">1</span>", page.Html)

        ' Only item 0 ("S") is checked, so Size is stored as "S". The form is cleared after the
        ' add.
        page = page.Click("Add", "Name", "Cid", "Size$0", "S", "Size$1", Nothing, "Shape", "Round")
        Assert.Equal("S", CStr(Row(table, "Cid")(9)))
        Assert.Equal("", page.Value("Name"))
        ' With nothing selected, Color and Size (columns 8 and 9) are stored as empty strings
        ' rather than NULL.
        page.Click("Add", "Name", "Dan", "Color", Nothing, "Size$0", Nothing, "Size$1", Nothing)
        Assert.Equal(New Object() {"", ""}, Row(table, "Dan").Skip(8).Take(2).ToArray())

        ' Cancel reloads record 1, which is now named Anna.
        page = page.Click("Cancel")
        Assert.Equal("Anna", page.Value("Name"))
    End Sub

    <Theory, InlineData("panel"), InlineData("form")>
    Public Sub DeclaredButtons_RedirectToTheirCommandArgumentAfterTheAction(ByVal control As String)
        Dim table = HostPage.NewTable("Ann", "Bob")
        Dim page = HostPage.Open(String.Format("control={0}&table={1}&mode=Custom&declared=1&key=1&redirect=Done.aspx", control, table))
        ' Renaming Ann to Bob fails on UNIQUE, so there is no redirect: the response is a plain
        ' 200 and Ann's row is untouched.
        Dim failed = page.Click("Update", "Name", "Bob", "Color", "Red", "Size$0", "S", "Shape", "Round")
        Assert.Equal(Net.HttpStatusCode.OK, failed.Response.StatusCode)
        Assert.NotNull(Row(table, "Ann"))
        ' A successful update answers 302, with Location set to the buttons' CommandArgument.
        Dim redirected = page.Click("Update", "Name", "Anna", "Color", "Red", "Size$0", "S", "Shape", "Round")
        Assert.Equal(Net.HttpStatusCode.Found, redirected.Response.StatusCode)
        Assert.EndsWith("Done.aspx", redirected.Response.Headers.Location.ToString())
        Assert.NotNull(Row(table, "Anna"))
    End Sub

    <Theory, InlineData("panel"), InlineData("form")>
    Public Sub ShowSubmit_AddsASubmitButtonThatRaisesSubmit(ByVal control As String)
        Dim table = HostPage.NewTable()
        Dim page = HostPage.Open(String.Format("control={0}&table={1}&mode=AddRecord&submit=1", control, table))
        ' Submit raises only its event; no row is inserted.
        Assert.Equal("Submit ", page.Click("Submit", "Name", "Ann").Events)
        Assert.Empty(HostPage.Query("select * from " & table))
    End Sub

    <Fact>
    Public Sub Navigator_MovesFirstPreviousNextLast_WithBofAndEofAtTheEnds()
        Dim table = HostPage.NewTable("Ann", "Bob", "Cid")
        ' With no key given, the declared panel under a navigator starts on the first of three
        ' rows.
        Dim page = HostPage.Open(String.Format("control=panel&table={0}&mode=Custom&declared=1&navigator=1", table))
        Assert.Contains("Record 1 of 3", page.Html)
        Assert.Equal("Ann", page.Value("Name"))
        ' Pressing "<" on the first record raises a move with BOF True and stays on record 1.
        page = page.Click("<")
        Assert.Equal("BOF=True EOF=False ", page.Events)
        Assert.Contains("Record 1 of 3", page.Html)
        page = page.Click(">")
        Assert.Equal("Bob", page.Value("Name"))
        ' ">>" jumps to the last record.
        page = page.Click(">>")
        Assert.Equal("Cid", page.Value("Name"))
        Assert.Contains("Record 3 of 3", page.Html)
        ' Pressing ">" on the last record sets EOF True and stays on Cid.
        page = page.Click(">")
        Assert.Equal("BOF=False EOF=True ", page.Events)
        Assert.Equal("Cid", page.Value("Name"))
        page = page.Click("<<")
        Assert.Equal("Ann", page.Value("Name"))
        Assert.Contains("Record 1 of 3", page.Html)
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub Navigator_OverAnEmptyTableOrABlankTableName_ShowsThePageAndStays(ByVal named As Boolean)
        ' With no rows, or with no table name at all, the navigator shows "Record 1 of 0", and the
        ' first and last moves set neither BOF nor EOF.
        Dim page = HostPage.Open(String.Format("control=panel&table={0}&mode=Custom&declared=1&navigator=1", If(named, HostPage.NewTable(), "")))
        Assert.Contains("Record 1 of 0", page.Html)
        Assert.Equal("BOF=False EOF=False ", page.Click(">>").Events)
        Assert.Equal("BOF=False EOF=False ", page.Click("<<").Events)
    End Sub
End Class

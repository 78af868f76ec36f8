Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' A page of the test application (/lib on the host that README's test command starts), read and
''' posted back as a browser does: hidden, text, checked and selected fields, and one button.
''' Also the SQL Server stand-in, for setting up and reading back the tables the pages use.
''' </summary>
Friend Class HostPage
    ''' <summary>
    ''' Each Query call opens its own connection with this string and disposes it when done.
    ''' </summary>
    Friend Const ConnStr As String = "Server=127.0.0.1,1433;Database=Library;User ID=sa;Password=stand-in"
    ''' <summary>
    ''' One client is shared by every page. Redirects are not followed, so a test can inspect the
    ''' 302 status and the Location header itself.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})

    Public Url As String
    Public Html As String
    Public Response As HttpResponseMessage
    ''' <summary>
    ''' Holds what a browser would post, as field name to value. Unchecked boxes and radios are left
    ''' out, and so are selects with no selected option.
    ''' </summary>
    Public ReadOnly Fields As New Dictionary(Of String, String)
    ''' <summary>
    ''' Maps a button's visible text (its value attribute) to its field name, so Click can press a
    ''' button by its label. When two buttons share a text, the later one wins.
    ''' </summary>
    Private ReadOnly _buttons As New Dictionary(Of String, String)
    ''' <summary>
    ''' Every field name in the order found: inputs first, then textareas, then selects. Name
    ''' searches this list.
    ''' </summary>
    Private ReadOnly _names As New List(Of String)

    ''' <summary>
    ''' Issues a GET and blocks on .Result until the response arrives.
    ''' </summary>
    Public Shared Function Open(ByVal query As String) As HostPage
        Dim url = "http://127.0.0.1:8080/lib/Control.aspx?" & query
        Return New HostPage(url, Client.GetAsync(url).Result)
    End Function

    Private Sub New(ByVal url As String, ByVal response As HttpResponseMessage)
        Me.Url = url
        Me.Response = response
        Html = response.Content.ReadAsStringAsync().Result
        ' Double-quoted attribute values are matched as whole runs, so a ">" inside a value such
        ' as value="a>b" does not end the tag.
        For Each input As Match In Regex.Matches(Html, "<input ((?:[^>""]|""[^""]*"")*)>")
            Dim a = Attributes(input.Groups(1).Value)
            ' Every input must carry a name attribute, or this lookup throws KeyNotFoundException.
            _names.Add(a("name"))
            Select Case a("type")
                Case "submit"
                    ' Buttons are kept out of Fields. Click adds only the pressed one, as a
                    ' browser sends only the button that was clicked.
                    _buttons(a("value")) = a("name")
                Case "checkbox", "radio"
                    ' A checked box with no value attribute posts "on". Unchecked ones are not
                    ' added at all.
                    If a.ContainsKey("checked") Then Fields(a("name")) = If(a.ContainsKey("value"), a("value"), "on")
                Case Else
                    ' Text and hidden inputs post their value, or an empty string when there is
                    ' none.
                    Fields(a("name")) = If(a.ContainsKey("value"), a("value"), "")
            End Select
        Next
        For Each area As Match In Regex.Matches(Html, "<textarea [^>]*name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
            _names.Add(area.Groups(1).Value)
            ' The content is HTML-decoded and trimmed of any surrounding whitespace.
            Fields(area.Groups(1).Value) = WebUtility.HtmlDecode(area.Groups(2).Value).Trim()
        Next
        For Each list As Match In Regex.Matches(Html, "<select [^>]*name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            _names.Add(list.Groups(1).Value)
            ' This takes the first option written as selected="selected" followed by value, so it
            ' relies on that attribute order; a select with no match stays out of Fields.
            Dim selected = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            If selected.Success Then Fields(list.Groups(1).Value) = selected.Groups(1).Value
        Next
    End Sub

    Private Shared Function Attributes(ByVal text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        ' Only name="value" pairs match, so a bare attribute is missed; checked is seen only when
        ' it is written as checked="checked".
        For Each a As Match In Regex.Matches(text, "(\w+)=""([^""]*)""")
            result(a.Groups(1).Value) = WebUtility.HtmlDecode(a.Groups(2).Value)
        Next
        Return result
    End Function

    ''' <summary>The full name of the field whose name ends with $id (or is id).</summary>
    Public Function Name(ByVal id As String) As String
        ' First throws InvalidOperationException if no name matches. Matching on "$" plus id finds
        ' a prefixed name ending in "$Name" for "Name", and list items such as one ending in
        ' "$Size$1".
        Return _names.First(Function(n) n = id OrElse n.EndsWith("$" & id))
    End Function

    Public Function Value(ByVal id As String) As String
        Dim result As String = Nothing
        ' Returns Nothing when the field is absent from Fields, for example for an unchecked box.
        Fields.TryGetValue(Name(id), result)
        Return result
    End Function

    ''' <summary>Posts the page back with the button whose text is given; typed holds id, value pairs (Nothing unchecks).</summary>
    Public Function Click(ByVal button As String, ByVal ParamArray typed() As String) As HostPage
        ' Works on a copy, so this page's Fields stay as loaded and the same page can be clicked
        ' again with different input.
        Dim form As New Dictionary(Of String, String)(Fields)
        ' Throws KeyNotFoundException if no button has this text.
        form(_buttons(button)) = button
        ' typed is read in pairs, and an odd count throws on typed(i + 1). For example, ("Name",
        ' "Ann", "Active", Nothing) sets Name and removes Active.
        For i = 0 To typed.Length - 1 Step 2
            If typed(i + 1) Is Nothing Then form.Remove(Name(typed(i))) Else form(Name(typed(i))) = typed(i + 1)
        Next
        ' Posts back to the same URL, query string included, so the page is rebuilt with the same
        ' settings.
        Return New HostPage(Url, Client.PostAsync(Url, New FormUrlEncodedContent(form)).Result)
    End Function

    Public ReadOnly Property Events As String
        Get
            ' The non-greedy match stops at the first closing span. The result is an empty string
            ' when the label is missing or empty.
            Return Regex.Match(Html, "<span id=""Events"">(.*?)</span>").Groups(1).Value
        End Get
    End Property

    ''' <summary>A new table of its own for one test, with the given rows (Name, Age, Born).</summary>
    Public Shared Function NewTable(ByVal ParamArray names() As String) As String
        ' Eight hex characters of a new GUID give each test a table name of its own.
        Dim table = "People" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' Id is an identity starting at 1, so the first inserted row gets key 1. Name is UNIQUE,
        ' so inserting a repeated name fails.
        Query(String.Format("CREATE TABLE {0} (Id int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(20) NOT NULL UNIQUE, " &
                            "Age int, Pay money, Born datetime, Active bit, Notes ntext, City nvarchar(10), " &
                            "Color nvarchar(10), Size nvarchar(5), Shape nvarchar(10), Vip bit, Rank smallint, Level tinyint)", table))
        For Each person In names
            ' Every row gets Age 40 and the same Born value. Ids follow argument order, so
            ' NewTable("Ann", "Bob") gives Ann 1 and Bob 2.
            Query(String.Format("insert into {0} (Name, Age, Born) values (@p0, 40, '2000-01-01')", table), person)
        Next
        Return table
    End Function

    Public Shared Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Object())
        Using db As New SqlConnection(ConnStr)
            Dim command As New SqlCommand(sql, db)
            For i = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            db.Open()
            Dim rows As New List(Of Object())
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' A VB array declaration takes the upper index, so FieldCount - 1 gives
                    ' FieldCount slots for GetValues.
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
            Return rows
        End Using
    End Function
End Class

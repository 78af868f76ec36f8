/*
 * Drives the DataForm page over HTTP and checks it against the Employees table, read directly
 * through SqlClient. Parse keeps each response's non-submit inputs. Post sends them all back with
 * one button name and any typed boxes. Each test then compares the returned boxes and "Record N of
 * M" text, or the table rows that Query returns. All tests share the page's database, so ids and
 * counts are whatever the table holds at the time of the call.
 */
namespace DataFormWApp.Tests {
  using System;
  using System.Collections.Generic;
  using System.Data.SqlClient;
  using System.IO;
  using System.Linq;
  using System.Net;
  using System.Net.Http;
  using System.Text.RegularExpressions;
  using System.Xml.Linq;
  using Xunit;

  /// <summary>
  /// The DataForm page's jobs through the running host (README's test command starts it), posted
  /// as a browser does: every hidden and text field sent back, and the clicked button's name.
  /// </summary>
  public class DataFormPageTests {
    const string Url = "http://127.0.0.1:8080/DataForm.aspx";
    static readonly HttpClient Client = new HttpClient();
    /// <summary>
    /// Read from the single add element keyed ConnStr in src/Web.config, four folders above the
    /// test binaries, so the tests query the database the page is configured with; Single throws if
    /// that key is missing or repeated.
    /// </summary>
    static readonly string ConnStr = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/Web.config"))
      .Descendants("add").Single(a => (string)a.Attribute("key") == "ConnStr").Attribute("value").Value;

    sealed class Page {
      public string Html;
      public Dictionary<string, string> Fields = new Dictionary<string, string>();
      public string Box(string id) => Fields["SqlDataPanel1$" + id];
      public string Navigator => Regex.Match(Html, @"Record \d+ of \d+").Value;
    }

    static Page Parse(string html) {
      var page = new Page { Html = html };
      // Submit inputs are skipped so Post sends only the clicked button. Every other input needs
      // type and name in double quotes, or the lookup throws. One without a value is kept as
      // empty.
      foreach (Match input in Regex.Matches(html, "<input ([^>]*)>")) {
        var attributes = Regex.Matches(input.Groups[1].Value, "(\\w+)=\"([^\"]*)\"").Cast<Match>()
          .ToDictionary(a => a.Groups[1].Value, a => WebUtility.HtmlDecode(a.Groups[2].Value));
        if (attributes["type"] != "submit") page.Fields[attributes["name"]] = attributes.TryGetValue("value", out var v) ? v : "";
      }
      return page;
    }

    static Page Get() => Parse(Client.GetStringAsync(Url).Result);

    static Page Post(Page page, string button, params string[] typed) {
      // Only the button's name tells the page which was clicked; "x" is arbitrary. Typed pairs
      // alternate id and value, so ("LastName_Txt", "Nowak") overwrites SqlDataPanel1$LastName_Txt
      // with Nowak.
      var form = new Dictionary<string, string>(page.Fields) { [button] = "x" };
      for (int i = 0; i < typed.Length; i += 2) form["SqlDataPanel1$" + typed[i]] = typed[i + 1];
      HttpResponseMessage response = Client.PostAsync(Url, new FormUrlEncodedContent(form)).Result;
      Assert.Equal(HttpStatusCode.OK, response.StatusCode);
      return Parse(response.Content.ReadAsStringAsync().Result);
    }

    static List<object[]> Query(string sql, params object[] values) {
      using (var db = new SqlConnection(ConnStr)) {
        var command = new SqlCommand(sql, db);
        // Values bind in order as @p0, @p1 and so on, matching the names used in the SQL strings
        // of the tests.
        for (int i = 0; i < values.Length; i++) command.Parameters.AddWithValue("@p" + i, values[i]);
        db.Open();
        var rows = new List<object[]>();
        using (SqlDataReader reader = command.ExecuteReader())
          while (reader.Read()) { var row = new object[reader.FieldCount]; reader.GetValues(row); rows.Add(row); }
        return rows;
      }
    }

    static string[] Ids() => Query("select EmployeeID from Employees order by EmployeeID").Select(r => r[0].ToString()).ToArray();

    /// <summary>
    /// The new id is taken as the largest EmployeeID after the insert, which holds while ids are
    /// handed out in rising order.
    /// </summary>
    static string Insert(string lastName) =>
      Query("insert into Employees (LastName, FirstName) values (@p0, 'Test'); select max(EmployeeID) from Employees", lastName)[0][0].ToString();

    [Fact]
    public void Open_ShowsTheFirstEmployeeAndTheRecordCount() {
      string[] ids = Ids();
      object[] first = Query("select EmployeeID, LastName, FirstName, City from Employees where EmployeeID = @p0", int.Parse(ids[0]))[0];
      Page page = Get();
      Assert.Equal(first[0].ToString(), page.Box("EmpID_Txt"));
      Assert.Equal(first[1], page.Box("LastName_Txt"));
      Assert.Equal(first[2], page.Box("FirstName_Txt"));
      Assert.Equal(first[3], page.Box("City_Txt"));
      Assert.Equal($"Record 1 of {ids.Length}", page.Navigator);
    }

    [Fact]
    public void Navigate_MovesBetweenRecordsAndStaysAtTheFirst() {
      string[] ids = Ids();
      // Pressing < on the first record leaves the page at record 1.
      Page page = Post(Get(), "SqlDataNavigator1$ctl02"); // <
      Assert.Equal(ids[0], page.Box("EmpID_Txt"));
      Assert.Equal($"Record 1 of {ids.Length}", page.Navigator);
      page = Post(page, "SqlDataNavigator1$ctl03"); // >
      Assert.Equal(ids[1], page.Box("EmpID_Txt"));
      Assert.Equal($"Record 2 of {ids.Length}", page.Navigator);
      page = Post(page, "SqlDataNavigator1$ctl04"); // >>
      Assert.Equal(ids.Last(), page.Box("EmpID_Txt"));
      Assert.Equal(Query("select LastName from Employees where EmployeeID = @p0", int.Parse(ids.Last()))[0][0], page.Box("LastName_Txt"));
      page = Post(page, "SqlDataNavigator1$ctl01"); // <<
      Assert.Equal(ids[0], page.Box("EmpID_Txt"));
    }

    [Fact]
    public void Add_InsertsTheTypedValuesUnderANewDatabaseMadeId() {
      string[] before = Ids();
      Post(Get(), "DataAddButton1", "LastName_Txt", "Kowalski", "FirstName_Txt", "Ewa", "Title_Txt", "Buyer",
        "City_Txt", "Gdansk", "Cntry_Txt", "Poland", "HomePhone_Txt", "555-0101", "Notes_Txt", "O'Brien's note");
      // Single demands exactly one row above the last id seen before the post. Skip(1) drops its
      // EmployeeID and compares the remaining columns in table order. The apostrophes check that
      // the note is stored as typed.
      object[] row = Query("select * from Employees where EmployeeID > @p0", int.Parse(before.Last())).Single();
      Assert.Equal(new object[] { "Kowalski", "Ewa", "Buyer", "Gdansk", "Poland", "555-0101", "O'Brien's note" }, row.Skip(1));
    }

    [Fact]
    public void Update_WritesTheTypedValuesToTheRowWhoseIdIsInTheIdBox() {
      string id = Insert("Before");
      // A fresh page shows the first record, so this proves the update goes to the id typed in the
      // box, not to the displayed row.
      Post(Get(), "DataUpdateButton1", "EmpID_Txt", id, "LastName_Txt", "Nowak", "FirstName_Txt", "Jan", "City_Txt", "Krakow");
      object[] row = Query("select LastName, FirstName, City from Employees where EmployeeID = @p0", int.Parse(id)).Single();
      Assert.Equal(new object[] { "Nowak", "Jan", "Krakow" }, row);
    }

    [Fact]
    public void Delete_RemovesTheRowWhoseIdIsInTheIdBox() {
      string id = Insert("ToDelete");
      // The first id must survive, showing that only the row named in the id box is removed.
      string other = Ids()[0];
      Post(Get(), "Delete_Btn", "EmpID_Txt", id);
      Assert.DoesNotContain(id, Ids());
      Assert.Contains(other, Ids());
    }
  }
}

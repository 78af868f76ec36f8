/*
 * An ASP.NET page for adding, updating and deleting rows in an Employees table through Priromex
 * data controls. On every load, Page_Load builds one SqlConnection from the "ConnStr" app setting
 * and gives it to both SqlDataPanel1 and SqlDataNavigator1, and it tells the navigator which panel
 * it browses. The setters of the add, update and delete button properties attach the page's Click
 * handlers to whichever control is assigned. Each handler opens its own connection from the same
 * setting and runs one parameterized statement built from the text boxes. It then closes that
 * connection in a finally block.
 */
namespace DataFormWApp {
  using System;
  using System.Data.SqlClient;
  using System.Web;
  using System.Web.UI.WebControls;
  using System.Web.UI.HtmlControls;
  using Priromex;

	/// <summary>
	/// Summary description for DataForm.
	/// </summary>
	public class DataForm : System.Web.UI.Page {
    /// <summary>
    /// Backing fields for the controls exposed by the protected virtual properties below; the
    /// handlers read their Text through those properties, not through these fields.
    /// </summary>
    private Priromex.DataTextBox _Title_Txt;
    private Priromex.DataTextBox _City_Txt;
    private Priromex.DataTextBox _Cntry_Txt;
    private Priromex.DataTextBox _HomePhone_Txt;
    private Priromex.DataTextBox _Notes_Txt;
    private Priromex.DataCancelButton _Delete_Btn;
    private Priromex.SqlDataPanel _SqlDataPanel1;
    private Priromex.SqlDataNavigator _SqlDataNavigator1;
    private Priromex.DataAddButton _DataAddButton1;
    private Priromex.DataTextBox _LastName_Txt;
    private Priromex.DataCancelButton _DataCancelButton1;
    private Priromex.DataUpdateButton _DataUpdateButton1;
    private Priromex.DataTextBox _EmpID_Txt;
    private Priromex.DataTextBox _FirstName_Txt;
    private object designerPlaceholderDeclaration;

    /// <summary>
    /// Hooks Init and Load in the constructor, so Page_Init and Page_Load run on every request for
    /// this page, postbacks included.
    /// </summary>
    public DataForm() {
      this.Init += new System.EventHandler(this.Page_Init);
      this.Load += new System.EventHandler(this.Page_Load);
    }

    /// <summary>
    /// Has an empty body, so calling it from Page_Init sets nothing up; all wiring happens in
    /// Page_Load and in the property setters.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent() {

    }
		/// <summary>
		/// Runs in the Init stage, before Page_Load, and only forwards to InitializeComponent.
		/// </summary>
		private void Page_Init(object sender, System.EventArgs e) {
      InitializeComponent();
    }
    
    /// <summary>
		/// Handles page load
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e) {
      // The SqlNavigator needs the SqlPanel control and the ConnectionString to create its queries.
      SqlDataNavigator1.ControlToNavigate   = SqlDataPanel1;                   // Tell the SqlNavigator the SqlPanel to browse. 
      SqlDataPanel1.Connection   = new SqlConnection(System.Configuration.ConfigurationSettings.AppSettings["ConnStr"]);  // Set the connection string for the SqlPanel control.
      // Must follow the previous line, because it reads the connection just assigned to the panel;
      // both controls then hold the same SqlConnection object, which is not opened here.
      SqlDataNavigator1.Connection      = SqlDataPanel1.Connection;            // Set the connection string for the SqlNavigator control.
    }

    /// <summary>
    /// Plain get/set around the backing field; most properties below follow this pattern, and only
    /// the three button properties add handler wiring in their setters.
    /// </summary>
    protected virtual Priromex.SqlDataPanel SqlDataPanel1 {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _SqlDataPanel1;
      }
      // The Synchronized attribute makes each call to this setter take a lock on the page
      // instance, so two setter calls on one page never run at the same time.
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _SqlDataPanel1 = value;
      }
    }

    protected virtual Priromex.SqlDataNavigator SqlDataNavigator1 {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _SqlDataNavigator1;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _SqlDataNavigator1 = value;
      }
    }

    /// <summary>
    /// Assigning this property also moves the DataAddButton1_Click handler onto the new control, so
    /// the insert runs for whichever button is assigned.
    /// </summary>
    protected virtual Priromex.DataAddButton DataAddButton1 {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _DataAddButton1;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        // Detaches the handler from the old button first, so swapping controls leaves no stale
        // subscription and assigning the same button twice still leaves exactly one handler.
        if (_DataAddButton1 != null) {
          _DataAddButton1.Click -= new System.EventHandler(this.DataAddButton1_Click);
        }
        _DataAddButton1 = value;
        // Attaches only to a non-null value; assigning null leaves no control wired to the insert.
        if (_DataAddButton1 != null) {
          _DataAddButton1.Click += new System.EventHandler(this.DataAddButton1_Click);
        }
      }
    }

    protected virtual Priromex.DataCancelButton DataCancelButton1 {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _DataCancelButton1;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _DataCancelButton1 = value;
      }
    }

    /// <summary>
    /// Same wiring pattern as DataAddButton1, but it attaches DataUpdateButton1_Click.
    /// </summary>
    protected virtual Priromex.DataUpdateButton DataUpdateButton1 {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _DataUpdateButton1;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        if (_DataUpdateButton1 != null) {
          _DataUpdateButton1.Click -= new System.EventHandler(this.DataUpdateButton1_Click);
        }
        _DataUpdateButton1 = value;
        if (_DataUpdateButton1 != null) {
          _DataUpdateButton1.Click += new System.EventHandler(this.DataUpdateButton1_Click);
        }
      }
    }

    protected virtual Priromex.DataTextBox EmpID_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _EmpID_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _EmpID_Txt = value;
      }
    }

    protected virtual Priromex.DataTextBox FirstName_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _FirstName_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _FirstName_Txt = value;
      }
    }

    protected virtual Priromex.DataTextBox LastName_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _LastName_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _LastName_Txt = value;
      }
    }

    protected virtual Priromex.DataTextBox Title_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _Title_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _Title_Txt = value;
      }
    }

    protected virtual Priromex.DataTextBox City_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _City_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _City_Txt = value;
      }
    }

    protected virtual Priromex.DataTextBox Cntry_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _Cntry_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _Cntry_Txt = value;
      }
    }

    protected virtual Priromex.DataTextBox HomePhone_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _HomePhone_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _HomePhone_Txt = value;
      }
    }

    protected virtual Priromex.DataTextBox Notes_Txt {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _Notes_Txt;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        _Notes_Txt = value;
      }
    }

    /// <summary>
    /// Although typed as a DataCancelButton, this property's setter attaches Delete_Btn_Click, so a
    /// click on it runs the delete statement.
    /// </summary>
    protected virtual Priromex.DataCancelButton Delete_Btn {
      [System.Diagnostics.DebuggerStepThrough()]
      get {
        return _Delete_Btn;
      }
      [System.Diagnostics.DebuggerStepThrough()]
      [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
      set {
        if (_Delete_Btn != null) {
          _Delete_Btn.Click -= new System.EventHandler(this.Delete_Btn_Click);
        }
        _Delete_Btn = value;
        if (_Delete_Btn != null) {
          _Delete_Btn.Click += new System.EventHandler(this.Delete_Btn_Click);
        }
      }
    }

    /// <summary>
    /// Inserts a new Employees row from seven text boxes; EmpID_Txt is not read and no EmployeeID
    /// is sent.
    /// </summary>
    private void DataAddButton1_Click(object sender, System.EventArgs e) {
      string SQL;
      
      SQL = "insert into Employees (LastName,FirstName,Title,City,Country,HomePhone,Notes) " +
        "values(@LastName,@FirstName,@Title,@City,@Country,@HomePhone,@Notes)";
      // Creates a new connection for this call instead of using the one shared by the panel and
      // navigator, so this statement runs outside those controls' connection.
      System.Data.SqlClient.SqlConnection dbConn = new System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings["ConnStr"]);
      System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand(SQL, dbConn);
      // Each value is passed as a parameter, not spliced into the SQL text; an empty text box is
      // stored as an empty string, not as NULL.
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@LastName", this.LastName_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@FirstName", this.FirstName_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@Title", this.Title_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@City", this.City_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@Country", this.Cntry_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@HomePhone", this.HomePhone_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@Notes", this.Notes_Txt.Text));
      // The finally block closes the connection even when Open or ExecuteNonQuery throws, and the
      // exception still propagates to the page.
      try {
        dbConn.Open();
        // The affected-row count is discarded, so the page gives no sign of how many rows changed.
        myCommand.ExecuteNonQuery();
      } finally {
        dbConn.Close();
      }
    }

    /// <summary>
    /// Deletes the Employees row whose EmployeeID equals the text in EmpID_Txt.
    /// </summary>
    private void Delete_Btn_Click(object sender, System.EventArgs e) {
      string   SQL;
      SQL = "delete from  Employees where EmployeeID=@EmployeeID";
      System.Data.SqlClient.SqlConnection dbConn = new System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings["ConnStr"]);
      System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand(SQL, dbConn);
      // The ID is passed as a string, so SQL Server converts it when comparing with EmployeeID;
      // text such as "abc" raises a conversion error on execute, while a number that matches no
      // row deletes nothing and raises no error.
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@EmployeeID", this.EmpID_Txt.Text));
      try {
        dbConn.Open();
        myCommand.ExecuteNonQuery();
      } finally {
        dbConn.Close();
      }
    }

    /// <summary>
    /// Overwrites all seven editable columns of the row identified by EmpID_Txt, so a field left
    /// blank replaces the stored value with an empty string.
    /// </summary>
    private void DataUpdateButton1_Click(object sender, System.EventArgs e) {
      string   SQL;
      SQL = "update Employees set LastName=@LastName" + 
         ",FirstName=@FirstName" +
      ",Title=@Title" +
      ",City=@City" +
      ",Country=@Country" +
      ",HomePhone=@HomePhone" +
      ",Notes=@Notes where EmployeeID=@EmployeeID";

      System.Data.SqlClient.SqlConnection dbConn = new System.Data.SqlClient.SqlConnection(System.Configuration.ConfigurationSettings.AppSettings["ConnStr"]);
      System.Data.SqlClient.SqlCommand myCommand = new System.Data.SqlClient.SqlCommand(SQL, dbConn);
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@LastName", this.LastName_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@FirstName", this.FirstName_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@Title", this.Title_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@City", this.City_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@Country", this.Cntry_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@HomePhone", this.HomePhone_Txt.Text));
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@Notes", this.Notes_Txt.Text));
      // This parameter is the only one in the WHERE clause; if the ID matches no row the update
      // changes nothing, and the discarded row count hides that.
      myCommand.Parameters.Add(new System.Data.SqlClient.SqlParameter("@EmployeeID", this.EmpID_Txt.Text));
      // Opens the connection only after every parameter is added, and the finally block closes it
      // whether or not the update succeeds.
      try {
        dbConn.Open();
        myCommand.ExecuteNonQuery();
      } finally {
        dbConn.Close();
      }
    }

  }
}

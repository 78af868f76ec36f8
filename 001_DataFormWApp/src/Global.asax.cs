namespace DataFormWApp {
  using System;
  using System.ComponentModel;
  using System.Web;
  using System.Web.SessionState;

  /// <summary>
  /// Summary description for Global.
  /// </summary>
  public class Global : System.Web.HttpApplication {
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private IContainer components;

    /// <summary>
    /// Runs once per HttpApplication instance; ASP.NET may create several such instances, so any
    /// state added here is not shared across them.
    /// </summary>
    public Global() {
      InitializeComponent();
    }

    #region Component Designer generated code
    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    [System.Diagnostics.DebuggerStepThrough()]
    private void InitializeComponent() {

      //
      // Global
      //
      this.components = new System.ComponentModel.Container();
    }
    #endregion

    /// <summary>
    /// These lifecycle handlers are bound by name, so each one must keep its exact name and
    /// signature even while its body is empty.
    /// </summary>
    public void Application_Start(Object sender, EventArgs e) {}
    public void Session_Start(Object sender, EventArgs e) {}
    public void Application_BeginRequest(Object sender, EventArgs e) {}
    public void Application_AuthenticateRequest(Object sender, EventArgs e) {}
    public void Application_Error(Object sender, EventArgs e) {}
    public void Session_End(Object sender, EventArgs e) {}
    public void Application_End(Object sender, EventArgs e) {}
  }
}

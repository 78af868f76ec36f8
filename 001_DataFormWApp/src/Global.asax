<%@ Application Codebehind="Global.asax.cs" Inherits="DataFormWApp.Global" %>

<%@ Page language="c#" Codebehind="DataForm.aspx.cs" AutoEventWireup="false" Inherits="DataFormWApp.DataForm" %>
<%@ Register TagPrefix="cc1" Namespace="Priromex" Assembly="Priromex" %>
<!DOCTYPE html>
<html>
  <head>
    <title>DataForm</title>
  </head>
  <body>
    <form id="Form1" method="post" runat="server">
      <cc1:SqlDataNavigator id="SqlDataNavigator1" runat="server" />
      <cc1:SqlDataPanel id="SqlDataPanel1" runat="server" TableName="Employees" DataKeyField="EmployeeID" Width="400px" Height="260px">
        <table>
          <tr><td>ID</td><td><cc1:DataTextBox id="EmpID_Txt" runat="server" DataField="EmployeeID" DataReadOnly="True" /></td></tr>
          <tr><td>Last name</td><td><cc1:DataTextBox id="LastName_Txt" runat="server" DataField="LastName" /></td></tr>
          <tr><td>First name</td><td><cc1:DataTextBox id="FirstName_Txt" runat="server" DataField="FirstName" /></td></tr>
          <tr><td>Title</td><td><cc1:DataTextBox id="Title_Txt" runat="server" DataField="Title" /></td></tr>
          <tr><td>City</td><td><cc1:DataTextBox id="City_Txt" runat="server" DataField="City" /></td></tr>
          <tr><td>Country</td><td><cc1:DataTextBox id="Cntry_Txt" runat="server" DataField="Country" /></td></tr>
          <tr><td>Home phone</td><td><cc1:DataTextBox id="HomePhone_Txt" runat="server" DataField="HomePhone" /></td></tr>
          <tr><td>Notes</td><td><cc1:DataTextBox id="Notes_Txt" runat="server" DataField="Notes" /></td></tr>
        </table>
      </cc1:SqlDataPanel>
      <cc1:DataAddButton id="DataAddButton1" runat="server" Text="Add" />
      <cc1:DataUpdateButton id="DataUpdateButton1" runat="server" Text="Update" />
      <cc1:DataCancelButton id="DataCancelButton1" runat="server" Text="Cancel" />
      <cc1:DataCancelButton id="Delete_Btn" runat="server" Text="Delete" />
    </form>
  </body>
</html>

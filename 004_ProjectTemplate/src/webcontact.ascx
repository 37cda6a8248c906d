<%@ Control Language="vb" AutoEventWireup="false" Inherits="ProjectTemplate.webcontact" %>
<asp:ValidationSummary id="ValidationSummary1" runat="server" HeaderText="Please fill in:" />
<table class="webcontact">
  <tr><td><asp:Label id="Label1" runat="server" Text="Name:" /></td>
      <td><asp:TextBox id="txtName" runat="server" Width="250" />
          <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtName" ErrorMessage="Name" Text="*" /></td></tr>
  <tr><td>Company:</td>
      <td><asp:TextBox id="txtCompany" runat="server" Width="250" /></td></tr>
  <tr><td><asp:Label id="Label2" runat="server" Text="E-mail:" /></td>
      <td><asp:TextBox id="txtEmail" runat="server" Width="250" />
          <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtEmail" ErrorMessage="E-mail" Text="*" /></td></tr>
  <tr><td><asp:Label id="Label3" runat="server" Text="Phone:" /></td>
      <td><asp:TextBox id="txtPhone" runat="server" Width="250" />
          <asp:RequiredFieldValidator id="RequiredFieldValidator3" runat="server" ControlToValidate="txtPhone" ErrorMessage="Phone" Text="*" /></td></tr>
  <tr><td><asp:Label id="Label4" runat="server" Text="Your quote:" /></td>
      <td><asp:TextBox id="txtQuote" runat="server" TextMode="MultiLine" Rows="10" Columns="80" ReadOnly="true" /></td></tr>
  <tr><td>Comments:</td>
      <td><asp:TextBox id="txtComments" runat="server" TextMode="MultiLine" Rows="5" Columns="80" /></td></tr>
  <tr><td></td>
      <td><asp:Button id="btnSend" runat="server" Text="Send" />
          <asp:Button id="Button1" runat="server" Text="Reset" CausesValidation="false" OnClientClick="this.form.reset(); return false;" /></td></tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Subadmins_subadmins_edit" %>
<h3><%= _actionDomain %></h3>
<table>
	<tr><td>Login:</td><td><input type="text" id="textSubAdminLogin" runat="server" /></td></tr>
	<tr><td>Password:</td><td><asp:TextBox ID="textSubAdminPassword" runat="server" TextMode="Password" /></td></tr>
	<tr><td>Description:</td><td><input type="text" id="textDescription" runat="server" /></td></tr>
	<tr><td>Domains:</td><td><asp:ListBox ID="selDomains" runat="server" SelectionMode="Multiple" /></td></tr>
	<tr><td></td><td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveSubadmin_OnClick" /></td></tr>
</table>

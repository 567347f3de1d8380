<%@ Control Language="C#" AutoEventWireup="true" Inherits="user_xwebmail_edit" %>
<h3>Edit user</h3>
<table>
	<tr><td>User:</td><td><%= System.Web.HttpUtility.HtmlEncode(_mailbox + "@" + _domain) %></td></tr>
	<tr><td>New password:</td><td><input type="password" id="txtXmailPassword" runat="server" /></td></tr>
	<tr><td></td><td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveButton_Click" /></td></tr>
</table>

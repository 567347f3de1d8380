<%@ Control Language="C#" AutoEventWireup="true" Inherits="user_webmail_edit" %>
<h3><%= Update ? "Edit user" : "New user" %></h3>
<table>
	<tr><td>E-mail:</td><td><input type="text" id="txtEmail" runat="server" /></td></tr>
	<tr><td>Incoming mail:</td><td>
		<select id="selIncomingProtocol" runat="server"><option value="0">POP3</option><option value="1">IMAP4</option></select>
		<input type="text" id="txtIncomingHost" runat="server" /> port <input type="text" id="txtIncomingPort" runat="server" size="5" />
	</td></tr>
	<tr><td>Login:</td><td><input type="text" id="txtIncomingLogin" runat="server" /></td></tr>
	<tr><td>Password:</td><td><input type="password" id="txtIncomingPassword" runat="server" /></td></tr>
	<tr><td>Outgoing mail:</td><td>
		<input type="text" id="txtOutgoingHost" runat="server" /> port <input type="text" id="txtOutgoingPort" runat="server" size="5" />
		<input type="checkbox" id="chkOutgoingAuth" runat="server" /> authentication
	</td></tr>
	<tr><td></td><td>
		<asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveButton_Click" />
		<% if (Update) { %><a href="default.aspx?mode=delete&amp;uid=<%= AccountID %>">Delete</a><% } %>
	</td></tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="user_create" %>
<h3><%= MailingList ? "New mailing list" : "New user" %></h3>
<table>
	<tr><td>Login:</td><td><input type="text" id="txtXmailLogin" runat="server" />@<%= System.Web.HttpUtility.HtmlEncode(_selectedDomainName) %></td></tr>
	<tr id="tr_password" runat="server"><td>Password:</td><td><asp:TextBox ID="txtXmailPassword" runat="server" TextMode="Password" /></td></tr>
	<tr><td></td><td><asp:Button ID="SubmitButton" runat="server" Text="Create" OnClick="SubmitButton_Click" /></td></tr>
</table>

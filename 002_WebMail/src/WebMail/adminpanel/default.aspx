<%@ Page Language="C#" AutoEventWireup="true" Inherits="DefaultPage" %>
<!DOCTYPE html>
<html>
<head>
	<title>Admin Panel</title>
	<style type="text/css">
		.wm_hide { display: none; }
		.wm_error { color: red; }
		.wm_report { color: green; }
	</style>
</head>
<body<%= Body %>>
<form id="form1" runat="server">
	<asp:PlaceHolder ID="LoginPlaceHolder" runat="server">
		<h1>Admin Panel</h1>
		<table>
			<tr><td>Login:</td><td><input type="text" id="txtLogin" runat="server" /></td></tr>
			<tr><td>Password:</td><td><input type="password" id="txtPassword" runat="server" /></td></tr>
			<tr><td></td><td><asp:Button ID="LoginButton" runat="server" Text="Log in" OnClick="LoginButton_Click" /></td></tr>
		</table>
	</asp:PlaceHolder>
	<asp:PlaceHolder ID="AdminPlaceHolder" runat="server">
		<div class="wm_menu"><%= Menu %> <a href="default.aspx?logout=1">Sign out</a></div>
	</asp:PlaceHolder>
	<div class="wm_error"><%= PageErrorMessage %></div>
	<div class="wm_report"><%= PageReportMessage %></div>
	<asp:PlaceHolder ID="PluginPlaceHolder" runat="server" />
</form>
</body>
</html>

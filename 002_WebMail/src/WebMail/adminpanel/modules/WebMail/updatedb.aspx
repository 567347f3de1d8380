<%@ Page Language="C#" AutoEventWireup="true" Inherits="ModulesWebMail_updatedb" %>
<!DOCTYPE html>
<html>
<head><title>Update the database</title></head>
<body>
<form id="Form1" runat="server">
	<p id="P1" runat="server"><%= sb %></p>
	<asp:Label ID="outputLabel" runat="server" />
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail._Default" %>
<html><head><title>Web mail</title></head>
<body style="font-family: Arial">
<form method="post" action="Default.aspx">
<h3>Web mail</h3>
<table>
<tr><td>E-mail address</td><td><input name="txtUserName" /></td></tr>
<tr><td>Password</td><td><input name="txtPassword" type="password" /></td></tr>
<tr><td></td><td><input type="submit" value="Log in" /></td></tr>
</table>
<asp:Label id="lblError" runat="server" ForeColor="Red" />
</form>
</body></html>

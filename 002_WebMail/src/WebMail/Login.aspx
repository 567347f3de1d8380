<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMailPro.Login" %>
<!DOCTYPE html>
<html>
<head>
<title>Mail archive: log in</title>
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label id="lblError" runat="server" /></div>
<div>Login: <asp:TextBox id="login" runat="server" /></div>
<div>Password: <asp:TextBox id="password" runat="server" TextMode="Password" /></div>
<div><asp:Button id="btnLogin" runat="server" Text="Log in" OnClick="btnLogin_OnClick" /></div>
</form>
</body>
</html>

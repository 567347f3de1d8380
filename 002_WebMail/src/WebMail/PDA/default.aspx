<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA._default" %>
<!DOCTYPE html>
<html>
<head>
<meta name="viewport" content="width=device-width" />
<title>Log in</title>
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label id="lblError" runat="server" /></div>
<div>E-mail: <asp:TextBox id="email" runat="server" /></div>
<div>Password: <asp:TextBox id="password" runat="server" TextMode="Password" /></div>
<div><asp:CheckBox id="remember" runat="server" Text="Remember me" /></div>
<div><asp:Button id="login" runat="server" Text="Log in" OnClick="login_OnClick" /></div>
</form>
</body>
</html>

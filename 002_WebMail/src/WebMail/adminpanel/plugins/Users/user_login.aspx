<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMail.adminpanel.plugins.Users.user_login" %>
<!DOCTYPE html>
<html>
<head>
	<title></title>
</head>
<body>
<form id="form1" runat="server">
</form>
</body>
</html>

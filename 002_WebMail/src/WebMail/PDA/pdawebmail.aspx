<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.pdawebmail" %>
<!DOCTYPE html>
<html>
<head>
<meta name="viewport" content="width=device-width" />
<title><%= title %></title>
</head>
<body>
<form id="form1" runat="server">
<asp:PlaceHolder id="screenContainer" runat="server" />
</form>
</body>
</html>

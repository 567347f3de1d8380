<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.ErrorScreen" %>
<html>
<head><title>Error</title></head>
<body><asp:Label id="lblError" runat="server" /></body>
</html>

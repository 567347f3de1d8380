<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMailPro.download_message" %>
<html>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.RightHeader" %>
<html><body style="font-family: Arial; font-size: 10pt">
<form runat="server"><asp:Xml id="XmlRightHeader" runat="server" /></form>
</body></html>

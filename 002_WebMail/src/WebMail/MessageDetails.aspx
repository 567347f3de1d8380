<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.MessageDetails" %>
<html><body style="font-family: Arial; font-size: 10pt">
<asp:PlaceHolder id="XmlContainer" runat="server" />
</body></html>

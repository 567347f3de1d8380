<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.ComposeMail" %>
<html><body style="font-family: Arial; font-size: 10pt">
<asp:Xml id="XMLTransformCompose" runat="server" />
</body></html>

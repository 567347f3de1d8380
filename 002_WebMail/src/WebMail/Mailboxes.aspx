<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.Mailboxes" %>
<html><body style="font-family: Arial; font-size: 10pt">
<asp:Xml id="XmlTransformMailboxes" runat="server" />
</body></html>

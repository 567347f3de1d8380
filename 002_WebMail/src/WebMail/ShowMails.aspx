<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.ShowMails" %>
<html><body style="font-family: Arial; font-size: 10pt">
<script>function act(page) { var c = document.getElementsByName('myCheck'), a = [];
for (var i = 0; i < c.length; i++) if (c[i].checked) a.push(c[i].value);
if (a.length > 0) location = page + (page.indexOf('?') < 0 ? '?' : '&') + 'ctrlArray=' + a.join(','); }</script>
<asp:PlaceHolder id="XmlContainer" runat="server" />
</body></html>

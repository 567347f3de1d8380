<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.MailManager" %>
<html><body style="font-family: Arial; font-size: 10pt">
<script>function ren(n) { var v = prompt('New name for ' + n, n); if (!v) return false;
var f = document.forms[0]; f.txtHiddenFolderName.value = n; f.txtHiddenNewFolderName.value = v; return true; }
function del(n) { if (!confirm('Delete ' + n + '?')) return false; document.forms[0].txtHiddenDeleteFolderName.value = n; return true; }</script>
<form runat="server"><asp:Xml id="XmlMailManager" runat="server" /></form>
</body></html>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMailPro.classic.basewebmail" %>
<%@ Register TagPrefix="wm" TagName="Inbox" Src="classic/inbox.ascx" %>
<%@ Register TagPrefix="wm" TagName="Copyright" Src="Copyright.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>Mail archive</title>
<script type="text/javascript">
function CSelection() { this.Lines = []; }
CSelection.prototype.AddLine = function (part) { this.Lines.push(part); };
function CSelectionPart(tr, skin, messObj) { this.Tr = tr; this.Skin = skin; this.MessObj = messObj; }
// a click on a message downloads it
function CheckThisLine(e, tr) { location.href = "download_message.aspx?id=" + encodeURIComponent(tr.id); }
</script>
</head>
<body>
<form id="form1" runat="server">
<input type="hidden" id="HFPageInfo" runat="server" />
<div class="wm_error"><%= Server.HtmlEncode(errorText) %></div>
<div class="wm_report"><%= Server.HtmlEncode(reportText) %></div>
<wm:Inbox id="_Control_Inbox" runat="server" />
</form>
<a href="settings.aspx">Archive settings</a>
<wm:Copyright runat="server" />
<script type="text/javascript"><%= js %></script>
</body>
</html>

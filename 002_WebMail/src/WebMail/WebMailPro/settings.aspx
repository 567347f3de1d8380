<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMailPro.classic.basewebmail" %>
<%@ Register TagPrefix="wm" TagName="SettingsCommon" Src="classic/SettingsCommon.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>Mail archive: settings</title>
</head>
<body>
<form id="form1" runat="server">
<wm:SettingsCommon id="_Control_SettingsCommon" runat="server" />
</form>
<a href="webmail.aspx">Search the archive</a>
<script type="text/javascript"><%= js %></script>
</body>
</html>

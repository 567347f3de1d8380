<%@ Page Language="C#" AutoEventWireup="true" Inherits="Calendar_NET.published_calendar" %>
<!DOCTYPE html>
<html>
<head>
	<meta charset="utf-8" />
	<title>Calendar</title>
	<link rel="stylesheet" type="text/css" href="../skins/<%= defaultSkin %>/styles.css" />
	<script type="text/javascript"><%= js %></script>
</head>
<body onclick="<%= strBodyOnClick %>">
	<form id="form" runat="server"></form>
</body>
</html>

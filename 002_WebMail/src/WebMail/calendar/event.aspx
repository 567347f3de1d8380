<%@ Page Language="C#" AutoEventWireup="true" Inherits="Calendar_NET._event" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Calendar</title></head>
<body><%= _result %></body>
</html>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="show_log_services" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
	<title>WebMail log</title>
</head>
<body>
<pre><%= log %></pre>
</body>
</html>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="server_integration" %>
<h3>Mail server integration</h3>

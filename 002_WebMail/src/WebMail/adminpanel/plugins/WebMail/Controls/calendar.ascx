<%@ Control Language="C#" AutoEventWireup="true" Inherits="calendar_settings" %>
<h3>Calendar</h3>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.CheckUpdates" %>
<html><head><meta http-equiv="refresh" content="60" /></head><body></body></html>

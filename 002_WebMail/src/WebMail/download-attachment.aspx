<%@ Page Language="C#" AutoEventWireup="true" Inherits="WebMail.download_attachment" %>

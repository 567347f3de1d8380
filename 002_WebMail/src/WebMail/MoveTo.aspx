<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.MoveTo" %>

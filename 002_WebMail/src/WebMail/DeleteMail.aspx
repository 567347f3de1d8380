<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebMail.DeleteMail" %>

<%@ Page Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Log" %>

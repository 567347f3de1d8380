<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Users_main" %>
<h2>Users</h2>
<asp:PlaceHolder ID="ContentPlaceHolder" runat="server" />

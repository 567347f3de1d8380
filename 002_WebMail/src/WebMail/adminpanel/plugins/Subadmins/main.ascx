<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Subadmins_main" %>
<h2>Subadmins</h2>
<asp:PlaceHolder ID="ContentPlaceHolder" runat="server" />

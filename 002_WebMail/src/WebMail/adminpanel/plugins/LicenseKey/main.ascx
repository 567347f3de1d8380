<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_LicenseKey_main" %>
<h2>License Key</h2>
<asp:PlaceHolder ID="ContentPlaceHolder" runat="server" />

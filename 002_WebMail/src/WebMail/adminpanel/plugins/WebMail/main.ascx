<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_WebMail_main" %>
<%@ Register TagPrefix="wm" TagName="menu" Src="menu.ascx" %>
<h2>WebMail</h2>
<wm:menu ID="MenuID" runat="server" />
<asp:PlaceHolder ID="ContentPlaceHolder" runat="server" />

<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMailPro.classic.Inbox" %>
<%@ Register TagPrefix="wm" TagName="Folders_part" Src="Folders_part.ascx" %>
<wm:Folders_part id="_Control_FoldersPart" runat="server" />
<asp:Literal id="LiteralList" runat="server" />

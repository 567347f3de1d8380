<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.MessagesList" %>
<div><asp:HyperLink runat="server" NavigateUrl="../pdawebmail.aspx?screen=check_mail" Text="Check mail" />
 <asp:HyperLink runat="server" NavigateUrl="../pdawebmail.aspx?screen=allfolders" Text="Folders" />
 <asp:HyperLink runat="server" NavigateUrl="../pdawebmail.aspx?screen=new" Text="New message" />
 <asp:HyperLink runat="server" NavigateUrl="../pdawebmail.aspx?screen=contacts" Text="Contacts" />
 <asp:HyperLink runat="server" NavigateUrl="../pdawebmail.aspx?screen=calendar" Text="Calendar" />
 <asp:HyperLink runat="server" NavigateUrl="../pdawebmail.aspx?screen=settings" Text="Settings" /></div>
<div><asp:Label id="lblReport" runat="server" /></div>
<h3><asp:Label id="lblFolder" runat="server" /></h3>
<div><input type="text" id="tbLookFor" runat="server" /></div>
<div id="divMessages" runat="server"></div>
<div><asp:HyperLink id="hlkPrevPage" runat="server" /> <asp:Label id="lblPage" runat="server" /> <asp:HyperLink id="hlkNextPage" runat="server" /></div>

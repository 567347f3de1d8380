<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.CalEventView" %>
<div><asp:HyperLink id="hlkPrevEvent" runat="server" /> <asp:HyperLink id="hlkNextEvent" runat="server" /></div>
<div><asp:Label id="lblCalendarName" runat="server" /></div>
<div><asp:Label id="lblEventTime" runat="server" /></div>
<h3><asp:Label id="lblEventSubject" runat="server" /></h3>
<div id="divMessage" runat="server"></div>
<div><asp:HyperLink id="hlkBack" runat="server" /></div>

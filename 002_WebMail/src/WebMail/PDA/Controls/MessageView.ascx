<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.MessageView" %>
<div><asp:HyperLink id="hlkCurrFolder_top" runat="server" /> <asp:HyperLink id="hlkPrevious" runat="server" /> <asp:HyperLink id="hlkNext" runat="server" /></div>
<div>From: <asp:Label id="lblFrom" runat="server" /></div>
<div>Date: <asp:Label id="lblDate" runat="server" /></div>
<div>Subject: <asp:Label id="lblSubject" runat="server" /></div>
<div>Attachments: <span id="attachments" runat="server"></span></div>
<div id="divMessageBodyContainer" runat="server"><asp:Literal id="LiteralMessageBody" runat="server" /></div>
<div><asp:HyperLink id="hlkReply" runat="server" /> <asp:HyperLink id="hlkForward" runat="server" /> <asp:HyperLink id="hlkDelete" runat="server" /></div>
<div><input type="text" id="tbLookFor" runat="server" /></div>
<div><asp:HyperLink id="hlkCurrFolder_bottom" runat="server" /></div>

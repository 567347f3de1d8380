<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.DeleteMsg" %>
<div><asp:Label id="lblError" runat="server" /></div>
<div>Delete this message?</div>
<div><asp:Button id="btnDelete" runat="server" OnClick="btnDelete_OnClick" /> <asp:HyperLink id="hlkCancel" runat="server" /></div>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.NewMessage" %>
<div><asp:HyperLink id="hlkInbox" runat="server" NavigateUrl="../pdawebmail.aspx?screen=list" /></div>
<h3><asp:Label id="lblPageTitle" runat="server" /></h3>
<div id="divError" runat="server" visible="false"><asp:Label id="lblError" runat="server" /></div>
<div>To: <input type="text" id="tbToEmail" runat="server" /></div>
<div>Subject: <input type="text" id="tbSubject" runat="server" /></div>
<div><textarea id="taMessage" runat="server" rows="10" cols="40"></textarea></div>
<div id="divAttachments" runat="server"></div>
<asp:PlaceHolder id="hiddenfields" runat="server" />
<div><asp:Button id="btnSend" runat="server" OnClick="btnSend_OnClick" /> <asp:Button id="btnSave" runat="server" OnClick="btnSave_OnClick" /> <asp:Button id="btnCancel" runat="server" OnClick="btnCancel_OnClick" /></div>

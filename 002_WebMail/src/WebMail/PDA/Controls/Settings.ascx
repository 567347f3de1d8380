<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.Settings" %>
<div><asp:HyperLink id="hlkInbox" runat="server" NavigateUrl="../pdawebmail.aspx?screen=list" /></div>
<div><input type="checkbox" id="cbx_time_format" runat="server" /> 24-hour clock</div>
<div>Calendars shown:</div>
<table id="calendarsTable" runat="server"></table>
<div id="divNoItem" runat="server"><asp:Label id="lblNoItem" runat="server" /></div>
<div><asp:Button id="btnSave" runat="server" /> <asp:Button id="btnCancel" runat="server" OnClick="btnCancel_OnClick" /></div>

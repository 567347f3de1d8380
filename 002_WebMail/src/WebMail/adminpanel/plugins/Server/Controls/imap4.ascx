<%@ Control Language="C#" AutoEventWireup="true" Inherits="imap4_options" %>
<h3>IMAP4</h3>
<input type="hidden" id="var_Imap4_DLL" runat="server" />
<table>
	<tr><td><input type="checkbox" id="box_Imap4Proto" runat="server" /> IMAP4 service off</td></tr>
	<tr><td>Port <input type="text" id="var_Imap4Port" runat="server" size="6" /> SSL port <input type="text" id="var_Imap4PortSSL" runat="server" size="6" /></td></tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_pop3_options" %>
<h3>POP3</h3>
<table>
	<tr><td><input type="checkbox" id="box_Pop3Proto" runat="server" /> POP3 service off</td></tr>
	<tr><td>Port <input type="text" id="var_Pop3Port" runat="server" size="6" /> SSL port <input type="text" id="var_Pop3PortSSL" runat="server" size="6" /></td></tr>
	<tr><td><input type="checkbox" id="box_EnablePOP3_TLS" runat="server" /> Enable TLS</td></tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_smtp_options" %>
<h3>SMTP</h3>
<table>
	<tr><td><input type="checkbox" id="box_SmtpProto" runat="server" /> SMTP service off</td></tr>
	<tr><td>Port <input type="text" id="var_SmtpPort" runat="server" size="6" /> SSL port <input type="text" id="var_SmtpPortSSL" runat="server" size="6" /></td></tr>
	<tr><td><input type="checkbox" id="box_EnableSMTP_TLS" runat="server" /> Enable TLS</td></tr>
	<tr><td><input type="checkbox" id="box_EnableAuthSMTP_POP3" runat="server" /> SMTP authentication after POP3</td></tr>
	<tr><td><input type="checkbox" id="check_MaxMessageSize" runat="server" /> Max message size (KB) <input type="text" id="var_MaxMessageSize" runat="server" size="8" /></td></tr>
	<tr><td><input type="checkbox" id="box_AllowSmtpVRFY" runat="server" /> Allow VRFY</td></tr>
</table>
<input type="hidden" id="var_DefaultSmtpPerms" runat="server" />
<div id="divAdvanced" runat="server">
	<table>
		<tr><td><input type="checkbox" id="check_SmtpGwConfig" runat="server" /> Global gateway options <input type="text" id="var_SmtpGwConfig" runat="server" /></td></tr>
		<tr><td><input type="checkbox" id="check_DefaultSMTPGateways" runat="server" /> Default gateways <input type="text" id="var_DefaultSMTPGateways" runat="server" /></td></tr>
		<tr><td><input type="checkbox" id="check_SmtpConfig" runat="server" /> SMTP options <input type="text" id="var_SmtpConfig" runat="server" /></td></tr>
	</table>
</div>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_mail_domains_options" %>
<h3>Mail domains</h3>
<table>
	<tr><td>Root domain</td><td><input type="text" id="var_RootDomain" runat="server" /></td></tr>
</table>
<div id="divAdvanced" runat="server">
	<table>
		<tr><td><input type="checkbox" id="check_HeloDomain" runat="server" /> HELO domain</td><td><input type="text" id="var_HeloDomain" runat="server" /></td></tr>
		<tr><td><input type="checkbox" id="check_SmtpServerDomain" runat="server" /> SMTP server domain</td><td><input type="text" id="var_SmtpServerDomain" runat="server" /></td></tr>
		<tr><td><input type="checkbox" id="check_POP3Domain" runat="server" /> POP3 domain</td><td><input type="text" id="var_POP3Domain" runat="server" /></td></tr>
	</table>
</div>

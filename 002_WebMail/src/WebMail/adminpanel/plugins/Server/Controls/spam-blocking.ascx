<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_spam_blocking_options" %>
<h3>Spam blocking</h3>
<table>
	<tr><td><input type="checkbox" id="box_AllowNullSender" runat="server" /> Allow the null sender</td></tr>
	<tr><td><input type="checkbox" id="box_CheckMailerDomain" runat="server" /> Check the mailer's domain</td></tr>
	<tr><td><input type="checkbox" id="box_SMTP_RDNSCheck" runat="server" /> Reverse DNS check</td></tr>
	<tr><td><input type="checkbox" id="check_SmtpMsgIPBanSpammers" runat="server" /> Message to banned spammers <input type="text" id="var_SmtpMsgIPBanSpammers" runat="server" /></td></tr>
	<tr><td><input type="checkbox" id="box_BayesianFilter" runat="server" /> Spam filter</td></tr>
	<tr><td><input type="checkbox" id="box_AntivirusCheck" runat="server" /> Antivirus filter</td></tr>
	<tr><td>Antivirus path <input type="text" id="xmAntiVirusInputPath" runat="server" /></td></tr>
	<tr><td>Antivirus command <input type="text" id="xmAntiVirusInputCommand" runat="server" /></td></tr>
	<tr><td>Antivirus return code <input type="text" id="xmAntiVirusInputReturn" runat="server" size="4" /></td></tr>
</table>

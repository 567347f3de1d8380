<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_misc_options" %>
<h3>Misc</h3>
<table>
	<tr><td colspan="2"><input type="checkbox" id="box_FingerProto" runat="server" /> Finger service off</td></tr>
	<tr><td>Finger port</td><td><input type="text" id="var_FingerPort" runat="server" size="6" /></td></tr>
	<tr><td><input type="checkbox" id="check_MaxMTAOps" runat="server" /> Max MTA operations</td><td><input type="text" id="var_MaxMTAOps" runat="server" size="6" /></td></tr>
	<tr><td>Smart DNS host</td><td><input type="text" id="var_SmartDNSHost" runat="server" /></td></tr>
	<tr><td><input type="checkbox" id="check_SmtpMinDiskSpace" runat="server" /> SMTP min disk space</td><td><input type="text" id="var_SmtpMinDiskSpace" runat="server" size="8" /></td></tr>
	<tr><td><input type="checkbox" id="check_SmtpMinVirtMemSpace" runat="server" /> SMTP min virtual memory</td><td><input type="text" id="var_SmtpMinVirtMemSpace" runat="server" size="8" /></td></tr>
	<tr><td><input type="checkbox" id="check_Pop3MinVirtMemSpace" runat="server" /> POP3 min virtual memory</td><td><input type="text" id="var_Pop3MinVirtMemSpace" runat="server" size="8" /></td></tr>
	<tr><td><input type="checkbox" id="check_FetchHdrTags" runat="server" /> Fetched header tags</td><td><input type="text" id="var_FetchHdrTags" runat="server" /></td></tr>
	<tr><td colspan="2"><input type="checkbox" id="box_DisableEmitAuthUser" runat="server" /> Do not emit the authenticated user</td></tr>
	<tr><td><input type="checkbox" id="check_ReceivedHdrType" runat="server" /> Received header</td><td>
		<select id="var_ReceivedHdrType" runat="server">
			<option>Local and remote IP</option><option>Local and remote host</option><option>Remote IP</option><option>Remote host</option><option>None</option>
		</select>
	</td></tr>
</table>

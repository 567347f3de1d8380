<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_errors_options" %>
<h3>Errors and notifications</h3>
<table>
	<tr><td>Errors admin</td><td><input type="text" id="var_ErrorsAdmin" runat="server" /></td></tr>
	<tr><td>Temporary errors admin</td><td><input type="text" id="var_TempErrorsAdmin" runat="server" /></td></tr>
	<tr><td>Extra message lines in notifications</td><td><input type="text" id="var_NotifyMsgLinesExtra" runat="server" size="4" /></td></tr>
	<tr><td colspan="2"><input type="checkbox" id="box_NotifySendLogToSender" runat="server" /> Send the log to the sender</td></tr>
</table>
<div id="divAdvanced" runat="server">
	<table>
		<tr><td>Max SMTP errors</td><td><input type="text" id="var_SMTP_MaxErrors" runat="server" size="4" /></td></tr>
		<tr><td><input type="checkbox" id="check_CustomSMTPMessage" runat="server" /> Custom SMTP message</td><td><input type="text" id="var_CustomSMTPMessage" runat="server" /></td></tr>
		<tr><td><input type="checkbox" id="check_CustMapsList" runat="server" /> Custom maps list</td><td><input type="text" id="var_CustMapsList" runat="server" /></td></tr>
		<tr><td><input type="checkbox" id="check_NotifyTryPattern" runat="server" /> Notification try pattern</td><td><input type="text" id="var_NotifyTryPattern" runat="server" /></td></tr>
		<tr><td><input type="checkbox" id="check_Pop3SyncErrorAccount" runat="server" /> POP3 sync error account</td><td><input type="text" id="var_Pop3SyncErrorAccount" runat="server" /></td></tr>
		<tr><td colspan="2"><input type="checkbox" id="box_RemoveSpoolErrors" runat="server" /> Remove spool errors</td></tr>
	</table>
</div>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_logging_options" %>
<h3>Logging</h3>
<table>
	<tr><td><input type="checkbox" id="box_LogGLOBAL" runat="server" /> Server</td><td><input type="button" value="Today's log" onclick="window.open('plugins/Server/Log.aspx?mode=global');" /></td></tr>
	<tr><td><input type="checkbox" id="box_LogSMTP" runat="server" /> SMTP</td><td><input type="button" value="Today's log" onclick="window.open('plugins/Server/Log.aspx?mode=smtp');" /></td></tr>
	<tr><td><input type="checkbox" id="box_LogPOP3" runat="server" /> POP3 <input type="checkbox" id="box_Pop3LogPasswd" runat="server" /> with passwords</td><td><input type="button" value="Today's log" onclick="window.open('plugins/Server/Log.aspx?mode=pop3');" /></td></tr>
	<tr id="trLogIMAP4" runat="server"><td><input type="checkbox" id="box_LogIMAP4" runat="server" /> IMAP4</td><td><input type="button" value="Today's log" onclick="window.open('plugins/Server/Log.aspx?mode=imap4');" /></td></tr>
	<tr><td><input type="checkbox" id="box_LogCTRL" runat="server" /> Control</td><td><input type="button" value="Today's log" onclick="window.open('plugins/Server/Log.aspx?mode=axms');" /></td></tr>
	<tr><td><input type="checkbox" id="box_LogLMAIL" runat="server" /> Local mail</td><td><input type="button" value="Today's log" onclick="window.open('plugins/Server/Log.aspx?mode=lmail');" /></td></tr>
	<tr><td><input type="checkbox" id="box_LogSMAIL" runat="server" /> Outgoing mail</td><td><input type="button" value="Today's log" onclick="window.open('plugins/Server/Log.aspx?mode=smail');" /></td></tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="debug_settings" %>
<h3>Debug</h3>
<table>
	<tr><td><input type="checkbox" id="intEnableLogging" runat="server" /> Enable logging</td></tr>
	<tr><td>Log file: <input type="text" id="txtPathForLog" runat="server" size="60" readonly="readonly" /></td></tr>
	<tr><td>
		<input type="button" id="ShowAllLogButton" runat="server" value="Show the log" onclick="window.open('plugins/WebMail/show_log.aspx');" />
		<input type="button" id="ShowPartialLogButton" runat="server" value="Show its end" onclick="window.open('plugins/WebMail/show_log.aspx?mode=part');" />
		<input type="submit" id="ClearLogButton" runat="server" value="Clear the log" onserverclick="ClearLogButton_ServerClick" />
	</td></tr>
	<tr><td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveButton_Click" /></td></tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="calendar_settings" %>
<h3>Calendar</h3>
<table>
	<tr><td><input type="checkbox" id="ch_EnableOutlookSync" runat="server" /> Enable synchronisation with Outlook</td></tr>
	<tr><td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveSettings" /></td></tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="interface_settings" %>
<h3>Interface</h3>
<table>
	<tr><td>Messages per page:</td><td><input type="text" id="intMailsPerPage" runat="server" size="4" />
		<asp:RequiredFieldValidator ID="mailsReqValidator" runat="server" ControlToValidate="intMailsPerPage" EnableClientScript="false" ErrorMessage="Required" />
		<asp:RangeValidator ID="mailsRangeValidator" runat="server" ControlToValidate="intMailsPerPage" EnableClientScript="false" Type="Integer" MinimumValue="1" MaximumValue="999" ErrorMessage="1 to 999" />
		<asp:RangeValidator ID="validatorMailsPerPage" runat="server" ControlToValidate="intMailsPerPage" EnableClientScript="false" Type="Integer" MinimumValue="-32768" MaximumValue="32767" ErrorMessage="Not a number" /></td></tr>
	<tr><td></td><td><input type="checkbox" id="intRightMessagePane" runat="server" /> Preview pane
		<input type="checkbox" id="intAlwaysShowPictures" runat="server" /> Always show pictures</td></tr>
	<tr><td>Default skin:</td><td><select id="txtDefaultSkin" runat="server"></select>
		<input type="checkbox" id="intAllowUsersChangeSkin" runat="server" /> Users may change it</td></tr>
	<tr><td>Default language:</td><td><select id="txtDefaultLanguage" runat="server"></select>
		<input type="checkbox" id="intAllowUsersChangeLanguage" runat="server" /> Users may change it</td></tr>
	<tr><td></td><td><input type="checkbox" id="intShowTextLabels" runat="server" /> Show text labels</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowDHTMLEditor" runat="server" /> Allow the HTML editor</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowContacts" runat="server" /> Allow contacts</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowCalendar" runat="server" /> Allow the calendar</td></tr>
	<tr id="trSaveMail" runat="server"><td>Save sent mail:</td><td><select id="SelectSaveActions" runat="server"></select></td></tr>
	<tr><td></td><td><asp:Button ID="SubmitButton" runat="server" Text="Save" OnClick="SubmitButton_Click" />
		<asp:Button ID="ResetButton" runat="server" Text="Reset to the common settings" OnClick="ResetButton_Click" /></td></tr>
</table>

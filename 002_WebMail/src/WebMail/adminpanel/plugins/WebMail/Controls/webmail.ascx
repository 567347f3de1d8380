<%@ Control Language="C#" AutoEventWireup="true" Inherits="webmail_settings" %>
<h3>Common settings</h3>
<table>
	<tr id="trDefDescription" runat="server"><td colspan="2">The settings of all users (a domain's own settings: &amp;filter=&lt;domain id&gt;).</td></tr>
	<tr id="trDescription" runat="server"><td colspan="2">The settings of the domain's users.</td></tr>
	<tr id="trUrl" runat="server"><td>URL:</td><td><input type="text" id="txtUrl" runat="server" /></td></tr>
	<tr><td>Site name:</td><td><input type="text" id="txtSiteName" runat="server" /></td></tr>
	<tr><td>Incoming mail:</td><td><input type="text" id="txtIncomingMail" runat="server" />
		port <input type="text" id="intIncomingMailPort" runat="server" size="5" />
		<select id="intIncomingMailProtocol" runat="server">
			<option value="pop3">POP3</option>
			<option value="imap4">IMAP4</option>
			<option value="xmail">XMail</option>
		</select></td></tr>
	<tr><td>Outgoing mail:</td><td><input type="text" id="txtOutgoingMail" runat="server" />
		port <input type="text" id="intOutgoingMailPort" runat="server" size="5" /></td></tr>
	<tr><td></td><td><input type="checkbox" id="intReqSmtpAuthentication" runat="server" /> Requires SMTP authentication</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowDirectMode" runat="server" /> Allow direct mode
		<input type="checkbox" id="intDirectModeIsDefault" runat="server" /> Direct mode is default</td></tr>
	<tr><td></td><td><input type="checkbox" id="intEnableAttachmentSizeLimit" runat="server" /> Attachment size limit
		<input type="text" id="intAttachmentSizeLimit" runat="server" size="8" /> KB</td></tr>
	<tr><td></td><td><input type="checkbox" id="intEnableMailboxSizeLimit" runat="server" /> Mailbox size limit
		<input type="text" id="intMailboxSizeLimit" runat="server" size="8" /> KB
		<input type="checkbox" id="intTakeImapQuota" runat="server" /> Take the IMAP quota</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowUsersChangeEmailSettings" runat="server" /> Users may change their e-mail settings</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowNewUsersRegister" runat="server" /> New users register at their first login</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowUsersAddNewAccounts" runat="server" /> Users may add accounts</td></tr>
	<tr><td></td><td><input type="checkbox" id="intAllowUsersChangeAccountsDef" runat="server" /> Users may change the default account</td></tr>
	<tr><td>Default charset:</td><td><select id="txtDefaultUserCharset" runat="server">
			<option value="65001">Unicode (UTF-8)</option>
			<option value="28591">Western European (ISO-8859-1)</option>
			<option value="1252">Western European (Windows-1252)</option>
			<option value="28592">Central European (ISO-8859-2)</option>
			<option value="1251">Cyrillic (Windows-1251)</option>
			<option value="20866">Cyrillic (KOI8-R)</option>
		</select>
		<input type="checkbox" id="intAllowUsersChangeCharset" runat="server" /> Users may change it</td></tr>
	<tr><td>Default time zone:</td><td><select id="txtDefaultTimeZone" runat="server">
			<option value="0">(GMT-12:00) International Date Line West</option>
			<option value="1">(GMT-11:00) Midway Island, Samoa</option>
			<option value="2">(GMT-10:00) Hawaii</option>
			<option value="3">(GMT-09:00) Alaska</option>
			<option value="4">(GMT-08:00) Pacific Time (US &amp; Canada)</option>
			<option value="5">(GMT-07:00) Mountain Time (US &amp; Canada)</option>
			<option value="6">(GMT-06:00) Central Time (US &amp; Canada)</option>
			<option value="7">(GMT-05:00) Eastern Time (US &amp; Canada)</option>
			<option value="8">(GMT-04:00) Atlantic Time (Canada)</option>
			<option value="9">(GMT-03:30) Newfoundland</option>
			<option value="10">(GMT-03:00) Buenos Aires, Brasilia</option>
			<option value="11">(GMT-02:00) Mid-Atlantic</option>
			<option value="12">(GMT-01:00) Azores, Cape Verde Is.</option>
			<option value="13">(GMT) Greenwich Mean Time: Dublin, Lisbon, London</option>
			<option value="14">(GMT+01:00) Amsterdam, Berlin, Paris, Rome</option>
			<option value="15">(GMT+02:00) Athens, Helsinki, Cairo, Kyiv</option>
			<option value="16">(GMT+03:00) Moscow, Istanbul, Nairobi</option>
			<option value="17">(GMT+03:30) Tehran</option>
			<option value="18">(GMT+04:00) Abu Dhabi, Baku, Tbilisi</option>
			<option value="19">(GMT+04:30) Kabul</option>
			<option value="20">(GMT+05:00) Islamabad, Karachi, Tashkent</option>
			<option value="21">(GMT+05:30) Chennai, Kolkata, Mumbai, New Delhi</option>
			<option value="22">(GMT+05:45) Kathmandu</option>
			<option value="23">(GMT+06:00) Almaty, Dhaka</option>
			<option value="24">(GMT+06:30) Yangon</option>
			<option value="25">(GMT+07:00) Bangkok, Hanoi, Jakarta</option>
			<option value="26">(GMT+08:00) Beijing, Hong Kong, Perth, Singapore</option>
			<option value="27">(GMT+09:00) Osaka, Seoul, Tokyo</option>
			<option value="28">(GMT+09:30) Adelaide, Darwin</option>
			<option value="29">(GMT+10:00) Brisbane, Guam, Sydney</option>
			<option value="30">(GMT+11:00) Magadan, Solomon Is.</option>
			<option value="31">(GMT+12:00) Auckland, Fiji</option>
			<option value="32">(GMT+13:00) Nuku'alofa</option>
		</select>
		<input type="checkbox" id="intAllowUsersChangeTimeOffset" runat="server" /> Users may change it</td></tr>
	<tr><td></td><td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveButton_Click" />
		<asp:Button ID="ResetButton" runat="server" Text="Reset to the common settings" OnClick="ResetButton_Click" /></td></tr>
</table>

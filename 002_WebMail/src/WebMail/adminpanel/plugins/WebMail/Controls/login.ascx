<%@ Control Language="C#" AutoEventWireup="true" Inherits="login_settings" %>
<h3>Login form</h3>
<table>
	<tr><td><input type="radio" id="standartLoginRadio" name="loginMode" runat="server" /> Standard login form</td></tr>
	<tr><td><input type="radio" id="hideLoginRadio" name="loginMode" runat="server" /> Hide the login field:
		<select id="hideLoginSelect" runat="server">
			<option value="0">the login is the e-mail</option>
			<option value="1">the login is the account name</option>
		</select></td></tr>
	<tr><td><input type="radio" id="hideEmailRadio" name="loginMode" runat="server" /> Hide the e-mail field
		<input type="checkbox" id="intDisplayDomainAfterLoginField" runat="server" /> show the domain after the login field
		<input type="checkbox" id="intLoginAsConcatination" runat="server" /> the login is login@domain</td></tr>
	<tr><td>Default domain: <input type="text" id="txtUseDomain" runat="server" /></td></tr>
	<tr><td><input type="checkbox" id="intAllowLangOnLogin" runat="server" /> Choosing the language at login</td></tr>
	<tr><td><input type="checkbox" id="intAllowAdvancedLogin" runat="server" /> Advanced login</td></tr>
	<tr><td><input type="checkbox" id="intAutomaticCorrectLogin" runat="server" /> Detect and correct the login settings</td></tr>
	<tr><td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveButton_Click" />
		<asp:Button ID="ResetButton" runat="server" Text="Reset to the common settings" OnClick="ResetButton_Click" /></td></tr>
</table>

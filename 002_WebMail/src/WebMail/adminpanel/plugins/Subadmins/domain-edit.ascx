<%@ Control Language="C#" AutoEventWireup="true" Inherits="ModulesDomains_domain_edit" %>
<h3>Domain <%: domainName %></h3>
<div class="wm_settings_switcher"><asp:Literal ID="MenuTabsLiteral" runat="server" /></div>
<div id="content_custom_tab_common">
<table>
	<tr id="trShowUsers" runat="server"><td></td><td><a href="default.aspx?plugin=Users&amp;filter=wm_<%: HttpUtility.UrlEncode(domainName ?? "") %>">Show users</a></td></tr>
	<tr id="trOverrideSettings" runat="server"><td></td><td><input type="checkbox" id="chOverrideSettings" runat="server" /> Override the default settings</td></tr>
	<tr><td>Incoming mail:</td><td>
		<select id="selIncomingMailProto" runat="server"><option value="0">POP3</option><option value="1">IMAP4</option></select><%: MailIncomingProtocol %>
		<input type="text" id="txtIncomingMail" runat="server" /> port <input type="text" id="txtIncomingPort" runat="server" size="5" />
		<input type="checkbox" id="chkIncomingUseSSL" runat="server" /> SSL
	</td></tr>
	<tr><td>Outgoing mail:</td><td>
		<input type="text" id="txtOutgoingMail" runat="server" /> port <input type="text" id="txtOutgoingPort" runat="server" size="5" />
		<input type="checkbox" id="chkUseSSL" runat="server" /> SSL
	</td></tr>
	<tr><td>Authentication:</td><td>
		<input type="radio" id="radio1" name="smtpAuth" runat="server" /> none<br />
		<input type="radio" id="radio2" name="smtpAuth" runat="server" /> login <input type="text" id="txtAuthLogin" runat="server" />
		password <input type="password" id="txtAuthPassword" runat="server" /><br />
		<input type="radio" id="radio3" name="smtpAuth" runat="server" /> the same as the incoming mail's
	</td></tr>
</table>
</div>
<asp:PlaceHolder ID="ContentTabsPlaceHolder" runat="server" />
<input type="submit" id="SaveButton" value="Save" runat="server" onserverclick="Save" />
<script type="text/javascript">if (window.jQuery) { <%= switcher_tab_js %> }</script>

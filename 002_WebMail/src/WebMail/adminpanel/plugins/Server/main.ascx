<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_main" %>
<h2>Mail server</h2>
<div class="wm_plugin_menu">
	<span id="menuSmtp" runat="server"><a href="default.aspx?plugin=Server&amp;mode=smtp">SMTP</a></span>
	<span id="menuPop3" runat="server"><a href="default.aspx?plugin=Server&amp;mode=pop3">POP3</a></span>
	<span id="menuImap4" runat="server"><a href="default.aspx?plugin=Server&amp;mode=imap4">IMAP4</a></span>
	<span id="menuMailDomains" runat="server"><a href="default.aspx?plugin=Server&amp;mode=mdomains">Mail domains</a></span>
	<span id="menuErrors" runat="server"><a href="default.aspx?plugin=Server&amp;mode=errors">Errors</a></span>
	<span id="menuSpamBlocking" runat="server"><a href="default.aspx?plugin=Server&amp;mode=spam">Spam blocking</a></span>
	<span id="menuMisc" runat="server"><a href="default.aspx?plugin=Server&amp;mode=misc">Misc</a></span>
	<span id="menuLogging" runat="server"><a href="default.aspx?plugin=Server&amp;mode=logging">Logging</a></span>
	<span id="menuAdminOptions" runat="server"><a href="default.aspx?plugin=Server&amp;mode=admin">Admin options</a></span>
</div>
<asp:PlaceHolder ID="ContentPlaceHolder" runat="server" />
<asp:Button ID="VarsSave" runat="server" Text="Save" OnClick="VarsSave_Click" />

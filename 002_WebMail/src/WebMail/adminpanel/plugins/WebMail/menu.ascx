<%@ Control Language="C#" AutoEventWireup="true" Inherits="menu" %>
<div class="wm_plugin_menu">
	<a href="default.aspx?plugin=WebMail&amp;mode=db"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.DatabaseSettings) %>>Database</a>
	<a href="default.aspx?plugin=WebMail&amp;mode=webmail"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.WebMailSettings) %>>Common</a>
	<a href="default.aspx?plugin=WebMail&amp;mode=interface"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.InterfaceSettings) %>>Interface</a>
	<a href="default.aspx?plugin=WebMail&amp;mode=login"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.LoginSettings) %>>Login form</a>
	<a href="default.aspx?plugin=WebMail&amp;mode=calendar"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.CalendarSettings) %>>Calendar</a>
	<a href="default.aspx?plugin=WebMail&amp;mode=debug"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.DebugSettings) %>>Debug</a>
	<a href="default.aspx?plugin=WebMail&amp;mode=integration"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.MailServer) %>>Mail server integration</a>
	<a href="default.aspx?plugin=WebMail&amp;mode=addrbook"<%= Selected(PlugIns_WebMail_main.MailAdmScreen.AddressBookSettings) %>>Address book</a>
</div>

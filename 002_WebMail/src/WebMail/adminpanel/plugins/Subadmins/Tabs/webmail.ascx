<%@ Control Language="C#" AutoEventWireup="true" Inherits="DomainsWebMailTab" %>
<div id="content_custom_tab_webmail">
<table>
	<tr><td></td><td><input type="checkbox" id="chEnableWebmail" runat="server" /> Enable web mail</td></tr>
	<tr><td>Messages per page:</td><td>
		<select id="selMessagesPerPage" runat="server"><option>10</option><option>20</option><option>30</option><option>50</option><option>100</option></select>
	</td></tr>
	<tr><td>Check mail every:</td><td>
		<select id="selAutochekMailInterval" runat="server"><option value="0">never</option><option value="1">1 minute</option><option value="5">5 minutes</option><option value="10">10 minutes</option><option value="30">30 minutes</option></select>
	</td></tr>
	<tr><td>Layout:</td><td>
		<input type="radio" id="radioLayoutSide" name="layout" runat="server" /> side
		<input type="radio" id="radioLayoutBottom" name="layout" runat="server" /> bottom
	</td></tr>
</table>
</div>

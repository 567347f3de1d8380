<%@ Control Language="C#" AutoEventWireup="true" Inherits="subadmins_management" %>
<script type="text/javascript">
function SubadminsPost(action, value) {
	document.getElementById('<%= HFAction.ClientID %>').value = action;
	document.getElementById('<%= HFValue.ClientID %>').value = value;
	document.forms[0].submit();
}
function Sort(td) { SubadminsPost('sort', td.id); }
function DoSearch() { SubadminsPost('search', document.getElementById('<%= ClientPrefix %>_search').value); }
function GoPage(page) { document.getElementById('<%= HFPageInfo.ClientID %>').value = page; SubadminsPost('', ''); }
function DoDelete() {
	var ids = [], rows = document.getElementById('<%= ClientPrefix %>_list').rows;
	for (var i = 1; i < rows.length; i++) {
		var box = rows[i].getElementsByTagName('input')[0];
		if (box && box.checked) ids.push(rows[i].id);
	}
	if (ids.length > 0) SubadminsPost('delete', ids.join(','));
}
</script>
<input type="hidden" id="HFAction" runat="server" />
<input type="hidden" id="HFRequest" runat="server" />
<input type="hidden" id="HFValue" runat="server" />
<input type="hidden" id="HFPageInfo" runat="server" />
<input type="hidden" id="HFPageSize" runat="server" />
<input type="hidden" id="HFMaxSize" runat="server" />
<input type="hidden" id="HFUID" runat="server" />
<asp:PlaceHolder ID="PlaceHolderToolbar" runat="server" />
<div><input type="text" id="<%= ClientPrefix %>_search" /> <input type="button" value="Search" onclick="DoSearch();" /></div>
<asp:Literal ID="LiteralSearchOn" runat="server" />
<table id="<%= ClientPrefix %>_list" class="wm_inbox">
	<tr class="wm_inbox_headers">
		<td width="19"></td><td></td>
		<td id="login" class="wm_control" onclick="Sort(this);">Login<%= si_Login %></td><td></td>
		<td id="description" class="wm_control" onclick="Sort(this);">Description<%= si_Description %></td>
	</tr>
	<asp:Literal ID="LiteralContactsGroups" runat="server" />
</table>
<% int pages = Math.Max(1, (_subadminsCount + _pageSize - 1) / _pageSize); %>
<div class="wm_pager">
	<% if (page > 1) { %><a href="javascript:GoPage(<%= page - 1 %>);">&lt;</a><% } %>
	Page <%= page %> of <%= pages %>
	<% if (page < pages) { %><a href="javascript:GoPage(<%= page + 1 %>);">&gt;</a><% } %>
</div>
<script type="text/javascript">
(function () {
	var rows = document.getElementById('<%= ClientPrefix %>_list').rows;
	for (var i = 1; i < rows.length; i++) if (rows[i].cells.length > 2) {
		rows[i].cells[2].style.cursor = 'pointer';
		rows[i].cells[2].onclick = function () { location.href = 'default.aspx?mode=edit&uid=' + this.parentNode.id; };
	}
})();
</script>
<asp:Literal ID="LiteralContactsViewer_1" runat="server" /><asp:PlaceHolder ID="PlaceHolderDomain" runat="server" /><asp:Literal ID="LiteralContactsViewer_2" runat="server" />

<%@ Control Language="C#" AutoEventWireup="true" Inherits="user_management" %>
<script type="text/javascript">
function ResizeElements(what) { }
function UsersPost(action, value) {
	document.getElementById('<%= HFAction.ClientID %>').value = action;
	document.getElementById('<%= HFValue.ClientID %>').value = value;
	document.forms[0].submit();
}
function Sort(td) { UsersPost('sort', td.id); }
function DoSelectDomain(id) { UsersPost('select', id); }
function DoSearch() { UsersPost('search', document.getElementById('<%= ClientPrefix %>_search').value); }
function GoPage(page) { document.getElementById('<%= HFPageInfo.ClientID %>').value = page; UsersPost('', ''); }
var Selection = {
	Rows: function () { return document.getElementById('<%= ClientPrefix %>_list').rows; },
	CheckAllBox: function (cb) {
		var rows = this.Rows();
		for (var i = 1; i < rows.length; i++) {
			var box = rows[i].getElementsByTagName('input')[0];
			if (box) box.checked = cb.checked;
		}
	},
	Checked: function () {
		var ids = [], rows = this.Rows();
		for (var i = 1; i < rows.length; i++) {
			var box = rows[i].getElementsByTagName('input')[0];
			if (box && box.checked && rows[i].id != 'none') ids.push(rows[i].id);
		}
		return ids.join(',');
	}
};
function DoAction(action) { var ids = Selection.Checked(); if (ids != '') UsersPost(action, ids); }
</script>
<input type="hidden" id="HFAction" runat="server" />
<input type="hidden" id="HFRequest" runat="server" />
<input type="hidden" id="HFValue" runat="server" />
<input type="hidden" id="HFPageInfo" runat="server" />
<input type="hidden" id="HFPageSize" runat="server" />
<input type="hidden" id="HFMaxSize" runat="server" />
<input type="hidden" id="HFUID" runat="server" />
<asp:PlaceHolder ID="PlaceHolderToolbar" runat="server" />
<asp:PlaceHolder ID="PlaceholderDomains" runat="server">
	<div id="lblDomains" runat="server">Domain: <asp:Literal ID="LiteralDomainsDropDownList" runat="server" /></div>
</asp:PlaceHolder>
<asp:PlaceHolder ID="Search" runat="server">
	<div><input type="text" id="<%= ClientPrefix %>_search" /> <input type="button" value="Search" onclick="DoSearch();" /></div>
</asp:PlaceHolder>
<asp:Literal ID="LiteralSearchOn" runat="server" />
<table id="<%= ClientPrefix %>_list" class="wm_inbox"><asp:Literal ID="LiteralContactsGroups" runat="server" /></table>
<% long pages = Math.Max(1, (_accountsCount + _pageSize - 1) / _pageSize); %>
<div class="wm_pager">
	<% if (page > 1) { %><a href="javascript:GoPage(<%= page - 1 %>);">&lt;</a><% } %>
	Page <%= page %> of <%= pages %>
	<% if (page < pages) { %><a href="javascript:GoPage(<%= page + 1 %>);">&gt;</a><% } %>
</div>
<div>Users: <%= _totalUsers %>, in this domain: <%= _accountsCount %>, mailboxes: <%= Math.Round(UserMailboxsSize / 1024.0) %>KB</div>
<script type="text/javascript">
(function () {
	var rows = Selection.Rows();
	for (var i = 1; i < rows.length; i++) if (rows[i].id != 'none' && rows[i].cells.length > 4) {
		rows[i].cells[4].style.cursor = 'pointer';
		rows[i].cells[4].onclick = function () { location.href = 'default.aspx?mode=edit&uid=' + this.parentNode.id; };
	}
})();
</script>
<asp:Literal ID="LiteralContactsViewer_1" runat="server" /><asp:PlaceHolder ID="PlaceHolderUser" runat="server" /><asp:Literal ID="LiteralContactsViewer_2" runat="server" />

<%@ Control Language="C#" AutoEventWireup="true" Inherits="user_toolbar" %>
<div class="wm_toolbar">
	<asp:PlaceHolder ID="NewUser" runat="server">
		<span id="div_new_user" runat="server"><a href="default.aspx?mode=new">New user</a></span>
		<span id="div_new_mlist" runat="server"><a href="default.aspx?mode=new&amp;mlist=1">New mailing list</a></span>
	</asp:PlaceHolder>
	<a href="javascript:DoAction('delete');">Delete</a>
	<asp:PlaceHolder ID="PlaceholderDisable" runat="server">
		<a href="javascript:DoAction('enable');">Enable</a>
		<a href="javascript:DoAction('disable');">Disable</a>
	</asp:PlaceHolder>
	<asp:PlaceHolder ID="PlaceholderContacts" runat="server" />
</div>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Subadmins_subadmins_toolbar" %>
<div class="wm_toolbar">
	<a href="default.aspx?mode=new">New subadmin</a>
	<a href="javascript:DoDelete();">Delete</a>
</div>

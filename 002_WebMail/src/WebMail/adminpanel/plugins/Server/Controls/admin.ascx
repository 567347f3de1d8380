<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Server_Controls_admin_options" %>
<h3>Admin options</h3>
<asp:HiddenField ID="hidCurrentAccount" runat="server" />
<table>
	<tr><td colspan="2"><input type="checkbox" id="check_DisplayAdvancedOptions" runat="server" /> Show advanced options</td></tr>
	<tr><td>Postmaster</td><td><input type="text" id="var_PostMaster" runat="server" /></td></tr>
</table>
<div id="divAdvanced" runat="server">
	<table>
		<tr><td colspan="2"><input type="checkbox" id="box_ControlProto" runat="server" /> Control service off</td></tr>
		<tr><td>Control port</td><td><input type="text" id="var_ControlPort" runat="server" size="6" /> SSL port <input type="text" id="var_ControlPortSSL" runat="server" size="6" /></td></tr>
		<tr><td colspan="2"><input type="checkbox" id="box_EnableCTRL_TLS" runat="server" /> Enable TLS</td></tr>
	</table>
</div>
<h3>Control accounts</h3>
<table>
	<tr><td>Name <input type="text" id="textAdmName" runat="server" /> Password <input type="password" id="textAdmPassword" runat="server" /></td>
		<td><asp:Button ID="btnAddAcct" runat="server" Text="Add" OnClick="AddAccount" /></td></tr>
	<tr><td><asp:ListBox ID="AccountsListDDL" runat="server" Rows="5" /></td>
		<td><asp:Button ID="btnDelAcct" runat="server" Text="Delete" OnClick="DeleteAcoountsData" /></td></tr>
	<tr><td>New password <input type="password" id="txtNewPassword" runat="server" /> again <input type="password" id="txtNewPassword2" runat="server" /></td>
		<td><asp:Button ID="btnNewPass" runat="server" Text="Set password" OnClick="SetPassword" /></td></tr>
</table>

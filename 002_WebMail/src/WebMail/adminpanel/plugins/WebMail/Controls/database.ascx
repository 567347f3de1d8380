<%@ Control Language="C#" AutoEventWireup="true" Inherits="database_settings" %>
<h3>Database</h3>
<table>
	<tr>
		<td>Database type:</td>
		<td>
			<asp:RadioButton ID="intDbTypeMsSql" runat="server" GroupName="intDbType" /><label id="intDbTypeMsSql_label" runat="server">MS SQL Server</label>
			<asp:RadioButton ID="intDbTypeMySql" runat="server" GroupName="intDbType" /><label id="intDbTypeMySql_label" runat="server">MySQL</label>
			<asp:RadioButton ID="intDbTypeMsAccess" runat="server" GroupName="intDbType" /><label id="intDbTypeMsAccess_label" runat="server">MS Access</label>
		</td>
	</tr>
	<tr><td><label id="txtSqlLogin_label" runat="server">SQL login</label></td><td><input type="text" id="txtSqlLogin" runat="server" /></td></tr>
	<tr><td><label id="txtSqlPassword_label" runat="server">SQL password</label></td><td><asp:TextBox ID="txtSqlPassword" runat="server" TextMode="Password" /></td></tr>
	<tr><td><label id="txtSqlName_label" runat="server">Database name</label></td><td><input type="text" id="txtSqlName" runat="server" /></td></tr>
	<tr><td><label id="txtSqlSrc_label" runat="server">Host</label></td><td><input type="text" id="txtSqlSrc" runat="server" /></td></tr>
	<tr><td><label id="txtAccessFile_label" runat="server">Path to the database file</label></td><td><input type="text" id="txtAccessFile" runat="server" /></td></tr>
	<tr><td><input type="checkbox" id="useDSN" runat="server" /><label id="useDSN_label" runat="server">Use DSN</label></td><td><input type="text" id="txtSqlDsn" runat="server" /></td></tr>
	<tr><td><input type="checkbox" id="useCS" runat="server" /><label id="odbcConnectionString_label" runat="server">Connection string</label></td><td><input type="text" id="odbcConnectionString" runat="server" size="60" /></td></tr>
	<tr>
		<td></td>
		<td>
			<input type="submit" id="test_btn" runat="server" value="Test connection" onserverclick="test_connection_Click" />
			<asp:Button ID="create_tables" runat="server" Text="Create tables" OnClick="create_tables_Click" />
			<input type="submit" id="submit_btn" runat="server" value="Save" onserverclick="submit_btn_Click" />
		</td>
	</tr>
</table>

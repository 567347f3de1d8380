<%@ Control Language="C#" AutoEventWireup="true" Inherits="address_book_settings" %>
<h3>Global address book</h3>
<table>
	<tr><td><asp:RadioButton ID="intGabTypeSystemWide" runat="server" GroupName="intGabType" Text="All users of the system" /></td></tr>
	<tr><td><asp:RadioButton ID="intGabTypeDomainWide" runat="server" GroupName="intGabType" Text="The users of the same domain" /></td></tr>
	<tr><td><asp:RadioButton ID="intGabTypeOff" runat="server" GroupName="intGabType" Text="Off" /></td></tr>
	<tr><td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveButton_Click" /></td></tr>
</table>

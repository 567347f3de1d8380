<%@ Control Language="C#" AutoEventWireup="true" Inherits="PlugIns_Security_licensekey_settings" %>
<table>
	<tr>
		<td>License key:</td>
		<td><input type="text" name="txtLicenseKey" size="60" value="<%: licenseKey %>" /></td>
	</tr>
	<tr>
		<td></td>
		<td><span id="errorLicenseKeyLabelID" runat="server"></span>
			<asp:HyperLink ID="GetLicenseUrl" runat="server" Target="_blank">Get a trial key</asp:HyperLink></td>
	</tr>
	<tr>
		<td></td>
		<td><asp:Button ID="SaveButton" runat="server" Text="Save" OnClick="SaveSettings" /></td>
	</tr>
</table>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMailPro.classic.SettingsCommon" %>
<div><input type="checkbox" id="checkBoxEnableArchiving" runat="server" /> Archive messages to server storage</div>
<div>Path to archive: <input type="text" id="textBoxPathToArchive" runat="server" /></div>
<div><input type="submit" id="saveButton" runat="server" value="Save" onclick="return CheckSCFields();" onserverclick="saveButton_ServerClick" /></div>

<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMailPro.classic.SettingsEmailAccountsAutoresponder" %>
<div><input type="checkbox" id="checkBoxAutoresponderEnable" runat="server" /> Enable autoresponder</div>
<div>Subject: <input type="text" id="textAutoresponderSubject" runat="server" /></div>
<div>Message: <textarea id="textAutoresponderMessage" runat="server"></textarea></div>
<div><input type="button" id="saveButton" runat="server" value="Save" onserverclick="saveButton_ServerClick" /></div>

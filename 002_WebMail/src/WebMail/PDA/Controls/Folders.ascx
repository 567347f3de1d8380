<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.Folders" %>
<div>Folders (unread/all):</div>
<div id="divFolders" runat="server"></div>

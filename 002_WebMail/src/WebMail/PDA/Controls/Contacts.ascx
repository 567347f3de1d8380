<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMail.PDA.Contacts" %>
<div>Write to a group or a contact:</div>
<div id="divContacts" runat="server"></div>

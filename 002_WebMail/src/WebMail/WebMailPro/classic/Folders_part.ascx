<%@ Control Language="C#" AutoEventWireup="true" Inherits="WebMailPro.classic.Folders_part" %>
<% OutputFoldersTree(); %>
<table class="wm_search">
<tr><td>Subject:</td><td><input type="text" name="searchSubject" value="<%= searchSubject %>" /></td></tr>
<tr><td>From:</td><td><input type="text" name="searchFrom" value="<%= searchFrom %>" /></td></tr>
<tr><td>To:</td><td><input type="text" name="searchTo" value="<%= searchTo %>" /></td></tr>
<tr><td>Text:</td><td><input type="text" name="searchText" value="<%= searchText %>" /></td></tr>
<tr><td>Date:</td><td><input type="text" name="dateFromCal_input" value="<%= searchDateFrom %>" /> to <input type="text" name="dateToCal_input" value="<%= searchDateTo %>" /></td></tr>
<tr><td>Domain:</td><td><%= foldersList %></td></tr>
<tr><td></td><td><input type="submit" value="Search" /></td></tr>
</table>

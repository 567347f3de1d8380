<?xml version="1.0"?>
<!-- The header frame: the user's address, the quick and the advanced search (posted back to RightHeader.aspx),
     the switch between the mail and the folders-and-contacts frame, and sign out. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="html" omit-xml-declaration="yes" />
<xsl:template match="/RightHeader">
  <table width="100%" style="background-color: {RightHeaderTopRowColor}">
    <tr>
      <td style="color: {RightHeaderMainHeadingColor}"><b>Web mail</b> - <xsl:value-of select="EmailAddress" /></td>
      <td align="right">
        <a href="#" onclick="top.document.getElementById('innerFrame').cols = '150,*,0,0'; return false">Mail</a> |
        <a href="#" onclick="top.document.getElementById('innerFrame').cols = '150,0,*,0'; return false">Folders and contacts</a> |
        <a href="SignOut.aspx" target="_top" style="color: {RightHeaderSignOutColor}">Sign out</a>
      </td>
    </tr>
  </table>
  <input name="txtSearch" /> <input type="submit" value="Search" />
  <br />
  <select name="SelFrom"><option value="FROM">From</option><option value="NOT FROM">From not</option></select> <input name="txtFrom" size="12" />
  <select name="SelTo"><option value="TO">To</option><option value="CC">Cc</option><option value="NOT TO">To not</option></select> <input name="txtTo" size="12" />
  <select name="SelSubject"><option value="SUBJECT">Subject</option><option value="NOT SUBJECT">Subject not</option></select> <input name="txtSubject" size="12" />
  Body <input name="txtBody" size="12" />
  <select name="SelSentDate"><option value="SENTON">Sent on</option><option value="SENTSINCE">Sent since</option><option value="SENTBEFORE">Sent before</option></select> <input name="txtSentDate" size="11" title="e.g. 1-Mar-2024" />
  <select name="SelMessageType"><option value="">Any</option><option value="UNSEEN">Unread</option><option value="SEEN">Read</option><option value="FLAGGED">Flagged</option><option value="ANSWERED">Answered</option></select>
  in <select name="SelSearchIn"><option value="All">All folders</option><xsl:for-each select="Mailboxes/MailboxName"><option value="{.}"><xsl:value-of select="." /></option></xsl:for-each></select>
  <input type="hidden" name="txtHiddenAdvancedSearch" />
  <input type="submit" value="Advanced search" onclick="this.form.txtHiddenAdvancedSearch.value = 'yes'" />
</xsl:template>
</xsl:stylesheet>

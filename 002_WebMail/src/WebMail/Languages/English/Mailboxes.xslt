<?xml version="1.0"?>
<!-- The folder list (frame "Mailboxes"): each folder with its message count, opened in the content frame. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="html" omit-xml-declaration="yes" />
<xsl:template match="/MailboxList">
  <div style="color: {Mailbox/MailboxesFolderColor}; font-family: {Mailbox/MailboxesFolderFontName}; font-size: {Mailbox/MailboxesFolderFontSize}">
    <p><a href="ComposeMail.aspx?flag=clean" target="Content">Compose</a></p>
    <table>
      <xsl:for-each select="Mailbox">
        <tr>
          <td>
            <xsl:choose>
              <xsl:when test="INBOX"><a href="ShowMails.aspx?MailboxName=INBOX" target="Content">Inbox</a></xsl:when>
              <xsl:otherwise><a href="ShowMails.aspx?MailboxName={MailboxName}" target="Content"><xsl:value-of select="MailboxName" /></a></xsl:otherwise>
            </xsl:choose>
          </td>
          <td><xsl:value-of select="MailsCount" /></td>
        </tr>
      </xsl:for-each>
    </table>
  </div>
</xsl:template>
</xsl:stylesheet>

<?xml version="1.0"?>
<!-- One message (MessageDetails.aspx): its actions, headers, attachment links and body. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="html" omit-xml-declaration="yes" />
<xsl:template match="/Mail">
  <!-- The page parses this output as a control: Mono compiles it with invalid #line pragmas unless they are off. -->
  <xsl:text disable-output-escaping="yes">&lt;%@ Control LinePragmas="false" %&gt;</xsl:text>
  <xsl:value-of select="ErrorMSG" />
  <p style="background-color: {MessageDetailsTopRowColor}">
    <a href="ShowMails.aspx?MailboxName={CurrentMailboxName}">Back</a> |
    <a href="ComposeMail.aspx?option=reply">Reply</a> |
    <a href="ComposeMail.aspx?option=replyall">Reply all</a> |
    <a href="ComposeMail.aspx?option=forward">Forward</a> |
    <a href="DeleteMail.aspx">Delete</a> |
    <xsl:choose>
      <xsl:when test="Flagged = 'yes'"><a href="FlagMessage.aspx?markAs=unflagged">Unflag</a></xsl:when>
      <xsl:otherwise><a href="FlagMessage.aspx?markAs=flagged">Flag</a></xsl:otherwise>
    </xsl:choose> |
    Move to <select onchange="location = 'MoveTo.aspx?MailboxName=' + encodeURIComponent(this.value)"><option></option><xsl:for-each select="MailboxNames/MailboxName"><option value="{.}"><xsl:value-of select="." /></option></xsl:for-each></select>
  </p>
  <table style="border: 1px solid {MessageDetailsBorderColor}">
    <tr><td>From</td><td><xsl:value-of select="From" /></td></tr>
    <tr><td>To</td><td><xsl:value-of select="To" /></td></tr>
    <xsl:if test="Cc != ''"><tr><td>Cc</td><td><xsl:value-of select="Cc" /></td></tr></xsl:if>
    <tr><td>Subject</td><td><xsl:value-of select="Subject" /></td></tr>
    <tr><td>Date</td><td><xsl:value-of select="InternalDate" /></td></tr>
    <xsl:if test="Attachments/Attach[AttachmentSent != '']">
      <tr><td>Attachments</td><td><xsl:for-each select="Attachments/Attach[AttachmentSent != '']"><a href="{AttachmentSaved}"><xsl:value-of select="AttachmentSent" /></a> </xsl:for-each></td></tr>
    </xsl:if>
  </table>
  <div style="color: {MessageDetailsDynamicTextColor}"><xsl:value-of select="MessageBody" disable-output-escaping="yes" /></div>
</xsl:template>
</xsl:stylesheet>

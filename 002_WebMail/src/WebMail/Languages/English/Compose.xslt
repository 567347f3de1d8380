<?xml version="1.0"?>
<!-- The compose form (ComposeMail.aspx), posted to SendMail.aspx; a reply or forward quotes the message
     read last, and a forward passes on its saved attachments. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="html" omit-xml-declaration="yes" />
<xsl:template match="/Mails">
  <xsl:if test="MailSentMSG"><p style="background-color: {ConfirmMSGBackColor}; color: {ConfirmMSGTextColor}">The message was sent.</p></xsl:if>
  <form method="post" action="SendMail.aspx">
    <table style="background-color: {ComposeMailAreaColor}; border: 1px solid {ComposeMailBorderColor}">
      <tr><td>To</td><td><input name="txtTo" size="60" value="{To}" /></td></tr>
      <tr><td>Cc</td><td><input name="txtCc" size="60" value="{Cc}" /></td></tr>
      <tr><td>Subject</td><td><input name="txtSubject" size="60" value="{concat(Re, Fwd, Subject)}" /></td></tr>
      <xsl:if test="Attachments/Attach[AttachmentSaved != '']">
        <tr><td>Attachments</td><td>
          <xsl:for-each select="Attachments/Attach[AttachmentSaved != '']">
            <xsl:value-of select="AttachmentSent" /><input type="hidden" name="Attachment" value="{AttachmentSaved}" /><xsl:text> </xsl:text>
          </xsl:for-each>
        </td></tr>
      </xsl:if>
      <tr><td></td><td><textarea name="txtBody" rows="16" cols="72"><xsl:if test="Append = 'yes'">
<xsl:text>&#10;&#10;----- Original message -----&#10;From: </xsl:text><xsl:value-of select="To" />
<xsl:text>&#10;Date: </xsl:text><xsl:value-of select="Date" />
<xsl:text>&#10;Subject: </xsl:text><xsl:value-of select="Subject" /><xsl:text>&#10;&#10;</xsl:text>
<xsl:call-template name="lines"><xsl:with-param name="s" select="Text" /></xsl:call-template></xsl:if></textarea></td></tr>
      <tr><td></td><td><input type="submit" value="Send" /></td></tr>
    </table>
  </form>
</xsl:template>
<!-- The text comes with <br> for its line breaks. -->
<xsl:template name="lines">
  <xsl:param name="s" />
  <xsl:choose>
    <xsl:when test="contains($s, '&lt;br&gt;')">
      <xsl:value-of select="substring-before($s, '&lt;br&gt;')" /><xsl:text>&#10;</xsl:text>
      <xsl:call-template name="lines"><xsl:with-param name="s" select="substring-after($s, '&lt;br&gt;')" /></xsl:call-template>
    </xsl:when>
    <xsl:otherwise><xsl:value-of select="$s" /></xsl:otherwise>
  </xsl:choose>
</xsl:template>
</xsl:stylesheet>

<?xml version="1.0"?>
<!-- A page of a folder's messages (ShowMails.aspx) or the search results (SearchResults.aspx): the selected
     messages are deleted, flagged or moved by act() of the page, which passes their UIDs as ctrlArray. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="html" omit-xml-declaration="yes" />
<xsl:template match="/Mails">
  <!-- The page parses this output as a control: Mono compiles it with invalid #line pragmas unless they are off. -->
  <xsl:text disable-output-escaping="yes">&lt;%@ Control LinePragmas="false" %&gt;</xsl:text>
  <div style="background-color: {ConfirmMSGBackColor}; color: {ConfirmMSGTextColor}">
    <xsl:if test="MoveTo">The messages were moved. </xsl:if>
    <xsl:if test="MarkAs">The messages were marked <xsl:value-of select="MarkAs" />. </xsl:if>
    <xsl:if test="Deleted">The messages were deleted. </xsl:if>
    <xsl:if test="MailSent">The message was sent. </xsl:if>
  </div>
  <h4>
    <xsl:choose>
      <xsl:when test="SearchResults | AdvancedSearchResults">Search results <xsl:value-of select="SearchedQuery" /></xsl:when>
      <xsl:otherwise><xsl:value-of select="MailboxName" /> (<xsl:value-of select="MailsCount" />)</xsl:otherwise>
    </xsl:choose>
  </h4>
  <xsl:value-of select="ErrorMSG" />
  <p>
    <a href="javascript:act('DeleteMail.aspx')">Delete</a> |
    <a href="javascript:act('FlagMessage.aspx?markAs=flagged')">Flag</a> |
    <a href="javascript:act('FlagMessage.aspx?markAs=unflagged')">Unflag</a> |
    Move to <select id="moveTarget"><xsl:for-each select="//MailboxNames/MailboxName"><option value="{.}"><xsl:value-of select="." /></option></xsl:for-each></select>
    <a href="javascript:act('MoveTo.aspx?MailboxName=' + encodeURIComponent(document.getElementById('moveTarget').value))">Move</a>
  </p>
  <table width="100%" cellspacing="0" style="border: 1px solid {ShowMailsBorderColor}">
    <xsl:for-each select="//Mail">
      <xsl:variable name="box">
        <xsl:choose>
          <xsl:when test="MailboxNa"><xsl:value-of select="MailboxNa" /></xsl:when>
          <xsl:otherwise><xsl:value-of select="/Mails/MailboxName" /></xsl:otherwise>
        </xsl:choose>
      </xsl:variable>
      <tr>
        <td><xsl:value-of select="CheckBox" disable-output-escaping="yes" /></td>
        <td><xsl:if test="Flagged">!</xsl:if></td>
        <td><xsl:value-of select="From" /></td>
        <td>
          <a href="MessageDetails.aspx?UID={UID}&amp;MailboxName={$box}">
            <xsl:choose>
              <xsl:when test="Status = 'U'"><b><xsl:value-of select="Subject" /></b></xsl:when>
              <xsl:otherwise><xsl:value-of select="Subject" /></xsl:otherwise>
            </xsl:choose>
          </a>
        </td>
        <td><xsl:value-of select="Date" /></td>
        <td><xsl:if test="MailboxNa"><xsl:value-of select="MailboxNa" /></xsl:if></td>
      </tr>
    </xsl:for-each>
  </table>
  <xsl:if test="not(//Mail)"><p>No messages.</p></xsl:if>
  <p>
    <xsl:if test="Back[last()] = 'yes'"><a href="ShowMails.aspx?BackCount={StartCount}">Back</a> </xsl:if>
    <xsl:if test="Next[last()] = 'yes'"><a href="ShowMails.aspx?NextCount={EndCount + 1}">Next</a> </xsl:if>
    <xsl:if test="ShowAllMails[last()] = 'yes'"><a href="ShowMails.aspx?showAllMails=yes">Show all</a></xsl:if>
  </p>
  <script>HideWait();</script>
</xsl:template>
</xsl:stylesheet>

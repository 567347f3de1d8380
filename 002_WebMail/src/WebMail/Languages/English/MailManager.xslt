<?xml version="1.0"?>
<!-- Folders and contacts (MailManager.aspx, inside its server form): create, rename and delete folders;
     list, show, add and remove address-book contacts. ren() and del() of the page fill the hidden fields. -->
<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="html" omit-xml-declaration="yes" />
<xsl:template match="/MailManager">
  <div style="background-color: {ConfirmMSGBackColor}; color: {ConfirmMSGTextColor}">
    <xsl:value-of select="ErrorMSG" />
    <xsl:if test="folderCreated = 'yes'">The folder was created. </xsl:if>
    <xsl:if test="folderRenamed = 'yes'">The folder was renamed. </xsl:if>
    <xsl:if test="folderDeleted = 'yes'">The folder was deleted. </xsl:if>
    <xsl:if test="ContactAdded">The contact was added. </xsl:if>
    <xsl:if test="ContactExists">A contact with this e-mail address exists. </xsl:if>
    <xsl:if test="ContactRemoved">The contact was removed. </xsl:if>
  </div>
  <h4 style="color: {MailManagerMainHeadingFontColor}">Folders</h4>
  <table>
    <xsl:for-each select="MailboxList/Mailbox[MailboxName]">
      <tr>
        <td><xsl:value-of select="MailboxName" /></td><td><xsl:value-of select="MailsCount" /></td>
        <td><input type="submit" value="Rename" title="{MailboxName}" onclick="return ren(this.title)" />
            <input type="submit" value="Delete" title="{MailboxName}" onclick="return del(this.title)" /></td>
      </tr>
    </xsl:for-each>
  </table>
  <input name="txtFolderName" /> <input type="submit" value="Create folder" />
  <input type="hidden" name="txtHiddenFolderName" />
  <input type="hidden" name="txtHiddenNewFolderName" />
  <input type="hidden" name="txtHiddenDeleteFolderName" />
  <h4 style="color: {MailManagerMainHeadingFontColor}">Contacts</h4>
  <table>
    <xsl:for-each select="AddressBook/Contact">
      <tr>
        <td><xsl:value-of select="FirstName" /><xsl:text> </xsl:text><xsl:value-of select="LastName" /></td>
        <td><xsl:value-of select="PrimaryEmail" /></td>
        <td><a href="MailManager.aspx?email={@id}">Show</a> | <a href="MailManager.aspx?option=remove&amp;email={@id}">Remove</a></td>
      </tr>
    </xsl:for-each>
  </table>
  <xsl:for-each select="RequiredContact">
    <table style="border: 1px solid {/MailManager/MailManagerBorderColor}">
      <tr><td>Name</td><td><xsl:value-of select="ReqFirstName" /><xsl:text> </xsl:text><xsl:value-of select="ReqLastName" /></td></tr>
      <tr><td>E-mail</td><td><xsl:value-of select="ReqPrimaryEmail" /></td></tr>
      <tr><td>Address</td><td><xsl:value-of select="ReqAddress" /></td></tr>
      <tr><td>Company</td><td><xsl:value-of select="ReqCompany" /></td></tr>
      <xsl:for-each select="Emails/ReqEmail | ReqPhones/ReqPhone | ReqMobiles/ReqMobile | ReqPagers/ReqPager | ReqFaxes/ReqFax">
        <tr><td><xsl:value-of select="substring-after(name(), 'Req')" /></td><td><xsl:value-of select="." /></td></tr>
      </xsl:for-each>
    </table>
  </xsl:for-each>
  <h4 style="color: {MailManagerMainHeadingFontColor}">New contact</h4>
  <table>
    <tr><td>First name</td><td><input name="txtFirstName" /></td></tr>
    <tr><td>Last name</td><td><input name="txtLastName" /></td></tr>
    <tr><td>E-mail</td><td><input name="txtPrimaryEmail" /></td></tr>
    <tr><td>Address</td><td><input name="txtAddress" /></td></tr>
    <tr><td>Company</td><td><input name="txtCompany" /></td></tr>
    <tr><td><select name="selAddMore0"><option value="0">E-mail</option><option value="1">Phone</option><option value="2">Mobile</option><option value="3">Pager</option><option value="4">Fax</option></select></td>
        <td><input name="txtAddMore0" /></td></tr>
    <tr><td></td><td><input type="submit" value="Add contact" onclick="document.cookie = 'AddMoreLength=0'" /></td></tr>
  </table>
</xsl:template>
</xsl:stylesheet>

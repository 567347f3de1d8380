<%@ Page Language="C#" %>
<html><head><title>Web mail</title></head>
<frameset rows="110,*">
  <frame name="RightHeader" src="RightHeader.aspx" />
  <frameset id="innerFrame" cols="150,*,0,0">
    <frame name="Mailboxes" src="Mailboxes.aspx" />
    <frame name="Content" id="SearchResults" src="ShowMails.aspx" />
    <frame name="MailManager" src="MailManager.aspx" />
    <frame name="CheckUpdates" src="CheckUpdates.aspx" />
  </frameset>
</frameset>
</html>

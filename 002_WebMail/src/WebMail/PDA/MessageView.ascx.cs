/*
 * Shows one mail message on the PDA screens, with links to reply, forward or delete it, to go back
 * to its folder list, and to move to the previous or next message. Page_Load gets the account from
 * session and splits the "id" query value into five parts joined by "---". It loads the message
 * through BaseWebMailActions and fills in the sender, subject, date, attachment links and a body
 * that is always built from plain text. SetViewMsgLinks then pages through the folder list to find
 * the messages on either side of this one, and it may cross page boundaries to do so. The search
 * state is shared with the list screen through the session keys "is_search_msg_list",
 * "look_for_msg_list" and "msg_list_page".
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text.RegularExpressions;
using MailBee;
using MailBee.Mime;

using System.Text;

namespace WebMail.PDA
{
    public class MessageView : System.Web.UI.UserControl
    {
        /// <summary>
        /// Signed-in account taken from session in Page_Load; every later step reads its settings
        /// and passes it to BaseWebMailActions.
        /// </summary>
        protected Account acct;
        protected WebmailResourceManager _resMan;
        /// <summary>
        /// Set only when the message has attachments, and used to build one download link per item.
        /// </summary>
        protected AttachmentCollection AttachmentColl;
        /// <summary>
        /// One-based position of the current message across all pages, computed in SetViewMsgLinks;
        /// for example page 3 with 20 per page and index 4 gives (3-1)*20+4+1 = 45.
        /// </summary>
        private int _curr_msg_seq_id;
        /// <summary>
        /// Starts at 1 but is overwritten by the TryParse of the "page" query value in
        /// SetViewMsgLinks.
        /// </summary>
        private int _pageNum = 1;

        protected HyperLink hlkCurrFolder_top;
        protected HyperLink hlkPrevious;
        protected HyperLink hlkNext;
        protected Label lblFrom;
        protected Label lblDate;
        protected Label lblSubject;
        protected HtmlGenericControl divMessageBodyContainer;
        protected Literal LiteralMessageBody;
        protected HtmlGenericControl attachments;
        protected HyperLink hlkReply;
        protected HyperLink hlkForward;
        protected HyperLink hlkDelete;
        protected HtmlInputText tbLookFor;
        protected HyperLink hlkCurrFolder_bottom;

        /// <summary>
        /// Filled through the out parameter of every GetMessages call, so it holds the value from
        /// the last page fetched.
        /// </summary>
        int _msg_count;
        protected int MsgCount
        {
            get { return _msg_count; }
            set { this._msg_count = value; }
        }

        /// <summary>
        /// Also overwritten by each GetMessages call; the last value becomes the unread count shown
        /// in both folder links.
        /// </summary>
        int _unread_msg_count;
        protected int UnreadMsgCount
        {
            get { return _unread_msg_count; }
            set { this._unread_msg_count = value; }
        }

        protected int PageNum
        {
            get { return this._pageNum; }
            set { this._pageNum = value; }
        }

        /// <summary>
        /// False when the session key is missing; otherwise the stored flag, which the list screen
        /// sets.
        /// </summary>
        protected bool IsSearch
        {
            get
            {
                if (this.Session["is_search_msg_list"] == null)
                {
                    return false;
                }

                return (bool)this.Session["is_search_msg_list"];
            }
        }

        /// <summary>
        /// The search term saved by the list screen, or an empty string when none is stored.
        /// </summary>
        public string LookFor
        {
            get
            {
                if (this.Session["look_for_msg_list"] != null)
                {
                    return (string)this.Session["look_for_msg_list"];
                }

                return String.Empty;
            }
        }

        /// <summary>
        /// Gets the body data.
        /// </summary>
        public string strViewMessageScreenBodyDataForDisplay = null;

        /// <summary>
        /// Runs on every request; it needs "account" in session and an "id" query value, and it
        /// redirects away when either is missing.
        /// </summary>
        protected void Page_Load(object sender, EventArgs e)
        {
            acct = (Account)Session["account"];
            // Response.Redirect ends the request here, so no later code runs with a null account.
            if (acct == null) Response.Redirect("default.aspx?error=1");

            _resMan = new WebmailResourceManagerCreator().CreateResourceManager();
            hlkPrevious.Text = _resMan.GetString("Prev");
            hlkNext.Text = _resMan.GetString("Next");
            hlkReply.Text = _resMan.GetString("Reply");
            hlkForward.Text = _resMan.GetString("Forward");
            hlkDelete.Text = _resMan.GetString("Delete");

            // Expected shape is "msgId---uid---folderId---folderFullName---charset", the same
            // string that SetViewMsgLinks builds for its neighbour links.
            string id = this.Request["id"];
            if (id == null) Response.Redirect("pdawebmail.aspx?screen=list");

            // Go to search if because search field is setted
            if (this.IsPostBack &&
                ((!this.IsSearch && this.tbLookFor.Value.Trim() != String.Empty) ||
                 (this.IsSearch && this.tbLookFor.Value.Trim() != this.LookFor)))
            {
                // A postback whose search box differs from the active search (new text, or a
                // changed term) leaves this view and opens the filtered list instead.
                Response.Redirect("pdawebmail.aspx?screen=list&LookFor=" + Server.UrlEncode(this.tbLookFor.Value.Trim()));
            }
            else
            {
                // On a first load, or when the search text is unchanged, the box repeats the
                // current search term so the next postback can compare against it.
                this.tbLookFor.Value = this.IsSearch ? this.LookFor : String.Empty;
            }
            
            try
            {
                // An id with fewer than five parts or non-numeric numeric parts throws, and the
                // catch below sends the user back to the list.
                string[] idParts = Regex.Split(id, "---");
                int iDmess = Convert.ToInt32(idParts[0]);
                string strUid = idParts[1];
                long idFolder = Convert.ToInt64(idParts[2]);
                string strFolderFullName = idParts[3];
                int overrideCharset = Convert.ToInt32(idParts[4]);

                BaseWebMailActions actions = new BaseWebMailActions(this.acct, this.Page);
                WebMailMessage _wmm = actions.GetMessage(iDmess, strUid, idFolder, strFolderFullName, overrideCharset, false, MessageMode.None);


                string bodyplaintext = _wmm.MailBeeMessage.BodyPlainText;
                string bodyHtml = _wmm.MailBeeMessage.BodyHtmlText;


                // If the plain part is blank, the HTML part is turned into plain text, so both
                // kinds of message go through the same plain-to-HTML conversion for display.
                if (string.IsNullOrEmpty(bodyplaintext.Trim()))
                {
                    //If plaintext is empty, we convert HTML to plaintext
                    bodyplaintext = Utils.ConvertHtmlToPlain(bodyHtml);
                }
                //We then handle the body as a plain text message
                bodyplaintext = Utils.MakeHtmlBodyFromPlainBody(bodyplaintext, false, "");


                
                DateFormatting df = new DateFormatting(this.acct, _wmm.MsgDate);
                // Label.Text is written to the page without encoding, so sender and subject are
                // HTML-encoded first.
                this.lblFrom.Text = Server.HtmlEncode(_wmm.FromMsg.ToString());
                this.lblSubject.Text = Server.HtmlEncode(_wmm.Subject);
                // DateFormatting formats the date according to the account's settings.
                this.lblDate.Text = df.FullDate;

                if (_wmm.Attachments)
                {
                    this.AttachmentColl = _wmm.MailBeeMessage.Attachments;
                    for (int i = 0; i < this.AttachmentColl.Count; i++)
                    {
                        // The link from Utils is prefixed with "../../" before it is used as the
                        // hyperlink target.
                        string strLink = "../../" + Utils.GetAttachmentDownloadLink(this.AttachmentColl[i], false);
                        HyperLink hlkAttach = new HyperLink();
                        hlkAttach.NavigateUrl = strLink;
                        hlkAttach.Text = Server.HtmlEncode(this.AttachmentColl[i].FilenameOriginal);
                        this.attachments.Controls.Add(hlkAttach);


                        // A ", " separator goes between links but not after the last one; three
                        // attachments render as "a, b, c".
                        if (i + 1 != this.AttachmentColl.Count)
                        {
                            Label lblComma = new Label();
                            lblComma.Text = ", ";
                            this.attachments.Controls.Add(lblComma);
                        }

                    }
                }

                // Reply, forward and delete pass on the unchanged five-part id, so the target
                // screens can split it the same way.
                this.hlkReply.NavigateUrl = "../pdawebmail.aspx?screen=new&action=reply&id=" + id;
                this.hlkForward.NavigateUrl = "../pdawebmail.aspx?screen=new&action=forward&id=" + id;
                this.hlkDelete.NavigateUrl = "../pdawebmail.aspx?screen=delete&id=" + id;
                
                // A Literal writes its text as-is; the body here is already HTML produced by
                // MakeHtmlBodyFromPlainBody.
                this.LiteralMessageBody.Text = bodyplaintext;

                // Neighbour links are set last, using the user's page size and the folder looked
                // up by the id's folder part.
                this.SetViewMsgLinks(this.acct.UserOfAccount.Settings.MsgsPerPage, actions, _wmm, actions.GetFolder(idFolder));
            }
            catch (Exception)
            {
                Response.Redirect("pdawebmail.aspx?screen=list");
            }
        }

        /// <summary>
        /// Finds the messages around this one in the current folder listing (filtered by search if
        /// one is active) and sets the Previous/Next links and both folder links. It fetches the
        /// page named by the "page" query value and scans it. If the current message is first on
        /// that page, earlier pages are searched backwards; if it is last, later pages are searched
        /// forwards.
        /// </summary>
        protected void SetViewMsgLinks(short MsgsPerPage, BaseWebMailActions bwml, WebMailMessage _wmm, Folder currentFolder)
        {
            string _prevId = String.Empty;
            string _nextId = String.Empty;


            // Both links start hidden and are shown only when a neighbour is found.
            this.hlkPrevious.Visible = false;
            this.hlkNext.Visible = false;

            // TryParse yields 0 when "page" is missing or not a number, and the check below then
            // clamps it to 1.
            Int32.TryParse(this.Request["page"], out this._pageNum);
            if (this.PageNum < 1)
            {
                this.PageNum = 1;
            }


            // The same search filter is used for every page fetched, so the neighbours come from
            // the list the user was browsing.
            string look_for = this.IsSearch ? this.LookFor : String.Empty;


            WebMailMessageCollection msgColl = bwml.GetMessages(currentFolder.ID, currentFolder.Name, this.PageNum, 0, 0, look_for, 1, out this._msg_count, out this._unread_msg_count);

            bool bCurrentFound = false;
            bool bPrev = false;
            bool bNext = false;

            for (int i = 0; i < msgColl.Count; i++)
            {
                WebMailMessage _msg = msgColl[i];

                if (_msg != null)
                {
                    if (_wmm.IDMsg == _msg.IDMsg)
                    {
                        bCurrentFound = true;
                        // Worked example: PageNum 2, MsgsPerPage 10, i 0 gives position 11.
                        this._curr_msg_seq_id = ((this.PageNum - 1) * MsgsPerPage) + i + 1;

                        // bPrev is still false only when no message came before the current one on
                        // this page, so the previous page or pages must be searched.
                        if (!bPrev)
                        {
                            // Looking for previous message to set up link
                            for (int _iPrevPage = this.PageNum - 1; _iPrevPage > 0; _iPrevPage--)
                            {
                                // Earlier pages are fetched one at a time, nearest first, until
                                // one yields a message.
                                WebMailMessageCollection msgCollLook = bwml.GetMessages(currentFolder.ID, currentFolder.Name, _iPrevPage, 0, 0, look_for, 1, out this._msg_count, out this._unread_msg_count);

                                int CountMsgCollLook = msgCollLook.Count;

                                // The scan runs from the end because the last message of an
                                // earlier page is the one just before the current message.
                                for (int j = CountMsgCollLook - 1; j >= 0; j--)
                                {
                                    WebMailMessage _msg_val = msgCollLook[j];

                                    if (_msg_val != null)
                                    {
                                        bPrev = true;
                                        // Built in the same five-part format Page_Load parses: the
                                        // string UID is used if it is non-empty, otherwise the
                                        // integer UID in invariant culture, and '#' characters are
                                        // removed from the folder name.
                                        _prevId = (_msg_val.IDMsg + "---" + ((_msg_val.StrUid != null) && (_msg_val.StrUid.Length > 0) ? _msg_val.StrUid : _msg_val.IntUid.ToString(System.Globalization.CultureInfo.InvariantCulture)) + "---" + _msg_val.IDFolderDB + "---" + _msg_val.FolderFullName.Replace("#", "") + "---" + _msg_val.OverrideCharset);

                                        this.hlkPrevious.Visible = true;

                                        // The link carries the page where the neighbour was found,
                                        // so viewing it starts its own search from that page.
                                        this.hlkPrevious.NavigateUrl = ("../pdawebmail.aspx?screen=content&id=" + _prevId + "&page=" + _iPrevPage.ToString());

                                        break;
                                    }
                                }

                                // Stops the outer page loop once the inner scan has found a
                                // message.
                                if (bPrev)
                                {
                                    break;
                                }
                            }
                        }
                    }
                    else
                    {
                        // The first message after the current one is the next neighbour, and the
                        // scan stops there.
                        if (bCurrentFound)
                        {
                            bNext = true;

                            _nextId = (_msg.IDMsg + "---" + ((_msg.StrUid != null) && (_msg.StrUid.Length > 0) ? _msg.StrUid : _msg.IntUid.ToString(System.Globalization.CultureInfo.InvariantCulture)) + "---" + _msg.IDFolderDB + "---" + _msg.FolderFullName.Replace("#", "") + "---" + _msg.OverrideCharset);

                            this.hlkNext.Visible = true;
                            this.hlkNext.NavigateUrl = "../pdawebmail.aspx?screen=content&id=" + _nextId + "&page=" + this.PageNum;

                            break;
                        }
                        else
                        {
                            // Get ordered
                            bPrev = true;
                            // Every message before the current one overwrites the previous link,
                            // so the one just before it wins; with the current message at index 3,
                            // index 2 is used.
                            _prevId = (_msg.IDMsg + "---" + ((_msg.StrUid != null) && (_msg.StrUid.Length > 0) ? _msg.StrUid : _msg.IntUid.ToString(System.Globalization.CultureInfo.InvariantCulture)) + "---" + _msg.IDFolderDB + "---" + _msg.FolderFullName.Replace("#", "") + "---" + _msg.OverrideCharset);

                            this.hlkPrevious.Visible = true;
                            this.hlkPrevious.NavigateUrl = "../pdawebmail.aspx?screen=content&id=" + _prevId + "&page=" + this.PageNum;
                        }
                    }

                }
            }

            // When the current message was last on its page, later pages are searched.
            if (!bNext)
            {
                // Total pages come from the folder's MessageCount rounded up; 45 messages at 20
                // per page gives ceil(2.25) = 3.
                int _iTotalPages = (int)Math.Ceiling((double)currentFolder.MessageCount / (double)MsgsPerPage);
                int _iCurrPage = this.PageNum + 1;

                // If PageNum is already the last page, the loop does not run and Next stays
                // hidden.
                while (_iCurrPage <= _iTotalPages)
                {
                    WebMailMessageCollection msgCollLook = bwml.GetMessages(currentFolder.ID, currentFolder.Name, _iCurrPage, 0, 0, look_for, 1, out this._msg_count, out this._unread_msg_count);

                    int CountMsgCollLook = msgCollLook.Count;

                    for (int i = 0; i < CountMsgCollLook; i++)
                    {
                        WebMailMessage _msg_val = msgCollLook[i];

                        if (_msg_val != null)
                        {
                            bNext = true;
                            _nextId = (_msg_val.IDMsg + "---" + ((_msg_val.StrUid != null) && (_msg_val.StrUid.Length > 0) ? _msg_val.StrUid : _msg_val.IntUid.ToString(System.Globalization.CultureInfo.InvariantCulture)) + "---" + _msg_val.IDFolderDB + "---" + _msg_val.FolderFullName.Replace("#", "") + "---" + _msg_val.OverrideCharset);

                            this.hlkNext.Visible = true;
                            this.hlkNext.NavigateUrl = "../pdawebmail.aspx?screen=content&id=" + _nextId + "&page=" + _iCurrPage.ToString();

                            break;
                        }
                    }
                    if (bNext)
                    {
                        break;
                    }

                    _iCurrPage++;
                }
            }


            // Localized folder name, plus the unread count in a span when it is above zero; the
            // count comes from the last GetMessages call above.
            this.hlkCurrFolder_top.Text = Utils.GetLocalizedFolderNameByType(currentFolder) + ((this._unread_msg_count > 0) ? ("&nbsp;(<span class=\"wmpda_number\">" + this._unread_msg_count.ToString() + "</span>)") : "");
            this.hlkCurrFolder_bottom.Text = Utils.GetLocalizedFolderNameByType(currentFolder) + ((this._unread_msg_count > 0) ? ("&nbsp;(<span class=\"wmpda_number\">" + this._unread_msg_count.ToString() + "</span>)") : "");

            // The back link returns to the list page stored in session (1 if none) and keeps the
            // search term when a search is active, rather than using the page this message was
            // found on.
            this.hlkCurrFolder_top.NavigateUrl = "../pdawebmail.aspx?screen=list&f_id=" + currentFolder.ID + ((this.IsSearch) ? ("&LookFor=" + Server.UrlEncode(this.LookFor)) : "") + "&page=" + (this.Session["msg_list_page"] != null ? ((int)this.Session["msg_list_page"]) : 1);
            this.hlkCurrFolder_bottom.NavigateUrl = "../pdawebmail.aspx?screen=list&f_id=" + currentFolder.ID + ((this.IsSearch) ? ("&LookFor=" + Server.UrlEncode(this.LookFor)) : "") + "&page=" + (this.Session["msg_list_page"] != null ? ((int)this.Session["msg_list_page"]) : 1);
        }

        /// <summary>
        /// InitializeComponent runs before base.OnInit; it is empty, so event wiring for this
        /// control comes from the markup.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            base.OnInit(e);
        }

        #region Web Form Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
        }
        #endregion

    }
}

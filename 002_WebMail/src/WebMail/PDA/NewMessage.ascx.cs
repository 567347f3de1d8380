/*
 * Compose screen for the PDA interface, covering new messages, replies, forwards and editing a
 * draft. Page_Load sets the labels from the "action" query value and, on a first load, fills the
 * recipient from an address-book contact or group. For reply, forward and draft edits it also
 * loads the source message by its five-part id to prefill the form. Each forwarded attachment is
 * carried across the postback as a hidden field whose ID holds the temp-file name and whose value
 * holds the original file name. Send and Save both call trySendOrSave, which validates the fields,
 * builds a MailBee MailMessage, reattaches files that resolve inside the session temp folder, and
 * sends the message or saves it to drafts.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Text.RegularExpressions;
using System.IO;
using System.Text;
using MailBee;
using MailBee.Mime;

namespace WebMail.PDA
{
    public class NewMessage : System.Web.UI.UserControl
    {
        protected Account acct;

        protected WebmailResourceManager _resMan;
        protected AttachmentCollection AttachmentColl;

        protected HtmlInputHidden tbFrom;
        protected Label lblPageTitle;
        protected HtmlGenericControl divError;
        protected Label lblError;
        protected HtmlInputText tbToEmail;
        protected HtmlInputText tbSubject;
        protected HtmlTextArea taMessage;
        protected HtmlGenericControl divAttachments;
        protected PlaceHolder hiddenfields;
        protected Button btnSend;
        protected Button btnSave;
        protected Button btnCancel;
        protected HyperLink hlkInbox;

        /// <summary>
        /// Runs on every request; the field prefills below run only on the first load, so text the
        /// user typed is not overwritten on postback.
        /// </summary>
        protected void Page_Load(object sender, System.EventArgs e)
        {
            acct = (Account)Session["account"];
            // Without an account in session the request ends with a redirect to the login page.
            if (acct == null) Response.Redirect("default.aspx?error=1");

            _resMan = new WebmailResourceManagerCreator().CreateResourceManager();
            btnSave.Text = _resMan.GetString("SaveMessage");
            btnSend.Text = _resMan.GetString("SendMessage");
            btnCancel.Text = _resMan.GetString("Cancel");


            // Lowercased so matching ignores case; a missing action becomes "" and falls to the
            // "new message" title.
            string action = (Request["action"] == null) ? "" : Request["action"].ToLower();
            switch (action)
            {
                case "forward":
                    this.lblPageTitle.Text = _resMan.GetString("Forward");
                    break;
                case "reply":
                    this.lblPageTitle.Text = _resMan.GetString("Reply");
                    break;
                case "send_from_drafts":
                    this.lblPageTitle.Text = _resMan.GetString("EditMessage");
                    break;
                default:
                    this.lblPageTitle.Text = _resMan.GetString("NewMessage");
                    break;
            }


            BaseWebMailActions actions = new BaseWebMailActions(this.acct, this.Page);
            Folder inboxFolder = actions.GetFolder(FolderType.Inbox);
            // Inbox link shows the localized folder name plus the unread count in a span when it
            // is above zero.
            this.hlkInbox.Text = Utils.GetLocalizedFolderNameByType(inboxFolder) + ((inboxFolder.UnreadMessageCount > 0) ? ("&nbsp;(<span class=\"wmpda_number\">" + inboxFolder.UnreadMessageCount.ToString() + "</span>)") : "");
            
            
            if (!IsPostBack)
            {
                string contactId = Request.QueryString.Get("contact_id");
                string groupId = Request.QueryString.Get("group_id");

                int iContactId = -1;
                int iGroupId = -1;
                
                // The contact id must parse and be positive before the address book is asked for
                // it.
                if (contactId != null && Int32.TryParse(contactId, out iContactId) && iContactId > 0)
                {
                    AddressBookContact contact = actions.GetContact(iContactId);

                    if (contact != null)
                    {
                        tbToEmail.Value = contact.HEmail;
                    }
                }
                
                // This runs after the contact block, so when both ids are given the group's
                // addresses replace the contact's.
                if (groupId != null && Int32.TryParse(groupId, out iGroupId) && iGroupId > 0)
                {
                    AddressBookGroup group = actions.GetGroup(iGroupId);

                    if (group != null)
                    {
                        List<string> addresses = new List<string>();
                        
                        foreach (AddressBookContact c in group.Contacts)
                        {
                            addresses.Add(c.HEmail);
                        }
                        
                        // Addresses are joined with "; "; two contacts give "a@x; b@y".
                        tbToEmail.Value = string.Join("; ", addresses.ToArray());
                    }
                }
            }
            
            
            if ((!IsPostBack) && (action.Equals("reply") || action.Equals("forward") || action.Equals("send_from_drafts")))
            {

                string id = Request.QueryString.Get("id");
                // A reply, forward or draft edit without an id goes back to the list.
                if (id == null)
                    Response.Redirect("pdawebmail.aspx?screen=list");

                // If parsing the id or loading the source message throws, the form keeps whatever
                // was filled so far and the page still renders.
                try
                {

                    // Same five-part "msgId---uid---folderId---folderFullName---charset" id that
                    // the message view builds.
                    string[] idParts = Regex.Split(id, "---");
                    int iDmess = Convert.ToInt32(idParts[0]);
                    string strUid = idParts[1];
                    long idFolder = Convert.ToInt64(idParts[2]);
                    string strFolderFullName = idParts[3];
                    int overrideCharset = Convert.ToInt32(idParts[4]);
                    WebMailMessage _wmm = actions.GetMessage(iDmess, strUid, idFolder, strFolderFullName, overrideCharset, false, MessageMode.None);

                    if (action.Equals("send_from_drafts"))
                    {
                        // Editing a draft copies its recipients, trimmed plain body and subject
                        // unchanged.
                        tbToEmail.Value = _wmm.MailBeeMessage.To.AsString;
                        taMessage.Value = _wmm.MailBeeMessage.BodyPlainText.Trim();
                        tbSubject.Value = _wmm.MailBeeMessage.Subject;
                    }

                    if (action.Equals("reply"))
                    {
                        // A reply goes to the original sender with a localized "Re" prefix; the
                        // body is left empty.
                        tbToEmail.Value = _wmm.FromMsg.AsString;
                        tbSubject.Value = this._resMan.GetString("Re") + ": " + _wmm.MailBeeMessage.Subject;
                    }

                    if (action.Equals("forward"))
                    {
                        // A forward quotes the original as plain text, then a newline and the
                        // account signature; the recipient is left for the user.
                        taMessage.Value = Utils.GetMessagePlainReplyToBody(this.acct, _wmm.MailBeeMessage).Trim() + "\n" + this.acct.Signature;
                        tbSubject.Value = this._resMan.GetString("Fwd") + ": " + _wmm.MailBeeMessage.Subject;
                    }

                    if (_wmm.Attachments)
                    {
                        // Attachments are carried over for forwards and drafts only, not for
                        // replies.
                        if (action.Equals("forward") || action.Equals("send_from_drafts"))
                        {
                            this.AttachmentColl = _wmm.MailBeeMessage.Attachments;
                            for (int i = 0; i < this.AttachmentColl.Count; i++)
                            {
                                Label lblAttachmentName = new Label();
                                HiddenField hf = new HiddenField();
                                lblAttachmentName.Text = Server.HtmlEncode(this.AttachmentColl[i].FilenameOriginal);
                                this.divAttachments.Controls.Add(lblAttachmentName);

                                if (i + 1 != this.AttachmentColl.Count)
                                {
                                    Label lblComma = new Label();
                                    lblComma.Text = ", ";
                                    this.divAttachments.Controls.Add(lblComma);
                                }

                                // The posted form key for this field gets the naming-container
                                // prefix, which is why trySendOrSave looks for "attachments[" with
                                // Contains and cuts the name out between the brackets.
                                hf.ID = "attachments[" + this.AttachmentColl[i].SavedAs + "]";
                                hf.Value = this.AttachmentColl[i].FilenameOriginal;

                                this.hiddenfields.Controls.Add(hf);
                            }
                        }
                    }

                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Saves to drafts; success goes back to the message list, and failure stays on the form
        /// with an error.
        /// </summary>
        protected void btnSave_OnClick(object sender, System.EventArgs e)
        {
            bool toRet = this.trySendOrSave("save");


            if (toRet)
            {
                this.RedirectToMessageList();
            }
            else
            {
                this.divError.Visible = true;
                this.lblError.Text = _resMan.GetString("PROC_CANT_SAVE_MSG");
            }
        }
        /// <summary>
        /// Sends the message; success goes back to the message list, and failure stays on the form
        /// with an error.
        /// </summary>
        protected void btnSend_OnClick(object sender, System.EventArgs e)
        {
            bool toRet = this.trySendOrSave("send");

            if (toRet)
            {
                this.RedirectToMessageList();
            }
            else
            {
                this.divError.Visible = true;
                this.lblError.Text = _resMan.GetString("PROC_CANT_SEND_MSG");
            }
        }

        protected void btnCancel_OnClick(object sender, System.EventArgs e)
        {
            this.RedirectToMessageList();
        }

        /// <summary>
        /// Rebuilds the list URL from session: folder id (-1 if none), page if stored, and LookFor
        /// only when the search flag is true and a term exists; folder 5, page 2, no search gives
        /// "pdawebmail.aspx?screen=list&amp;f_id=5&amp;page=2".
        /// </summary>
        private void RedirectToMessageList()
        {
            Response.Redirect("pdawebmail.aspx?screen=list&f_id=" + ((this.Session["msg_list_f_id"] == null) ? "-1" : this.Session["msg_list_f_id"].ToString()) +
                ((this.Session["msg_list_page"] == null) ? "" : ("&page=" + this.Session["msg_list_page"].ToString())) +
                (((this.Session["is_search_msg_list"] == null) || (!(bool)this.Session["is_search_msg_list"])) ? "" : (this.Session["look_for_msg_list"] == null) ? "" : ("&LookFor=" + Server.UrlEncode(this.Session["look_for_msg_list"].ToString()))));
        }

        /// <summary>
        /// Returns false when a required field is empty or when any step throws, and true after the
        /// message is sent or saved. Any mode other than "save" sends.
        /// </summary>
        private bool trySendOrSave(string mode)
        {
            bool bSave = mode.Equals("save") ? true : false;
            if (this.verificateFields())
            {
                try
                {
                    BaseWebMailActions actions = new BaseWebMailActions(this.acct, this.Page);

                    // When editing a draft, the first part of the id becomes the message id, so
                    // the new message carries the draft's id; otherwise -1 means no id is set.
                    int idMsg = (Request["action"] == "send_from_drafts") ? Convert.ToInt32(Regex.Split(Request["id"], "---")[0]) : -1;
                    string from = acct.Email;
                    string to = this.tbToEmail.Value;
                    string subj = this.tbSubject.Value;
                    DateTime date = DateTime.Now;

                    // Charset is the header name of the user's default outgoing code page.
                    string chset = Utils.GetEncodingByCodePage(this.acct.UserOfAccount.Settings.DefaultCharsetOut).HeaderName;

                    string body = this.taMessage.Value;

                    MailMessage mmsg = new MailMessage();
                    mmsg.From = EmailAddress.Parse(from);
                    bool bDiscardAdded = false;
                    // The recipient text is parsed into a MailBee address collection; a parse
                    // failure lands in the catch and returns false.
                    EmailAddressCollection to_coll = EmailAddressCollection.Parse(to);

                    mmsg.To = to_coll;

                    mmsg.Subject = subj;
                    mmsg.Date = date;
                    mmsg.Charset = chset;

                    mmsg.Priority = MailBee.Mime.MailPriority.Normal;

                    mmsg.BodyPlainText = body;

                    // Walks every posted key to collect the attachment hidden fields written by
                    // Page_Load.
                    for (int i = 0; i < this.Request.Form.AllKeys.Length; i++)
                    {
                        if (this.Request.Form.AllKeys[i].Contains("attachments["))
                        {
                            string strAttachmentFileName = this.Request.Form[this.Request.Form.AllKeys[i]];

                            // A key such as "prefix$attachments[f1.tmp]" splits on "[" to
                            // "f1.tmp]", then on "]" to "f1.tmp".
                            string[] arrVals = Regex.Split(this.Request.Form.AllKeys[i], Regex.Escape("["));
                            string strAttachmentSavedNameOnDisk = arrVals[1];
                            arrVals = Regex.Split(strAttachmentSavedNameOnDisk, Regex.Escape("]"));
                            strAttachmentSavedNameOnDisk = arrVals[0];

                            string tempFolder = Utils.GetTempFolderName(Session);
                            strAttachmentSavedNameOnDisk = Path.Combine(tempFolder, strAttachmentSavedNameOnDisk);
                            // Names that resolve outside the session temp folder, such as ones
                            // containing "..", are skipped.
                            if (!IsInsideFolder(tempFolder, strAttachmentSavedNameOnDisk))
                            {
                                continue;
                            }
                            // The file on disk is attached under its original file name.
                            mmsg.Attachments.Add(strAttachmentSavedNameOnDisk, strAttachmentFileName);
                        }
                    }

                    WebMailMessage wmm = new WebMailMessage(acct);

                    // Wraps the MailBee message in the account's WebMailMessage type used by
                    // BaseWebMailActions.
                    wmm.Init(mmsg, ((wmm.StrUid != null) && (wmm.StrUid.Length > 0)), null);

                    if (idMsg != -1)
                    {
                        wmm.IDMsg = idMsg;
                    }

                    // Contact frequencies are updated before the send or save, so they count even
                    // if that call then throws.
                    actions.IncrementContactsFrequency(wmm.ToMsg);

                    if (bSave)
                    {
                        actions.SaveMessageToDrafts(wmm);
                    }
                    else
                    {
                        actions.SendMessage(wmm, false);
                    }

                    if (bDiscardAdded)
                    {
                        this.Session["report_text"] = "To prevent abuse, no more than 3 e-mail addresses per message is allowed in this demo. All addresses except the first 3 have been discarded.";
                    }
                    else
                    {
                        // The report text is stored in session for the next screen to show after
                        // the redirect.
                        this.Session["report_text"] = this._resMan.GetString("ReportMessageSent");
                    }
                    return true;
                }
                catch (Exception)
                {
                    return false;
                }
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Both paths are made absolute. The base is given exactly one trailing separator, so
        /// "C:\temp2\x" does not count as inside "C:\temp". The comparison ignores case, and an
        /// empty folder means the current directory.
        /// </summary>
        private static bool IsInsideFolder(string folder, string filePath)
        {
            string baseFull = Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string full = Path.GetFullPath(filePath);
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// All three fields must be non-empty; whitespace-only text counts as filled.
        /// </summary>
        private bool verificateFields()
        {
            if (this.tbToEmail.Value == String.Empty ||
                this.tbSubject.Value == String.Empty ||
                this.taMessage.Value == String.Empty)
            {
                return false;
            }
            return true;
        }
        protected override void OnInit(EventArgs e)
        {
            //
            // CODEGEN: This call is required by the ASP.NET Web Form Designer.
            //
            InitializeComponent();
            // InitializeComponent runs before base.OnInit; it is empty, so event wiring comes from
            // the markup.
            base.OnInit(e);
        }
        #region Web Form Designer generated code
        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
        }
        #endregion
    }
}

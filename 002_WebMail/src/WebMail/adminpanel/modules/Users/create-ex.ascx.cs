/*
 * Admin control that creates a user account with explicit incoming and outgoing server settings in
 * the domain chosen in the session. On first load the server fields are filled from a new Domain
 * object's defaults. On submit the form values are parsed and passed to CreateUser, which checks
 * sub-admin rights, creates the user and account, and applies the mailbox limit and layout.
 * Success stores a report message in the session and redirects to the users list. Failure stores
 * this control in session state and shows the error on the page.
 */
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using MailBee.Mime;

using WebMail;

namespace WebMail.adminpanel.modules.Users
{
    /// <summary>
    /// Summary description for create_ex.
    /// </summary>
    public class create_ex : System.Web.UI.UserControl
    {
        protected HtmlInputText txtNewEmail;
        protected HtmlInputPassword txtNewPassword;
        
        protected HtmlInputText txtIncomingMailLogin;
        protected HtmlSelect selIncomingMailProtocol;
        protected HtmlInputText txtIncomingMailHost;
        protected HtmlInputText txtIncomingMailPort;
        protected HtmlInputCheckBox chIncomingUseSSL;
        protected HtmlInputText txtOutgoingMailLogin;
        protected HtmlInputText txtOutgoingMailPassword;
        protected HtmlInputText txtOutgoingMailHost;
        protected HtmlInputText txtOutgoingMailPort;
        protected HtmlInputCheckBox chOutgoingUseSSL;
        protected HtmlInputCheckBox chOutgoingAuth;

        protected Button SubmitButton;

        /// <summary>
        /// Stays -1 until CreateUser succeeds, then holds the new account's ID.
        /// </summary>
        protected int _id_acct = -1;
        public int AccountID
        {
            get { return _id_acct; }
            set { _id_acct = value; }
        }

        /// <summary>
        /// Raw selected-domain value from session state; SubmitButton_Click parses a domain name
        /// out of it.
        /// </summary>
        protected string _selectedDomain = string.Empty;

        protected bool _mailing_list = false;
        /// <summary>
        /// When true, the account is created as a mailing list and the typed password is ignored.
        /// </summary>
        public bool MailingList
        {
            get { return _mailing_list; }
            set { _mailing_list = value; }
        }

        protected void Page_Load(object sender, System.EventArgs e)
        {
            // The session must hold selectedDomain, because ToString on a missing value would
            // throw.
            _selectedDomain = AdminPanelUtils.LoadState("selectedDomain", Page.Session).ToString();

            Page.Form.Attributes["autocomplete"] = "off";

            Domain objDomain = new Domain();
            // Defaults are set only on the first request, so values typed before a postback are
            // kept.
            if (!Page.IsPostBack)
            {
                txtIncomingMailHost.Value = objDomain.MailIncomingHost;
                txtIncomingMailPort.Value = objDomain.MailIncomingPort.ToString();
                chIncomingUseSSL.Checked = objDomain.MailIncomingUseSSL;
                txtOutgoingMailHost.Value = objDomain.MailOutgoingHost;
                txtOutgoingMailPort.Value = objDomain.MailOutgoingPort.ToString();
                chOutgoingUseSSL.Checked = objDomain.MailOutgoingUseSSL;
                if (objDomain.MailOutgoingAuthentication == SMTPAuthType.AuthCurrentUser)
                {
                    chOutgoingAuth.Checked = true;
                }
                // Option order matters: index 0 is IMAP4 and index 1 is POP3, the same mapping
                // SubmitButton_Click reads back. Any other protocol leaves the markup's default
                // selection.
                if (objDomain.MailIncomingProtocol == IncomingMailProtocol.Imap4)
                {
                    selIncomingMailProtocol.Items[0].Selected = true;
                }
                else if (objDomain.MailIncomingProtocol == IncomingMailProtocol.Pop3)
                {
                    selIncomingMailProtocol.Items[1].Selected = true;
                }
            }

            if (!Page.IsPostBack)
            {
                user_create ctrl = (user_create)AdminPanelUtils.LoadState("xmail_create_control", Page.Session);
            }
        }

        /// <summary>
        /// Returns false without creating anything when the domain id does not load, the sub-admin
        /// does not own the domain, or User.CreateUser gives null. An id of 0 or less uses a new
        /// Domain object instead of a stored one. A WebMailException from account creation is
        /// logged, the new user is deleted and the exception is rethrown.
        /// </summary>
        protected bool CreateUser(int id_domain, string email, string login, string password, bool mlist, IncomingMailProtocol mail_incoming_protocol, string mail_incoming_host, int mail_incoming_port, string mail_outgoing_host, string mail_outgoing_login, string mail_outgoing_password, int mail_outgoing_port, SMTPAuthType mail_outgoing_authentication)
        {
            Domain domain = (id_domain > 0) ? Domain.GetDomain(id_domain) : new Domain();
            Settings settings = new SettingsCreator().Create();
            if (domain != null)
            {
                if (!AdminPanelUtils.IsSuperAdmin(this.Page.Session))
                {
                    int nAdminID = -1;
                    // Sub-admins may add users only to their own domains. A missing or non-numeric
                    // AdminID such as "abc" parses to 0, because TryParse overwrites the -1, so
                    // ownership is checked for admin 0.
                    string saAdminID = this.Page.Session["AdminID"] != null ? this.Page.Session["AdminID"].ToString() : "";
                    int.TryParse(saAdminID, out nAdminID);
                    if (!Subadmin.IsSubadminDomain(nAdminID, domain.ID))
                        return false;
                }

                User newUser = User.CreateUser();
                if (newUser != null)
                {
                    try
                    {
                        Account newAccount = newUser.CreateAccount(
                            true, false, /* updateToExisting, serverSideSieveSupport */
                            email, /* email */
                            mail_incoming_protocol, mail_incoming_host, login, password,/* incoming protocoll, host, login & password */
                            mail_incoming_port, /* incoming port */ mail_outgoing_host, mail_outgoing_login, mail_outgoing_password,/* outgoing host, login & password */
                            mail_outgoing_port, mail_outgoing_authentication, /* outgoing port and authentication */
                            "", 	/* accountDesc */
                            DefaultOrder.DateDesc, false, /* DefaultOrder, MailCheckOnStart */
                            MailMode.LeaveMessagesOnServer, 10, /* incoming mail processing, messages on page */
                            string.Empty, SignatureType.Plain, SignatureOptions.DontAddSignature, /* FriendlyName, signature type, options */
                            "/",  /*FolderSync*/ 0, /*FolderSyncType*/ FolderSyncType.DirectMode /*SyncType*/,
                            /*FolderSyncAllOnDemand*/ 0, /*MailingList*/ mlist, /*MailingListMaxMsgSize*/ -1, ""  /*MailingListSubject*/);

                        _id_acct = newAccount.ID;

                        // The mailbox limit comes from the global webmail settings and the layout
                        // from the domain. The account is saved again only when the user settings
                        // are present.
                        if (newAccount.UserOfAccount != null &&
                            newAccount.UserOfAccount.Settings != null)
                        {
                            newAccount.UserOfAccount.Settings.MailboxLimit = settings.Webmail.MailboxSizeLimit;
                            newAccount.UserOfAccount.Settings.Layout = domain.Layout;
                            newAccount.Update(true);
                        }
                        return true;
                    }
                    catch (WebMailException ex)
                    {
                        Log.WriteException(ex);
                        // Removes the user created above so a failed account does not leave an
                        // orphan user behind.
                        newUser.Delete();
                        throw;
                    }
                }
            }
            return false;
        }
        protected void SubmitButton_Click(object sender, System.EventArgs e)
        {
            bool bRedirect = false;
            bool bCreated = false;
            try
            {
                // Mailing lists have no typed password, so a fixed placeholder is sent instead.
                string password = "*******";
                if (!MailingList)
                {
                    password = txtNewPassword.Value;
                }

                // Any selection other than index 1, including none (-1), ends up as IMAP4.
                IncomingMailProtocol protocol = IncomingMailProtocol.Imap4;
                if (selIncomingMailProtocol.SelectedIndex == 0) 
                {
                    protocol = IncomingMailProtocol.Imap4;
                }
                else if (selIncomingMailProtocol.SelectedIndex == 1) 
                {
                    protocol = IncomingMailProtocol.Pop3;
                }
                    
                // If the parsed domain name is not found, 0 is passed and CreateUser falls back to
                // a new Domain object.
                Domain selected = Domain.LoadFromDb(AdminPanelUtils.ParseSelectedValue(_selectedDomain).Name);
                // int.Parse throws on an empty or non-numeric port such as "abc", and the catch
                // below turns that into a page error.
                bCreated = CreateUser(
                    (selected != null) ? selected.ID : 0, 
                    txtNewEmail.Value, txtIncomingMailLogin.Value, password, MailingList,
                    protocol, txtIncomingMailHost.Value, int.Parse(txtIncomingMailPort.Value),
                    txtOutgoingMailHost.Value, txtOutgoingMailLogin.Value, txtOutgoingMailPassword.Value,
                    int.Parse(txtOutgoingMailPort.Value), (chOutgoingAuth.Checked) ? SMTPAuthType.AuthCurrentUser : SMTPAuthType.AuthNone);

                AdminPanelUtils.SaveState("xmail_create_control", null, Page.Session);

                bRedirect = bCreated;
            }
            catch(System.Exception ex)
            {
                Log.WriteException(ex);
                AdminPanelUtils.SaveState("xmail_create_control", this, Page.Session);
                AdminPanelUtils.SetPageErrorMessage(this.Page, "Failed to create new user account. <br />" + ex.Message);
            }

            // Redirects only when CreateUser returned true. A false result, such as a denied
            // sub-admin, leaves the admin on this page.
            if (bRedirect)
            {
                if (!bCreated )
                {
                    AdminPanelUtils.SaveState("SessPageErrorMessage", "User couldn't be created because max number of users allowed by your license exceeded.", Page.Session);
                }
                else
                {
                    AdminPanelUtils.SaveState("SessPageReportMessage", "Create successful!", Page.Session);
                }
                // Passing false keeps the response from being ended, so no ThreadAbortException is
                // raised inside the handler.
                Response.Redirect( "default.aspx?mid=Users", false );
            }
        }
    }
}

/*
 * PDA settings screen for the 12- or 24-hour time format and for choosing which calendars are
 * active. Page_Load does all the work on every request: it loads the user's calendars, and if the
 * Save button's key is in the request, it stores a changed time format and switches calendars
 * whose checkbox state differs from the stored flag. It then reloads the calendars and rebuilds
 * the checkbox table from fresh data, so the page shows the saved state. The checkbox IDs
 * "cbx_for_cal_id_<id>" tie the rendered controls to the form keys read on the next save.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;


namespace WebMail.PDA
{
    public class Settings : System.Web.UI.UserControl
    {
        /// <summary>
        /// Resource manager for the localized button and empty-list texts.
        /// </summary>
        protected WebmailResourceManager _manager;

        protected HtmlInputCheckBox cbx_time_format;
        protected HtmlTable calendarsTable;
        protected HtmlGenericControl divNoItem;
        protected Label lblNoItem;
        protected Button btnSave;
        protected Button btnCancel;
        protected HyperLink hlkInbox;

        /// <summary>
        /// Handles the save inside the load step rather than in a click handler, reading the raw
        /// form values because the calendar checkboxes are created only later in this method.
        /// </summary>
        protected void Page_Load(object sender, System.EventArgs e)
        {
            Account acct = (Account)Session["account"];
            if (acct == null) Response.Redirect("default.aspx?error=1");
            _manager = new WebmailResourceManagerCreator().CreateResourceManager();
            btnSave.Text = _manager.GetString("Save");
            btnCancel.Text = _manager.GetString("Cancel");
            BaseWebMailActions actions = new BaseWebMailActions(acct, this.Page);


            Folder inboxFolder = actions.GetFolder(FolderType.Inbox);
            this.hlkInbox.Text = Utils.GetLocalizedFolderNameByType(inboxFolder) + ((inboxFolder.UnreadMessageCount > 0) ? ("&nbsp;(<span class=\"wmpda_number\">" + inboxFolder.UnreadMessageCount.ToString() + "</span>)") : "");

            // Calendar rows come from the calendar module's DBHelper, keyed by the account's user
            // id.
            Calendar_NET.DBHelper dbh = new Calendar_NET.DBHelper();

            DataTable dt = dbh.SelectCalendarsDTByUserId(acct.IDUser.ToString());
            // Save is detected by the button's UniqueID being present in the request.
            bool btnSave_is_pressed = ((Request[this.btnSave.UniqueID] == null) ? false : true);
            
            if (btnSave_is_pressed)
            {
                // The time format is written only when the checkbox disagrees with the stored
                // value (checked means 24-hour); every other setting is passed back unchanged.
                if ((cbx_time_format.Checked && acct.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F12) ||
                    (!cbx_time_format.Checked && acct.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F24))
                {
                    actions.UpdateSettings(acct.UserOfAccount.Settings.AllowDhtmlEditor, acct.UserOfAccount.Settings.DefaultCharsetInc, acct.UserOfAccount.Settings.DefaultCharsetOut, acct.UserOfAccount.Settings.DefaultDateFormat, acct.UserOfAccount.Settings.DefaultLanguage, acct.UserOfAccount.Settings.DefaultSkin, acct.UserOfAccount.Settings.DefaultTimeZone, acct.UserOfAccount.Settings.MsgsPerPage, acct.UserOfAccount.Settings.ContactsPerPage, (byte)acct.UserOfAccount.Settings.ViewMode, ((cbx_time_format.Checked) ? TimeFormats.F24 : TimeFormats.F12), acct.UserOfAccount.Settings.AutoCheckmailInterval);
                }

                foreach (DataRow _row in dt.Rows)
                {
                    int calendar_id = Convert.ToInt32(_row["calendar_id"]);
                    bool calendar_active = Convert.ToBoolean(_row["calendar_active"]);
                    // Rebuilds the posted name of the calendar's dynamic checkbox: this control's
                    // UniqueID, "$", then the checkbox ID used below.
                    string checkbox_value = this.UniqueID + "$" + "cbx_for_cal_id_" + calendar_id.ToString();
                    // Unchecked boxes are not posted, so a missing key means inactive; only
                    // calendars whose state changed are updated.
                    if (Request[checkbox_value] != null && (!calendar_active))
                    {
                        dbh.UpdateCalendarActive(calendar_id.ToString(), true);
                    }
                    if (Request[checkbox_value] == null)
                    {
                        if (calendar_active)
                        {
                            dbh.UpdateCalendarActive(calendar_id.ToString(), false);
                        }
                    }
                }
                
            }
            // Read again after the updates so the table below shows the stored values.
            dt = dbh.SelectCalendarsDTByUserId(acct.IDUser.ToString());

            // Checked only when the stored format is 24-hour.
            this.cbx_time_format.Checked = ((acct.UserOfAccount.Settings.DefaultTimeFormat != TimeFormats.F24) ? false : true);

            if (dt.Rows.Count > 0)
            {
                foreach (DataRow _row in dt.Rows)
                {
                    HtmlTableRow trTitle = new HtmlTableRow();
                    HtmlTableCell tdTitle = new HtmlTableCell();
                    CheckBox cbxCalendarName = new CheckBox();
                    
                    // This ID must match the key built in the save loop above, or changes would
                    // not be picked up.
                    cbxCalendarName.ID = "cbx_for_cal_id_" + _row["calendar_id"].ToString();
                    // The calendar name is converted from its database form before display.
                    cbxCalendarName.Text = WebMail.Utils.ConvertFromDBString(null, _row["calendar_name"].ToString());
                    // The label colour comes from the calendar's colour id through
                    // getNumberOfColor.
                    cbxCalendarName.LabelAttributes.CssStyle["color"] = getNumberOfColor(Convert.ToInt32(_row["calendar_color"])); ;
                    cbxCalendarName.Checked = Convert.ToBoolean(_row["calendar_active"]);
                    tdTitle.ColSpan = 3;
                    tdTitle.Attributes["class"] = "wmpda_list_item";
                    tdTitle.Controls.Add(cbxCalendarName);
                    trTitle.Controls.Add(tdTitle);
                    calendarsTable.Controls.Add(trTitle);
                }
                divNoItem.Visible = false;
            }
            else
            {
                // With no calendars, the table stays empty and a localized "no items" line is
                // shown.
                divNoItem.Visible = true;
                this.lblNoItem.Text = _manager.GetString("CalendarSettingsNullLine");
            }
        }

        /// <summary>
        /// Builds the list URL with the same session rules as the compose screen: folder id (-1 if
        /// none), stored page, and LookFor only for an active search with a term.
        /// </summary>
        protected void btnCancel_OnClick(object sender, EventArgs e)
        {
            Response.Redirect("pdawebmail.aspx?screen=list&f_id=" + ((this.Session["msg_list_f_id"] == null) ? "-1" : this.Session["msg_list_f_id"].ToString()) +
                ((this.Session["msg_list_page"] == null) ? "" : ("&page=" + this.Session["msg_list_page"].ToString())) +
                (((this.Session["is_search_msg_list"] == null) || (!(bool)this.Session["is_search_msg_list"])) ? "" : (this.Session["look_for_msg_list"] == null) ? "" : ("&LookFor=" + Server.UrlEncode(this.Session["look_for_msg_list"].ToString()))));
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

        /// <summary>
        /// Maps a calendar colour id to a CSS hex colour for the label; ids 1 to 12 and 15 have
        /// their own values, and any other id, such as 0, 13 or 14, gets the same value as id 1.
        /// </summary>
        public string getNumberOfColor(int color_id)
        {
            string toRet = String.Empty;
            switch (color_id)
            {
                case 1: // We're Pink/Orange
                    {
                        toRet = "#ef9554";
                        break;
                    }
                case 2:// We're red
                    {
                        toRet = "#f58787";
                        break;
                    }
                case 3: //We're Turquoise
                    {
                        toRet = "#6fd0ce";
                        break;
                    }
                case 4: //We're Baby blue
                    {
                        toRet = "#90bbe0";
                        break;
                    }
                case 5: // We're purple
                    {
                        toRet = "#baa2f3";
                        break;
                    }
                case 6: // We're pink
                    {
                        toRet = "#f68bcd";
                        break;
                    }
                case 7: // We're Purple/Pink
                    {
                        toRet = "#d987da";
                        break;
                    }
                case 8: // We're Green
                    {
                        toRet = "#4affb8";
                        break;
                    }
                case 9: // We're Slateblue
                    {
                        toRet = "#9f9fff";
                        break;
                    }
                case 10: // We're Mediumturquoise
                    {
                        toRet = "#5cc9c9";
                        break;
                    }
                case 11: // We're Mediumseagreen
                    {
                        toRet = "#76cb76";
                        break;
                    }
                case 12: // We're Darkgray
                    {
                        toRet = "#aec9c9";
                        break;
                    }
                case 15: // We're Dimgray
                    {
                        toRet = "#797979";
                        break;
                    }

                default: // We're sorry, but you have a bad color!
                    {
                        toRet = "#ef9554";
                        break;
                    }
            }
            return toRet;
        }
    }
}

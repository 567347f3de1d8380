/*
 * Lets a user set the 24-hour time format and choose active calendars. Each load needs an account
 * in session, localizes the buttons, builds the Inbox link and reads the user's calendars. When
 * the Save button posted the form, it writes the time format if it changed and sets each
 * calendar's active flag from the posted checkboxes. It then reads the calendars again and builds
 * a checkbox row for each one, so the table shows the stored state.
 */
using System;
using System.Data;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Calendar_NET;

namespace WebMail.PDA
{
	public class PDASettings : System.Web.UI.UserControl
	{
		protected HtmlInputCheckBox cbx_time_format;
		protected HtmlTable calendarsTable;
		protected HtmlGenericControl divNoItem;
		protected Label lblNoItem;
		protected Button btnSave;
		protected Button btnCancel;
		protected HyperLink hlkInbox;

		protected WebmailResourceManager _manager = null;

		protected void Page_Load(object sender, System.EventArgs e)
		{
			Account account = (Account)Session["account"];
			if (account == null)
			{
				// Response.Redirect without an endResponse argument ends the response, so nothing
				// below runs without an account.
				Response.Redirect("default.aspx?error=1");
			}

			_manager = new WebmailResourceManagerCreator().CreateResourceManager();

			btnSave.Text = _manager.GetString("Save");
			btnCancel.Text = _manager.GetString("Cancel");

			BaseWebMailActions actions = new BaseWebMailActions(account, this.Page);
			Folder inboxFolder = actions.GetFolder(FolderType.Inbox);
			// The unread count is appended only when it is above zero. For example, 3 unread gives
			// the folder name followed by "&nbsp;(<span class="wmpda_number">3</span>)".
			hlkInbox.Text = Utils.GetLocalizedFolderNameByType(inboxFolder) + (inboxFolder.UnreadMessageCount > 0 ? "&nbsp;(<span class=\"wmpda_number\">" + inboxFolder.UnreadMessageCount.ToString() + "</span>)" : "");

			DBHelper helper = new DBHelper();
			System.Data.DataTable dt = helper.SelectCalendarsDTByUserId(Convert.ToString(account.IDUser));

			// Save is detected from the form value posted under the button's UniqueID, and that
			// value is present only when this button submitted the form.
			if (Request[btnSave.UniqueID] != null)
			{
				// The settings are written only when the checkbox differs from the stored format.
				// Checked means F24, so a write happens when it is checked while F12 is stored, or
				// unchecked while F24 is stored.
				if (
					(cbx_time_format.Checked && account.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F12) ||
					(!cbx_time_format.Checked && account.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F24)
					)
				{
					// Every other setting is passed back as stored, so only the time format
					// changes.
					actions.UpdateSettings(
						account.UserOfAccount.Settings.DefaultDateFormat,
						account.UserOfAccount.Settings.DefaultLanguage,
						account.UserOfAccount.Settings.DefaultSkin,
						account.UserOfAccount.Settings.DefaultTimeZone,
						account.UserOfAccount.Settings.MsgsPerPage,
						account.UserOfAccount.Settings.ContactsPerPage,
						(byte)account.UserOfAccount.Settings.Layout,
						(cbx_time_format.Checked ? TimeFormats.F24 : TimeFormats.F12),
						account.UserOfAccount.Settings.AutoCheckmailInterval);
				}

				foreach (DataRow row in dt.Rows)
				{
					int id = Convert.ToInt32(row["calendar_id"]);

					bool calAct = Convert.ToBoolean(row["calendar_active"]);

					// This name must match the posted name of the checkboxes built below. For
					// calendar 7 it is UniqueID + ":cbx_for_cal_id_7". An unchecked checkbox posts
					// nothing, so a missing value means inactive.
					string cbx_name = UniqueID + ":cbx_for_cal_id_" + id.ToString();

					// The database is written only when the posted state differs from the stored
					// flag.
					if (Request[cbx_name] != null && !calAct)
					{
						helper.UpdateCalendarActive(id.ToString(), true);
					}

					if (Request[cbx_name] == null && calAct)
					{
						helper.UpdateCalendarActive(id.ToString(), false);
					}
				}
			}

			// The calendars are read again so the rows built below show any flags changed above.
			dt = helper.SelectCalendarsDTByUserId(Convert.ToString(account.IDUser));

			cbx_time_format.Checked = (account.UserOfAccount.Settings.DefaultTimeFormat == TimeFormats.F24 ? true : false);

			if (dt.Rows.Count > 0)
			{
				foreach (DataRow row in dt.Rows)
				{
					HtmlTableRow table_row = new HtmlTableRow();
					HtmlTableCell table_cell = new HtmlTableCell();

					CheckBox cbx = new CheckBox();
					// This ID has to keep the "cbx_for_cal_id_" + id form that the save loop looks
					// for.
					cbx.ID = "cbx_for_cal_id_" + row["calendar_id"].ToString();
					cbx.Text = Utils.ConvertFromDBString(null, row["calendar_name"].ToString());
					cbx.LabelAttributes.CssStyle["color"] = getNumberOfColor(Convert.ToInt32(row["calendar_color"]));
					cbx.Checked = Convert.ToBoolean(row["calendar_active"]);

					table_cell.ColSpan = 3;
					table_cell.Attributes["class"] = "wmpda_list_item";

					table_cell.Controls.Add(cbx);
					table_row.Controls.Add(table_cell);

					calendarsTable.Controls.Add(table_row);
				}

				divNoItem.Visible = false;
			}
			else
			{
				// With no calendars, the table stays empty and a localized message is shown
				// instead.
				divNoItem.Visible = true;
				lblNoItem.Text = _manager.GetString("CalendarSettingsNullLine");
			}
		}

		protected void btnCancel_OnClick(object sender, System.EventArgs e)
		{
			// The list URL is rebuilt from session values. f_id defaults to -1, and page is added
			// only if set. LookFor is added, URL-encoded, only when is_search_msg_list is true and
			// a search text exists. For example, folder 5, page 2 and no search gives
			// "webmail.aspx?screen=list&f_id=5&page=2".
			Response.Redirect("webmail.aspx?screen=list&f_id=" + (Session["msg_list_f_id"] == null ? "-1" : Session["msg_list_f_id"].ToString()) + (Session["msg_list_page"] == null ? "" : "&page=" + Session["msg_list_page"].ToString()) + ((Session["is_search_msg_list"] != null && (bool)Session["is_search_msg_list"]) ? (Session["look_for_msg_list"] == null ? "" : "&LookFor=" + Server.UrlEncode(Session["look_for_msg_list"].ToString())) : ""));
		}
		#region Web Form Designer generated code
		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		/// <summary>
		///    Required method for Designer support - do not modify
		///    the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
		}
		#endregion
		
		/// <summary>
		/// Turns a calendar color ID into a CSS hex color. IDs 1–12 and 15 have their own values,
		/// and any other ID, such as 13 or 0, falls to the default, which is the same as ID 1.
		/// </summary>
		public string getNumberOfColor(int color_id)
		{
			string calendar_color = string.Empty;

			switch (color_id)
			{
				case 1:
					calendar_color = "#ef9554";
					break;
				case 2:
					calendar_color = "#f58787";
					break;
				case 3:
					calendar_color = "#6fd0ce";
					break;
				case 4:
					calendar_color = "#90bbe0";
					break;
				case 5:
					calendar_color = "#baa2f3";
					break;
				case 6:
					calendar_color = "#f68bcd";
					break;
				case 7:
					calendar_color = "#d987da";
					break;
				case 8:
					calendar_color = "#4affb8";
					break;
				case 9:
					calendar_color = "#9f9fff";
					break;
				case 10:
					calendar_color = "#5cc9c9";
					break;
				case 11:
					calendar_color = "#76cb76";
					break;
				case 12:
					calendar_color = "#aec9c9";
					break;
				case 15:
					calendar_color = "#797979";
					break;
				default:
					calendar_color = "#ef9554";
					break;
			}

			return calendar_color;
		}
	}
}

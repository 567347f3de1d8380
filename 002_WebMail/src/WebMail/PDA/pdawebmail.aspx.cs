/*
 * Acts as the front controller for the PDA web mail screens. Page_Init first restores a missing
 * session account from the two autologin cookies. It then dispatches on the screen request value
 * to a method that sets the title from the site name and a localized string and loads one user
 * control into screenContainer. A missing or unknown screen redirects to the message list, and
 * check_mail forwards to pda-check-mail.aspx. The calendar and settings screens first ensure that
 * calendar user data and a default calendar exist for the user.
 */
using System;
using System.Text;
using System.Web;

namespace WebMail.PDA
{
	public class pdawebmail : System.Web.UI.Page
	{		
		protected WebmailSettings sett = new WebmailSettings().CreateInstance();
		protected string title = "";
		protected string defaultSkin = "AllaVo";
		private Account acct;
		private WebmailResourceManager _resMan;

		#region Controls
		protected System.Web.UI.HtmlControls.HtmlForm form1;
		protected System.Web.UI.WebControls.PlaceHolder screenContainer;
		#endregion

		protected void Page_Init(object sender, System.EventArgs e)
		{
			this.acct = (Account)this.Session["account"];

			if(this.acct == null) 
			{
				// Check Autologin
				HttpCookie cook_id = this.Request.Cookies["awm_autologin_id"];
				HttpCookie cook_data = this.Request.Cookies["awm_autologin_data"];
				// Autologin is tried only when both cookies are present; with either missing, the
				// page goes on without an account.
				if(cook_id != null && cook_data != null) 
				{
					int AccountID = -1;
					try
					{
						// If the cookie ID fails to parse, the error is logged and -1 is passed to
						// LoadFromDb.
						AccountID = Int32.Parse(cook_id.Value);
					}
					catch(Exception exc)
					{
						Log.WriteLine("Page_Load", "int.Parse");
						Log.WriteException(exc);
					}
					this.acct = Account.LoadFromDb(AccountID, -1, false);
					if(this.acct != null) 
					{
						// The cookie data must equal the MD5 hex digest of the encoded incoming
						// password. The comparison ignores case, so upper- or lower-case hex both
						// match. Only a match stores the account and its user ID in the session.
						string encinfo = Utils.GetMD5DigestHexString(Utils.EncodePassword(this.acct.MailIncomingPassword));
						if(String.Compare(encinfo, cook_data.Value, true, System.Globalization.CultureInfo.InvariantCulture) == 0) 
						{
							this.Session.Add("account", this.acct);
							this.Session["AUserId"] = this.acct.IDUser;
							// Both cookies are sent back with an expiry 14 days from now, so each
							// successful restore extends the autologin window.
							cook_id.Expires = DateTime.Now.AddDays(14);
							cook_data.Expires = cook_id.Expires;
							this.Response.Cookies.Add(cook_id);
							this.Response.Cookies.Add(cook_data);
						}
					}
					else
					{
						// Reached only when no account loads for the cookie ID; a loaded account
						// whose digest differs does not redirect here.
						Response.Redirect("default.aspx?error=1");
					}
				}
			}

			string _screen = this.Request["screen"];
			// Response.Redirect with a single argument ends the response, so a request without
			// screen never reaches the resource manager or the switch.
			if(_screen == null)
				Response.Redirect("pdawebmail.aspx?screen=list");

			WebmailResourceManagerCreator resManCreator = new WebmailResourceManagerCreator();
			_resMan = resManCreator.CreateResourceManager();

			switch(_screen)
			{
				case "check_mail":
					this.CheckMail();
					break;

				case "list":
					this.ShowMsgList();
					break;

				case "content":
					this.ShowMsgContent();
					break;

				case "new":
					this.ShowNewMsg();
					break;

				case "allfolders":
					this.ShowAllFoldersList();
					break;

				case "delete":
					this.ShowDeleteMessage();
					break;
					
				case "contacts":
					this.ShowContactList();
					break;

				case "settings":
					this.ShowSettings();
					break;

				case "event":
					this.ShowEventContent();
					break;
				
				case "calendar":
					this.ShowCalendar();
					break;				

				default:
					this.Response.Redirect("pdawebmail.aspx?screen=list");
					break;
			}
		}

		private void CheckMail()
		{
			string _type = this.Request["type"];
			// The type is appended only when non-empty; without it, pda-check-mail falls back to 0
			// and checks just the session account.
			this.Response.Redirect("pda-check-mail.aspx" + ((_type != null && _type.Length > 0)?("?type="+_type):string.Empty));
		}

		private void ShowCalendar()
		{
 			changeTitle(_resMan.GetString("TitleCalendar")); 
			// Must run before the calendar control loads, so that the user's calendar data and
			// default calendar are in place.
			this.checkCalendarUserExist();
			CalEventList ctrl = this.LoadControl("Controls\\CalEventList.ascx") as CalEventList;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowEventContent()
		{
			changeTitle(_resMan.GetString("TitleEvent")); 
			CalEventView ctrl = this.LoadControl("Controls\\CalEventView.ascx") as CalEventView;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowContactList()
		{
			changeTitle(_resMan.GetString("TitleContacts"));
			Contacts ctrl = this.LoadControl("Controls\\Contacts.ascx") as Contacts;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowSettings()
		{
			changeTitle(_resMan.GetString("TitleSettings"));
			// Settings also depend on the calendar user data, so the same check runs here.
			this.checkCalendarUserExist();
			Settings ctrl = this.LoadControl("Controls\\Settings.ascx") as Settings;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowAllFoldersList()
		{
			changeTitle(_resMan.GetString("TitleFolders")); 
			Folders ctrl = this.LoadControl("Controls\\Folders.ascx") as Folders;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowMsgList()
		{
			changeTitle(_resMan.GetString("TitleMessagesList")); 
			MessagesList ctrl = this.LoadControl("Controls\\MessagesList.ascx") as MessagesList;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowMsgContent()
		{
			changeTitle(_resMan.GetString("TitleViewMessage"));
			MessageView ctrl = this.LoadControl("Controls\\MessageView.ascx") as MessageView;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowNewMsg()
		{
			string _action = this.Request["action"];
			// Any action other than forward, reply or send_from_drafts, including none, gets the
			// new-message title.
			switch(_action)
			{
				case "forward":
					changeTitle(_resMan.GetString("Forward")); 
					break;

				case "reply":
					changeTitle(_resMan.GetString("Reply")); 
					break;
					
				case "send_from_drafts":
					changeTitle(_resMan.GetString("EditMessage"));  
					break;

				default:
					changeTitle(_resMan.GetString("TitleNewMessage"));  
					break;
			}
			
			NewMessage ctrl = this.LoadControl("Controls\\NewMessage.ascx") as NewMessage;
			screenContainer.Controls.Add(ctrl);
		}

		private void ShowDeleteMessage()
		{
			changeTitle(_resMan.GetString("TitleConfirmation")); 
			DeleteMsg ctrl = this.LoadControl("Controls\\DeleteMsg.ascx") as DeleteMsg;
			screenContainer.Controls.Add(ctrl);
		}

		private void changeTitle(string pageTitle)
		{			
			// A site named Mail with the localized text Inbox yields the title "Mail - Inbox".
			this.title = this.sett.SiteName+" - "+pageTitle;
		}

		/// <summary>
		/// Seeds per-user calendar settings from the site defaults, then adds a default calendar,
		/// only when IsUserDataExists reports none for the user. Convert.ToInt32 turns a null
		/// AUserId into 0, so a session without it checks user 0.
		/// </summary>
		private void checkCalendarUserExist()
		{
			Calendar_NET.DBHelper db = new Calendar_NET.DBHelper();
			int uid = Convert.ToInt32(this.Session["AUserId"]);
			db._userid = uid;

			if(!db.IsUserDataExists(uid)) 
			{
				db.InsertUsersData(uid, 
					this.sett.DefaultTimeFormat,
					this.sett.DefaultDateFormat,
					this.sett.ShowWeekends,
					this.sett.WorkdayStarts,
					this.sett.WorkdayEnds,
					this.sett.ShowWorkDay,
					this.sett.WeekStartsOn,
					this.sett.DefaultTab,
					this.sett.DefaultCountry.ToString(), 
					this.sett.DefaultTimeZone,
					this.sett.AllTimeZones);

				db.InsertDefaultCalendar(uid);
			}
		}
	}
}

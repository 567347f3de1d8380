/*
 * Runs the PDA mail-check step: it synchronizes mail, then redirects to the message list. The type
 * request value picks the scope. A type of 1 checks every account of the session user whose
 * GetMailAtLogin is set and then reloads the session account; 0 checks only the session account;
 * any other number checks nothing. Without a session account it redirects to default.aspx?error=1
 * instead.
 */
using System;

namespace WebMail.PDA
{
	public class pda_check_mail : System.Web.UI.Page
	{
		protected int Type;
		protected string folderName = string.Empty;
		protected int msgNumber;
		protected int msgsCount = 3;

		protected void Page_Load(object sender, System.EventArgs e)
		{
			try
			{
				// A missing, non-numeric or out-of-range type value falls back to 0, the
				// single-account check.
				Type = int.Parse(Request["type"]);
			}
			catch (ArgumentNullException)
			{
				Type = 0;
			}
			catch (FormatException)
			{
				Type = 0;
			}
			catch (OverflowException)
			{
				Type = 0;
			}
			
			Account account = Session["account"] as Account;
			if (account != null)
			{
				if(Type == 1) 
				{ // Check mail for all accounts
					if(account.UserOfAccount != null)
					{
						AccountCollection accounts = account.UserOfAccount.GetUserAccounts();
						foreach(Account acct in accounts)
							if(acct.GetMailAtLogin)
								CheckMailForAccount(acct);
                        // The reloaded object replaces the session entry below only when Equals
                        // reports it differs from the stored one.
                        account = Account.LoadFromDb(account.ID, account.UserOfAccount.ID);
					}
				}
				else if(Type == 0)
					CheckMailForAccount(account);

				if(!account.Equals(Session["account"]))
					Session["account"] = account;

				Response.Redirect("pdawebmail.aspx?screen=list");
			}
			else 
			{
				Response.Redirect("default.aspx?error=1");
			}
		}

		protected void CheckMailForAccount(Account acct)
		{	
			if(acct != null)
			{
				try
				{
					DbStorage db = DbStorageCreator.CreateDatabaseStorage(acct);
					MailProcessor mp = new MailProcessor(db);
					try
					{
						// The handler is detached and the connection closed in finally, so a
						// failing Synchronize still disconnects. Only WebMailException is logged
						// and swallowed, so the all-accounts loop goes on to the next account;
						// other exceptions propagate.
						mp.MessageDownloaded += new DownloadedMessageHandler(this.mp_MessageDownloaded);
						mp.Connect();
						mp.Synchronize(db.GetFolders());						
					}
					finally
					{
						mp.MessageDownloaded -= new DownloadedMessageHandler(this.mp_MessageDownloaded);
						mp.Disconnect();
					}
				}
				catch(WebMailException e)
				{
					Log.WriteException(e);
				}
			}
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
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    

		}
		#endregion

		/// <summary>
		/// Each download event overwrites the folder and counter fields and logs them, so they hold
		/// only the latest event's values.
		/// </summary>
		private void mp_MessageDownloaded(object sender, CheckMailEventArgs e)
		{
			folderName = e.FolderName;
			msgNumber = e.MsgsNumber;
			msgsCount = e.MsgsCount;
			Log.WriteLine("mp_MessageDownloaded", 
				string.Format("Folder: '{0}'; MessageCount: {1}; MessageNumber: {2}", folderName, msgsCount, msgNumber));
		}
	}
}

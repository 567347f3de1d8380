/*
 * Web Forms user control that shows and saves the archive folder path and turns archiving on or
 * off through the mail server's filter table. On first load it reads the path from
 * AdminPanelArchiveSettings and checks the box if any active filter line contains "archiving". On
 * save it writes the path back, then rewrites the filter table, commenting out or restoring every
 * matching line. Each filter operation logs in to the server through its own XMLayer session, and
 * any exception is logged and rethrown. The js property must be set before Page_Load runs, because
 * Page_Load calls _js.AddText.
 */
using System;
using System.ComponentModel;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using WebMail;
using System.IO;

namespace WebMailPro.classic
{
	/// <summary>
	///		Common settings control: archiving state and path to archive.
	/// </summary>
	public class SettingsCommon : System.Web.UI.UserControl
	{
		protected WebmailResourceManager _resMan;
		protected jsbuilder _js;
		protected System.Web.UI.HtmlControls.HtmlInputCheckBox checkBoxEnableArchiving;
		protected System.Web.UI.HtmlControls.HtmlInputText textBoxPathToArchive;
		protected System.Web.UI.HtmlControls.HtmlInputButton saveButton;

		public jsbuilder js
		{
			get {return _js;}
			set {_js=value;}
		}

		protected string _skin="AllaVo";
		public string Skin
		{
			get {return _skin;}
			set {_skin=value;}
		}

		protected void Page_Load(object sender, System.EventArgs e)
		{
			// Put user code to initialize the page here
			_resMan = new WebmailResourceManagerCreator().CreateResourceManager();

			// Registers a client-side check that always returns true, so the browser never blocks
			// the form.
			_js.AddText(@"
				function CheckSCFields()
				{
					return true;
				}
			");

			InitControls();

			// if page loaded for first time
			if(!this.Page.IsPostBack)
			{
				// Only on the first request; on postback the controls keep the posted values, so
				// the user's edits are not overwritten before saveButton_ServerClick reads them.
				AdminPanelArchiveSettings ArchiveSettings=new AdminPanelArchiveSettings();
				ArchiveSettings.LoadArchiveSettings();
				textBoxPathToArchive.Value = ArchiveSettings.PathToArchive;
				checkBoxEnableArchiving.Checked=GetArchivingState();
			}
			
			this.DataBind();
		}

		private bool GetArchivingState()
		{
			return GetState("archiving");
		}

		public bool GetState(string str)
		{
			// Stays false when the table is empty or no active line matches.
			bool Result=false;
			try
			{		
				XMailAdminProxy.XMLayer WebMailXMailServer  = XMServer.CreateXMLayer();
				string FilterLines="";
				WebMailXMailServer.Login();
				WebMailXMailServer.GetAxavIni();
				FilterLines = WebMailXMailServer.GetFilterTab();				
				WebMailXMailServer.Logout();
				string CurrentLine;
				using(StringReader sr = new StringReader(FilterLines))
				{
					while((CurrentLine=sr.ReadLine())!=null)
					{
						CurrentLine=CurrentLine.Trim();
						// Lines starting with '#' count as switched off. The test is a plain
						// substring match, so "archiving-x" also counts, and the first active
						// match ends the scan.
						if( (CurrentLine.Length>0)&&(CurrentLine[0]!='#')&&(CurrentLine.IndexOf(str)!=-1) )
						{				
							// str is in filter							
							Result=true;
							break;							
						}					
					}
				}
			}
			catch(Exception e)
			{
				Log.WriteException(e);
				throw;
			}
			return Result;
		}

		private void InitControls()
		{		
				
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
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{   
			
		}
		#endregion

		protected void saveButton_ServerClick(object sender, System.EventArgs e)
		{
			AdminPanelArchiveSettings ArchiveSettings=new AdminPanelArchiveSettings();
			// Loading first means only PathToArchive changes before the settings are written back.
			ArchiveSettings.LoadArchiveSettings();
			ArchiveSettings.PathToArchive=textBoxPathToArchive.Value;
			ArchiveSettings.SaveArchiveSettings();
			// The filter table is changed only after the path is saved, so if the server call
			// throws, the new path stays stored.
			SwitchArchivingState(checkBoxEnableArchiving.Checked);
		}

		private void SwitchArchivingState(bool State)
		{
			SwitchState(State, "archiving");
		}

		public void SwitchState(bool State, string str)
		{
			try
			{				
				string NewFilterMessage=string.Empty;
				XMailAdminProxy.XMLayer WebMailXMailServer  = XMServer.CreateXMLayer();
				string FilterLines="";
				WebMailXMailServer.Login();
				FilterLines=WebMailXMailServer.GetFilterTab();
				string CurrentLine;
				using(StringReader sr = new StringReader(FilterLines))
				{
					while((CurrentLine=sr.ReadLine())!=null)
					{					
						CurrentLine=CurrentLine.Trim();
						// Unlike GetState, commented lines match here too, so every line
						// containing str can be switched either way.
						if( (CurrentLine.Length>0)&&(CurrentLine.IndexOf(str)!=-1) )
						{					
							// str is in filter
							if((State)&&(CurrentLine[0]=='#'))
							{
								// Enabling strips one leading '#', for example "#archiving x"
								// becomes "archiving x".
								CurrentLine=CurrentLine.Substring(1);
							}
							if((!State)&&(CurrentLine[0]!='#'))
							{
								// Disabling adds '#' only to active lines, so a line that is
								// already commented stays as it is.
								CurrentLine="#"+CurrentLine;
							}
						}
						// Every line, including lines that don't match, is written back trimmed
						// and ended with "\r\n", so the whole table is rebuilt.
						NewFilterMessage=NewFilterMessage + CurrentLine + "\r\n";
					}
				}
				WebMailXMailServer.SetFilterTab(NewFilterMessage);
				WebMailXMailServer.Logout();
			}
			catch(Exception e)
			{
				Log.WriteException(e);
				throw;
			}
		}

	}
}

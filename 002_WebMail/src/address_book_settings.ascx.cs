/*
 * Shows and saves how widely the global address book is shared. On first load, InitControls reads
 * the stored settings and checks the matching radio button. On save, the checked button is mapped
 * to a GlobalAddressBookEnum value and written back. The Application entry "webmail_settings" is
 * then removed.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Data.SqlClient;

using WebMail;

using AdminPanelUtils = WebMail.AdminPanelUtils;

/// <summary>
///		Summary description for address_book_settings.
/// </summary>
public class address_book_settings : System.Web.UI.UserControl
{
	/// <summary>
	/// The three radio buttons map one to one onto the GlobalAddressBookEnum values.
	/// </summary>
	protected System.Web.UI.WebControls.RadioButton intGabTypeSystemWide;
	protected System.Web.UI.WebControls.RadioButton intGabTypeDomainWide;
	protected System.Web.UI.WebControls.RadioButton intGabTypeOff;
	protected System.Web.UI.WebControls.Button SaveButton;

	protected void Page_Load(object sender, System.EventArgs e)
	{
		// Filled only on first load, so a postback keeps the admin's choice until SaveButton_Click
		// stores it.
		if (!Page.IsPostBack)
		{
			InitControls();
		}
	}

	protected void InitControls()
	{
		try
		{
			WebmailSettings WebmailSettings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
						
			// A value outside the three cases leaves every button unchecked.
			switch (WebmailSettings.GlobalAddressBook)
			{
				case GlobalAddressBookEnum.SystemWide:
					intGabTypeSystemWide.Checked = true;
					break;
				case GlobalAddressBookEnum.DomainWide:
					intGabTypeDomainWide.Checked = true;
					break;
				case GlobalAddressBookEnum.Off:
					intGabTypeOff.Checked = true;
					break;
			}
		}
		catch (Exception e)
		{
			Log.WriteException(e);
			AdminPanelUtils.SetPageErrorMessage(Page, "Save unsuccessful!: " + ((e.InnerException != null) ? e.InnerException.Message : e.Message));
		}
	}

	#region Web Form Designer generated code
	protected override void OnInit(EventArgs e)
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

	protected void SaveButton_Click(object sender, System.EventArgs e)
	{
		try
		{
			WebmailSettings WebmailSettings = new WebMailSettingsCreator().CreateWebMailSettings(AdminPanelUtils.GetWebMailDataFolder());
			// Off is the starting value, so when neither other button is checked the address book
			// is switched off.
			GlobalAddressBookEnum val = GlobalAddressBookEnum.Off;

			if( intGabTypeSystemWide.Checked ) 
			{
				val = GlobalAddressBookEnum.SystemWide;
			}
			else if( intGabTypeDomainWide.Checked )
			{
				val = GlobalAddressBookEnum.DomainWide;
			}

			WebmailSettings.GlobalAddressBook = val;
			WebmailSettings.SaveWebmailSettings(AdminPanelUtils.GetWebMailDataFolder());
			// Removes the Application entry kept under "webmail_settings", so nothing stored there
			// before the save remains.
			Context.Application.Remove("webmail_settings");
			AdminPanelUtils.SetPageReportMessage(Page, "Save successful!");
		}
		catch(Exception ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Save unsuccessful!: " + ((ex.InnerException != null) ? ex.InnerException.Message : ex.Message));
		}
	}
}

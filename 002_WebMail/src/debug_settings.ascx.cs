using System;
using System.Web;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebMail;

/// <summary>
/// Debug settings user control.
/// </summary>
public class debug_settings : System.Web.UI.UserControl
{
	protected HtmlInputCheckBox intEnableLogging;
	protected HtmlInputText txtPathForLog;
	protected HtmlInputButton ShowAllLogButton;
	protected HtmlInputButton ShowPartialLogButton;
	protected HtmlInputButton ClearLogButton;
	protected Button SaveButton;

	/// <summary>
	/// Loads data when the page loads.
	/// </summary>
	/// <param name="sender">Object</param>
	/// <param name="e">Event data</param>
	protected void Page_Load(object sender, EventArgs e)
	{
		WebmailSettings settings = new WebmailSettings().CreateInstance(
			AdminPanelUtils.GetWebMailDataFolder());

		if (!Page.IsPostBack)
		{
			Utils.SettingsPath = AdminPanelUtils.GetWebMailFolder();
			string pathLog = Utils.GetLogFilePath();

			intEnableLogging.Checked = settings.EnableLogging;
			txtPathForLog.Value = pathLog;
		}
		else
		{
			Trace.Write("Debug settings is postback");
		}
	}

	/// <summary>
	/// Raises Init event.
	/// </summary>
	/// <param name="e">Event data</param>
	protected override void OnInit(EventArgs e)
	{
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

	/// <summary>
	/// Save event handler
	/// </summary>
	/// <param name="sender">Sender</param>
	/// <param name="e">Event data</param>
	protected void SaveButton_Click(object sender, System.EventArgs e)
	{
		try
		{
			WebmailSettings settings = new WebmailSettings().CreateInstance(
				AdminPanelUtils.GetWebMailDataFolder());
			settings.EnableLogging = intEnableLogging.Checked;

			settings.SaveWebmailSettings(AdminPanelUtils.GetWebMailDataFolder());

			// remove control settings from application
			Context.Application.Remove("webmail_settings");

			AdminPanelUtils.SetPageReportMessage(Page, "Save successful!");
		}
		catch (Exception ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Save unsuccessful!");
		}
    }

	/// <summary>
	/// Clear log event handler
	/// </summary>
	/// <param name="sender">Sender</param>
	/// <param name="e">Event data</param>
	protected void ClearLogButton_ServerClick(object sender, System.EventArgs e)
	{
		try
		{
			Utils.ClearLog();
			AdminPanelUtils.SetPageReportMessage(Page, "Log clear successful!");
		}
		catch (Exception ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Log clear error!");
		}
	}
}

/*
 * Shows and saves the Outlook-sync switch of the calendar settings. Page_Load copies the stored
 * flag into the checkbox. SaveSettings writes the checkbox back, saves the settings to the webmail
 * data folder and removes the webmail_settings application entry.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

using WebMail;


/// <summary>
///		Summary description for ServicesSync.
/// </summary>
public class ServicesSync : System.Web.UI.UserControl
{
	protected HtmlInputCheckBox ch_EnableOutlookSync;
	protected Button SaveButton;

	protected void Page_Load(object sender, System.EventArgs e)
	{
        WebMail.Settings settings = new WebMail.SettingsCreator().Create();
        ch_EnableOutlookSync.Checked = settings.Calendar.EnableOutlookSync;
	}

	protected void SaveSettings(object sender, System.EventArgs e)
	{
        WebMail.Settings settings = new WebMail.SettingsCreator().Create();
        {
            settings.Calendar.EnableOutlookSync = ch_EnableOutlookSync.Checked;

            settings.Save(AdminPanelUtils.GetWebMailDataFolder());

            Context.Application.Remove("webmail_settings");
        }
	}
}

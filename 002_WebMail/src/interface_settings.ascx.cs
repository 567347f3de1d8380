/*
 * Edits interface defaults either for the whole webmail installation or for one domain, selected
 * by a domain id. Page_Load takes the id from the query string, or else from session state, into
 * _filter and stores it back. The value 0 means the global settings file; any other value means
 * that domain's database record. InitData fills the skin and language lists and the checkboxes
 * from the chosen source. SubmitButton_Click writes the form back to that same source.
 * ResetButton_Click copies the global values onto the domain record and redisplays it.
 */
using System;
using System.Globalization;
using System.Web;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebMail;

/// <summary>
/// Interface settings user control.
/// </summary>
public class interface_settings : System.Web.UI.UserControl
{
	protected RangeValidator validatorMailsPerPage;

	/// <summary>
	/// Domain filter ID field.
	/// </summary>
	protected int _filter;

	protected HtmlInputText intMailsPerPage;
	protected RequiredFieldValidator mailsReqValidator;
	protected RangeValidator mailsRangeValidator;
	protected HtmlInputCheckBox intRightMessagePane;
	protected HtmlInputCheckBox intAlwaysShowPictures;
	protected HtmlSelect txtDefaultSkin;
	protected HtmlInputCheckBox intAllowUsersChangeSkin;
	protected HtmlSelect txtDefaultLanguage;
	protected HtmlInputCheckBox intAllowUsersChangeLanguage;
	protected HtmlInputCheckBox intShowTextLabels;
	protected HtmlInputCheckBox intAllowDHTMLEditor;
	protected HtmlInputCheckBox intAllowContacts;
	protected HtmlInputCheckBox intAllowCalendar;
	protected HtmlTableRow trSaveMail;
	protected HtmlSelect SelectSaveActions;
	protected Button SubmitButton;
	protected Button ResetButton;
	
	/// <summary>
	/// Loads data when the page loads.
	/// </summary>
	/// <param name="sender">Object</param>
	/// <param name="e">Event data</param>
	protected void Page_Load(object sender, System.EventArgs e)
	{
		// The query string wins over the session; a value that does not parse becomes 0, the
		// global mode.
		if (Request.QueryString["filter"] != null)
		{
			if (!int.TryParse(Request.QueryString["filter"], out _filter))
			{
				_filter = 0;
			}
		}
		else
		{
			_filter = AdminPanelUtils.LoadState("domain_filter", Page.Session) != null
				? int.Parse(AdminPanelUtils.LoadState("domain_filter", Page.Session).ToString())
				: 0;
		}
		// Stored on every request so that later requests without a query string stay on the same
		// domain.
		AdminPanelUtils.SaveState("domain_filter", _filter, Page.Session);
		if (_filter == 0)
		{
			// In global mode there are no defaults to reset to, so the button is hidden.
			ResetButton.Visible = false;
		}
		// Stored values load only on first display; postbacks keep the user's input for the
		// handlers.
		if (!Page.IsPostBack)
		{
			InitData();
		}
		else
		{
			Trace.Write("Interface settings is postback");
		}
	}

	/// <summary>
	/// Inits control with database data.
	/// </summary>
	protected void InitData()
	{
		WebmailSettings settings = new WebmailSettings().CreateInstance(
			AdminPanelUtils.GetWebMailDataFolder());

		// The lists are cleared because InitData also runs again after a reset; without this,
		// items would appear twice.
		SelectSaveActions.Items.Clear();
		txtDefaultSkin.Items.Clear();
		txtDefaultLanguage.Items.Clear();

		// Option values are the SaveMail enum as short numbers, which SubmitButton_Click parses
		// back with Int16.Parse.
		SelectSaveActions.Items.Add(new ListItem("Always", ((short)SaveMail.Always).ToString()));
		SelectSaveActions.Items.Add(new ListItem("Default=On", ((short)SaveMail.DefaultOn).ToString()));
		SelectSaveActions.Items.Add(new ListItem("Default=Off", ((short)SaveMail.DefaultOff).ToString()));

		#region Global variables

		// The save-mail choice is stored only per domain, so its row is hidden in global mode.
		if (_filter == 0)
		{
			SelectSaveActions.Visible = false;
			trSaveMail.Visible = false;

			intMailsPerPage.Value = settings.MailsPerPage.ToString(CultureInfo.InvariantCulture);

			string[] arrSkins = AdminPanelUtils.GetSupportedSkins(
				AdminPanelUtils.GetWebMailFolder());
			// Selects the item that matches the stored skin case-insensitively; if none matches,
			// SelectedIndex stays at the list's default.
			for (int i = 0; i < arrSkins.Length; ++i)
			{
				txtDefaultSkin.Items.Add(arrSkins[i]);
				if (String.Compare(arrSkins[i], settings.DefaultSkin, true, System.Globalization.CultureInfo.InvariantCulture) == 0)
				{
					txtDefaultSkin.SelectedIndex = i;
				}
			}

			string[] arrLangs = AdminPanelUtils.GetSupportedLangs(
				AdminPanelUtils.GetWebMailDataFolder());
			for (int i = 0; i < arrLangs.Length; ++i)
			{
				txtDefaultLanguage.Items.Add(arrLangs[i]);
				if (String.Compare(arrLangs[i], settings.DefaultLanguage, true, System.Globalization.CultureInfo.InvariantCulture) == 0)
				{
					txtDefaultLanguage.SelectedIndex = i;
				}
			}

			intAllowUsersChangeSkin.Checked = settings.AllowUsersChangeSkin;
			intAllowUsersChangeLanguage.Checked = settings.AllowUsersChangeLanguage;
			intShowTextLabels.Checked = settings.ShowTextLabels;
			intAllowDHTMLEditor.Checked = settings.AllowDhtmlEditor;
			intAllowContacts.Checked = settings.AllowContacts;
			intAllowCalendar.Checked = settings.AllowCalendar;
			// A box is checked when its flag bit is set in ViewMode, that is, when the bitwise AND
			// is nonzero.
			intRightMessagePane.Checked = (settings.ViewMode & ViewMode.WithPreviewPane) > 0;
			intAlwaysShowPictures.Checked = (settings.ViewMode & ViewMode.AlwaysShowPictures) > 0;
		}

		#endregion
		#region Domain variables

		else
		{
			// If the lookup below throws, domain keeps this new instance and the form is filled
			// from it.
			Domain domain = new Domain();
			Utils.SettingsPath = AdminPanelUtils.GetWebMailFolder();
			DbManager dbManager = new DbManagerCreator().CreateDbManager(
				AdminPanelUtils.GetWebMailDataFolder());
			try
			{
				dbManager.Connect();
				domain = dbManager.SelectDomainData(_filter);
			}
			catch (Exception ex)
			{
				AdminPanelUtils.SetPageErrorMessage(Page, ex.Message);
				Log.WriteException(ex);
			}
			finally
			{
				dbManager.Disconnect();
			}

			// Covers SelectDomainData returning null; the lists then stay empty.
			if (domain != null)
			{
				intMailsPerPage.Value = domain.Msgs_per_page.ToString(CultureInfo.InvariantCulture);

				string[] arrSkins = AdminPanelUtils.GetSupportedSkins(
					AdminPanelUtils.GetWebMailFolder());
				for (int i = 0; i < arrSkins.Length; ++i)
				{
					txtDefaultSkin.Items.Add(arrSkins[i]);
					if (String.Compare(arrSkins[i], domain.Skin, true, System.Globalization.CultureInfo.InvariantCulture) == 0)
					{
						txtDefaultSkin.SelectedIndex = i;
					}
				}

				string[] arrLangs = AdminPanelUtils.GetSupportedLangs(
					AdminPanelUtils.GetWebMailDataFolder());
				for (int i = 0; i < arrLangs.Length; ++i)
				{
					txtDefaultLanguage.Items.Add(arrLangs[i]);
					if (String.Compare(arrLangs[i], domain.Lang, true, System.Globalization.CultureInfo.InvariantCulture) == 0)
					{
						txtDefaultLanguage.SelectedIndex = i;
					}
				}

				intAllowUsersChangeSkin.Checked = domain.Allow_users_change_skin;
				intAllowUsersChangeLanguage.Checked = domain.Allow_users_change_lang;
				intShowTextLabels.Checked = domain.Show_text_labels;
				intAllowDHTMLEditor.Checked = domain.Allow_editor;
				intAllowContacts.Checked = domain.Allow_contacts;
				intAllowCalendar.Checked = domain.Allow_calendar;
				intRightMessagePane.Checked = (domain.ViewMode & ViewMode.WithPreviewPane) > 0;
				intAlwaysShowPictures.Checked = (domain.ViewMode & ViewMode.AlwaysShowPictures) > 0;

				// Selects the option whose value equals the domain's SaveMail written as a short.
				foreach (ListItem item in SelectSaveActions.Items)
				{
					if (item.Value == ((short)domain.SaveMail).ToString())
					{
						item.Selected = true;
					}
				}
			}
		}
		#endregion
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
	protected void SubmitButton_Click(object sender, System.EventArgs e)
	{
		try
		{
			// Page_Load runs before click handlers, so _filter is already resolved from the query
			// string or session.
			if (_filter == 0)
			{
				//
				// WebmailSettings
				//
				WebmailSettings settings = new WebmailSettings().CreateInstance(
					AdminPanelUtils.GetWebMailDataFolder());
				try
				{
					// A parse failure, including an overflow such as "40000", is only logged, and
					// the stored value is kept; a negative entry is stored as its absolute value,
					// so "-20" becomes 20.
					settings.MailsPerPage = short.Parse(intMailsPerPage.Value, CultureInfo.InvariantCulture);
					if (settings.MailsPerPage < 0)
					{
						settings.MailsPerPage = Math.Abs(settings.MailsPerPage);
					}
				}
				catch (Exception ex)
				{
					Log.WriteException(ex);
				}
				settings.DefaultSkin = txtDefaultSkin.Value;
				settings.DefaultLanguage = txtDefaultLanguage.Value;
				settings.AllowUsersChangeSkin = intAllowUsersChangeSkin.Checked;
				settings.AllowUsersChangeLanguage = intAllowUsersChangeLanguage.Checked;
				settings.ShowTextLabels = intShowTextLabels.Checked;
				settings.AllowDhtmlEditor = intAllowDHTMLEditor.Checked;
				settings.AllowContacts = intAllowContacts.Checked;
				settings.AllowCalendar = intAllowCalendar.Checked;

				// Starts from WithoutPreviewPane and ORs in a flag for each checked box.
				ViewMode viewMode = ViewMode.WithoutPreviewPane;
				if (intRightMessagePane.Checked)
				{
					viewMode = viewMode | ViewMode.WithPreviewPane;
				}
				if (intAlwaysShowPictures.Checked)
				{
					viewMode = viewMode | ViewMode.AlwaysShowPictures;
				}
				settings.ViewMode = viewMode;
				// After writing the file, the application-level copy is removed so the cached
				// settings are not reused.
				settings.SaveWebmailSettings(AdminPanelUtils.GetWebMailDataFolder());

				// remove control settings from application
				Context.Application.Remove("webmail_settings");
			}
			else
			{
				//
				// Domain settings 
				//
				Domain domain = null;
				try
				{
					// If the lookup throws, domain stays null and the update below is skipped.
					domain = Domain.GetDomain(_filter);
				}
				catch (Exception ex)
				{
					AdminPanelUtils.SetPageErrorMessage(Page, ex.Message);
					Log.WriteException(ex);
				}

				if (domain != null)
				{
					try
					{
						domain.Msgs_per_page = short.Parse(intMailsPerPage.Value, CultureInfo.InvariantCulture);
						if (domain.Msgs_per_page < 0)
						{
							domain.Msgs_per_page = Math.Abs(domain.Msgs_per_page);
						}
					}
					catch (Exception ex)
					{
						Log.WriteException(ex);
					}
					domain.Skin = txtDefaultSkin.Value;
					domain.Lang = txtDefaultLanguage.Value;
					domain.Allow_users_change_skin = intAllowUsersChangeSkin.Checked;
					domain.Allow_users_change_lang = intAllowUsersChangeLanguage.Checked;
					domain.Show_text_labels = intShowTextLabels.Checked;
					// Allow_ajax is always set to true; no control on the form sets it.
					domain.Allow_ajax = true;
					domain.Allow_editor = intAllowDHTMLEditor.Checked;
					domain.Allow_contacts = intAllowContacts.Checked;
					domain.Allow_calendar = intAllowCalendar.Checked;

					ViewMode viewMode = ViewMode.WithoutPreviewPane;
					if (intRightMessagePane.Checked)
					{
						viewMode = viewMode | ViewMode.WithPreviewPane;
					}
					if (intAlwaysShowPictures.Checked)
					{
						viewMode = viewMode | ViewMode.AlwaysShowPictures;
					}
					domain.ViewMode = viewMode;

					// A value that does not parse throws to the outer catch, so the domain is not
					// saved and "Save unsuccessful!" is shown.
					domain.SaveMail = (SaveMail)Int16.Parse(SelectSaveActions.Value);
					domain.Save();
				}
			}
			AdminPanelUtils.SetPageReportMessage(Page, "Save successful!");
		}
		catch (Exception ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Save unsuccessful!");
		}
	}

	/// <summary>
	/// Reset event handler
	/// </summary>
	/// <param name="sender">Sender</param>
	/// <param name="e">Event data</param>
	protected void ResetButton_Click(object sender, System.EventArgs e)
	{
		// Copies the global values onto the domain; SaveMail is not copied, so the domain keeps
		// its own save-mail choice.
		try
		{
			WebmailSettings settings = new WebmailSettings().CreateInstance(
				AdminPanelUtils.GetWebMailDataFolder());

			Domain domain = null;
			try
			{
				domain = Domain.GetDomain(_filter);
			}
			catch (Exception ex)
			{
				AdminPanelUtils.SetPageErrorMessage(Page, ex.Message);
				Log.WriteException(ex);
			}

			if (domain != null)
			{
				domain.Msgs_per_page = settings.MailsPerPage;
				domain.Skin = settings.DefaultSkin;
				domain.Lang = settings.DefaultLanguage;
				domain.Allow_users_change_skin = settings.AllowUsersChangeSkin;
				domain.Allow_users_change_lang = settings.AllowUsersChangeLanguage;
				domain.Show_text_labels = settings.ShowTextLabels;
				domain.Allow_ajax = settings.AllowAjax;
				domain.Allow_editor = settings.AllowDhtmlEditor;
				domain.Allow_contacts = settings.AllowContacts;
				domain.Allow_calendar = settings.AllowCalendar;
				domain.ViewMode = settings.ViewMode;

				domain.Save();

				// Redisplays the updated record; InitData clears the lists first, so the items are
				// not duplicated.
				InitData();
			}
			AdminPanelUtils.SetPageReportMessage(Page, "Save successful!");
		}
		catch (Exception ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Save unsuccessful!");
		}
	}
}

/*
 * Admin-panel control that loads the webmail database settings into a form, tests a connection
 * built from the posted values, saves them, and creates the webmail tables. Page_Load fills the
 * form only on first display, through InitControl. On postbacks the button handlers read the
 * posted form instead. Save writes to the settings store in the data folder. It then discards the
 * database manager cached in session and the settings cached in application state. The session key
 * "TrySqlPassword" carries the typed password across postbacks, because the password box is filled
 * through a raw attribute; Save clears it.
 */
using System;
using System.Web;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using WebMail;

/// <summary>
/// Database settings user control.
/// </summary>
public class database_settings : System.Web.UI.UserControl
{
	protected RadioButton intDbTypeMsSql;
	protected HtmlGenericControl intDbTypeMsSql_label;
	protected RadioButton intDbTypeMySql;
	protected HtmlGenericControl intDbTypeMySql_label;
	protected RadioButton intDbTypeMsAccess;
	protected HtmlGenericControl intDbTypeMsAccess_label;
	protected HtmlGenericControl txtSqlLogin_label;
	protected HtmlInputText txtSqlLogin;
	protected HtmlGenericControl txtSqlPassword_label;
	protected TextBox txtSqlPassword;
	protected HtmlGenericControl txtSqlName_label;
	protected HtmlInputText txtSqlName;
	protected HtmlGenericControl txtSqlSrc_label;
	protected HtmlInputText txtSqlSrc;
	protected HtmlGenericControl txtAccessFile_label;
	protected HtmlInputText txtAccessFile;
	protected HtmlInputCheckBox useDSN;
	protected HtmlGenericControl useDSN_label;
	protected HtmlInputText txtSqlDsn;
	protected HtmlInputCheckBox useCS;
	protected HtmlGenericControl odbcConnectionString_label;
	protected HtmlInputText odbcConnectionString;
	protected HtmlInputButton test_btn;
	protected Button create_tables;
	protected HtmlInputButton submit_btn;

	/// <summary>
	/// Client identifier of the control.
	/// </summary>
	protected string controlPrefix = string.Empty;

	/// <summary>
	/// Loads data when the page loads.
	/// </summary>
	/// <param name="sender">Object</param>
	/// <param name="e">Event data</param>
	protected void Page_Load(object sender, System.EventArgs e)
	{
		// unique identifier the control
		controlPrefix = ClientID;

		// Points each label at the rendered id of its radio button so that clicking the text
		// selects the button; this runs on every request, postbacks included.
		intDbTypeMsSql_label.Attributes["for"] = intDbTypeMsSql.ClientID;
		intDbTypeMySql_label.Attributes["for"] = intDbTypeMySql.ClientID;
		intDbTypeMsAccess_label.Attributes["for"] = intDbTypeMsAccess.ClientID;
		// Only the first display loads stored values; on a postback the posted values stay in the
		// controls, so the click handlers see the user's edits.
		if (!Page.IsPostBack)
		{
			InitControl();
		}
	}

	/// <summary>
	/// Inits control with database data.
	/// </summary>
	protected void InitControl()
	{
		WebmailSettings settings = new WebmailSettings().CreateInstance(
			AdminPanelUtils.GetWebMailDataFolder());

		// On first use the stored password seeds the session entry; after a test or a table
		// creation, the session holds what the admin typed, and that is shown instead.
		if (Session["TrySqlPassword"] == null)
		{
			Session["TrySqlPassword"] = settings.DbPassword;
		}
		// The password is written as a raw attribute on the rendered input rather than through
		// Text.
		txtSqlPassword.Attributes.Add("Value", Session["TrySqlPassword"].ToString());

		// A DbType outside these three cases leaves all radio buttons unchecked.
		switch (settings.DbType)
		{
			case SupportedDatabase.MsAccess:
				intDbTypeMsAccess.Checked = true;
				break;
			case SupportedDatabase.MsSqlServer:
				intDbTypeMsSql.Checked = true;
				break;
			case SupportedDatabase.MySql:
				intDbTypeMySql.Checked = true;
				break;
		}
		// Every field is filled whatever mode is stored, so switching mode in the browser shows
		// the stored values for that mode too.
		txtSqlLogin.Value = settings.DbLogin;
		txtSqlName.Value = settings.DbName;
		txtSqlDsn.Value = settings.DbDsn;
		txtSqlSrc.Value = settings.DbHost;
		txtAccessFile.Value = settings.DbPathToMdb;
		odbcConnectionString.Value = settings.DbCustomConnectionString;
		useCS.Checked = settings.UseCustomConnectionString;
		useDSN.Checked = settings.UseDSN;
	}

	/// <summary>
	/// Saves settings.
	/// </summary>
	private bool Save()
	{
		// Clears the remembered password so the next InitControl reads it from the saved settings
		// again.
		Session["TrySqlPassword"] = null;
		try
		{
			WebmailSettings settings = new WebmailSettings().CreateInstance(
				AdminPanelUtils.GetWebMailDataFolder());

			// MS SQL Server is the fallback when neither of the other radio buttons is checked.
			if (intDbTypeMsAccess.Checked)
			{
				settings.DbType = SupportedDatabase.MsAccess;
			}
			else if (intDbTypeMySql.Checked)
			{
				settings.DbType = SupportedDatabase.MySql;
			}
			else
			{
				settings.DbType = SupportedDatabase.MsSqlServer;
			}

			// Only one group of connection fields is written, in this order: DSN, then custom
			// string, then Access file, then server login; the other groups keep their stored
			// values. For example, with both DSN and custom string checked, only DbDsn changes,
			// yet both flags below are saved as true.
			if (useDSN.Checked)
			{
				settings.DbDsn = txtSqlDsn.Value;
			}
			else if (useCS.Checked)
			{
				settings.DbCustomConnectionString = odbcConnectionString.Value;
			}
			else if (settings.DbType == SupportedDatabase.MsAccess)
			{
				settings.DbPathToMdb = txtAccessFile.Value;
			}
			else
			{
				settings.DbLogin = txtSqlLogin.Value;
				settings.DbPassword = txtSqlPassword.Text;
				settings.DbName = txtSqlName.Value;
				settings.DbHost = txtSqlSrc.Value;
			}
			// Both flags are saved whatever branch stored the fields.
			settings.UseCustomConnectionString = useCS.Checked;
			settings.UseDSN = useDSN.Checked;

			settings.SaveWebmailSettings(AdminPanelUtils.GetWebMailDataFolder());

			// drop the database manager kept in the session
			Session.Remove("db_manager");

			// remove control settings from application
			Context.Application.Remove("webmail_settings");
			return true;
		}
		catch (Exception ex)
		{
			// Any failure is logged and reported, and false is returned; create_tables_Click uses
			// that to stop before touching the database.
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Save unsuccessful!");
			return false;
		}
	}

	/// <summary>
	/// Test connection event handler
	/// </summary>
	/// <param name="sender">Sender</param>
	/// <param name="e">Event data</param>
	protected void test_connection_Click(object sender, System.EventArgs e)
	{
		// Utils.SettingsPath is set before any database manager is created.
		Utils.SettingsPath = AdminPanelUtils.GetWebMailFolder();
		DbManager dbManager = null;
		string connectionString = string.Empty;
		SupportedDatabase dbType = SupportedDatabase.MsSqlServer;
		// The manager type and enum value follow the same radio precedence as Save.
		if (intDbTypeMsAccess.Checked)
		{
			dbManager = new MsAccessDbManager();
			dbType = SupportedDatabase.MsAccess;
		}
		else if (intDbTypeMySql.Checked)
		{
			dbManager = new MySqlDbManager();
			dbType = SupportedDatabase.MySql;
		}
		else // mssql
		{
			dbManager = new MsSqlDbManager();
			dbType = SupportedDatabase.MsSqlServer;
		}

		// The stored settings serve only as fallbacks for fields missing from the post.
		WebmailSettings defaultSettings = new WebmailSettings().CreateInstance(AdminPanelUtils.GetWebMailDataFolder());

		// Reads raw posted values by UniqueID; a field absent from the post (null) falls back to
		// the stored value, while a posted empty string is kept.
		txtSqlPassword.Text = Request[txtSqlPassword.UniqueID] ?? defaultSettings.DbPassword;
		txtSqlLogin.Value = Request[txtSqlLogin.UniqueID] ?? defaultSettings.DbLogin;
		txtSqlName.Value = Request[txtSqlName.UniqueID] ?? defaultSettings.DbName;
		txtSqlDsn.Value = Request[txtSqlDsn.UniqueID] ?? defaultSettings.DbDsn;
		txtSqlSrc.Value = Request[txtSqlSrc.UniqueID] ?? defaultSettings.DbHost;
		txtAccessFile.Value = Request[txtAccessFile.UniqueID] ?? defaultSettings.DbPathToMdb;
		odbcConnectionString.Value = Request[odbcConnectionString.UniqueID] ?? defaultSettings.DbCustomConnectionString;

		// A browser posts nothing for an unchecked checkbox, so the key's presence means checked.
		useCS.Checked = Request[useCS.UniqueID] != null;
		useDSN.Checked = Request[useDSN.UniqueID] != null;


		// Remembers the typed password so the form keeps showing it after this postback.
		Session["TrySqlPassword"] = txtSqlPassword.Text;
		txtSqlPassword.Attributes.Add("Value", txtSqlPassword.Text);


		// The DSN is passed only when its box is checked; otherwise an empty string goes to
		// CreateConnectionString.
		string dsn = txtSqlDsn.Value;
		if (!useDSN.Checked)
		{
			dsn = string.Empty;
		}

		// The connection string is built purely from form values; nothing is saved by a test.
		connectionString = DbManager.CreateConnectionString(
			useCS.Checked,
			odbcConnectionString.Value,
			dsn,
			dbType,
			txtAccessFile.Value,
			txtSqlLogin.Value,
			txtSqlPassword.Text,
			txtSqlName.Value,
			txtSqlSrc.Value
			);
		try
		{
			// Only WebMailDatabaseException is caught here; any other exception propagates after
			// Disconnect runs in finally.
			dbManager.Connect(connectionString);
			AdminPanelUtils.SetPageReportMessage(Page, "Connect successful!");
		}
		catch (WebMailDatabaseException ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Connect unsuccessful!");
		}
		finally
		{
			dbManager.Disconnect();
		}
	}

	/// <summary>
	/// Creates tables if not exists.
	/// </summary>
	/// <param name="sender">Sender</param>
	/// <param name="e">Event data</param>
	protected void create_tables_Click(object sender, System.EventArgs e)
	{
		// Saves the form first, because the tables are created in the database described by the
		// stored settings.
		bool bCriticalErrors = false;
		bCriticalErrors = !Save();
		// Keeps the typed password for redisplay; on the early return below, the posted values
		// stay in the form.
		Session["TrySqlPassword"] = txtSqlPassword.Text;
		txtSqlPassword.Attributes.Add("Value", txtSqlPassword.Text);
		// no tables in the database of the old settings when the chosen one could not be saved
		if (bCriticalErrors) return;
		WebmailSettings settings = new WebmailSettings().CreateInstance(
			AdminPanelUtils.GetWebMailDataFolder());

		// The stored prefix is prepended to every table name, both when checking and when
		// creating.
		string prefix = settings.DbPrefix;
		string[] existTables = new string[] { };
		// 28 base table names, created in this order.
		string[] expectedTables = new string[] {
			"a_users"
			, "awm_accounts"
			, "awm_addr_book"
			, "awm_addr_groups"
			, "awm_addr_groups_contacts"
			, "awm_columns"
			, "awm_filters"
			, "awm_folders"
			, "awm_folders_tree"
			, "awm_messages"
			, "awm_messages_body"
			, "awm_reads"
			, "awm_senders"
			, "awm_settings"
			, "awm_domains"
			, "awm_temp"
			, "awm_subadmin_domains"
			, "awm_subadmins"
	        , "acal_calendars"
	        , "acal_events"
	        , "acal_users_data"
	        , "acal_publications"
	        , "acal_sharing"
	        , "acal_eventrepeats"
	        , "acal_exclusions"
	        , "acal_appointments"
	        , "acal_cron_runs"
	        , "acal_reminders"
		};
		bool BreakCycle = false;

		Utils.SettingsPath = AdminPanelUtils.GetWebMailFolder();
		// The storage is built from the settings just saved, not from the form.
		DbStorage dbStorage = DbStorageCreator.CreateDatabaseStorage(null, AdminPanelUtils.GetWebMailDataFolder());

		// If connecting or listing fails, existTables stays empty, the flag is set, and the
		// creation step below still runs.
		try
		{
			// test of connection to the database
			dbStorage.Connect();

			// get existing table names
			existTables = dbStorage.GetTablesNames();
		}
		catch (WebMailDatabaseException ex)
		{
			Log.WriteException(ex);
			AdminPanelUtils.SetPageErrorMessage(Page, "Creating table error!");
			bCriticalErrors = true;
		}
		finally
		{
			dbStorage.Disconnect();
		}

		// test of exists tables
		for (int i = 0; i < existTables.Length; ++i)
		{
			string tbl = existTables[i];
			foreach (string expectedTable in expectedTables)
			{
				if (String.Compare(tbl, String.Format("{0}{1}", prefix, expectedTable), true, System.Globalization.CultureInfo.InvariantCulture) == 0)
				{
					BreakCycle = true;
					break;
				}
			}
			if (BreakCycle)
			{
				break;
			}
		}
		// A single matching table aborts the whole creation, so no table is created.
		if (BreakCycle)
		{
			AdminPanelUtils.SetPageErrorMessage(Page, "Some tables exist. You must rename or remove it.");
			bCriticalErrors = true;
		}
		else
		{
			// create tables
			try
			{
				// Each table has its own try, so one failed CreateTable is logged and the loop
				// goes on; the outer catch covers a failed Connect.
				dbStorage.Connect();
				foreach (string sTable in expectedTables)
				{
					try
					{
						dbStorage.CreateTable(sTable, prefix);
					}
					catch (WebMailDatabaseException ex)
					{
						Log.WriteException(ex);
						AdminPanelUtils.SetPageErrorMessage(Page, "Creating table error!");
						bCriticalErrors = true;
					}
				}
			}
			catch (WebMailDatabaseException ex)
			{
				Log.WriteException(ex);
				AdminPanelUtils.SetPageErrorMessage(Page, "Creating table error!");
				bCriticalErrors = true;
			}
			finally
			{
				dbStorage.Disconnect();
			}
			// The success message appears only when no step failed, including the earlier listing.
			if (!bCriticalErrors)
			{
				AdminPanelUtils.SetPageReportMessage(Page, "Tables created!");
			}
		}
		// Reloads the form from the stored settings.
		InitControl();
	}

	/// <summary>
	/// Submit event handler
	/// </summary>
	/// <param name="sender">Sender</param>
	/// <param name="e">Event data</param>
	protected void submit_btn_Click(object sender, System.EventArgs e)
	{
		// The result of Save is ignored; after a failed save, InitControl shows the stored values
		// again.
		Save();
		InitControl();
	}
}

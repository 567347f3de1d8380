/*
 * Upgrades the database schema in three numbered stages while building an HTML progress report in
 * sb. Page_Load returns at once unless the session holds "AUTH"; otherwise it creates the listed
 * tables, asks storage to alter each field named in alterFields, refreshes active calendars, then
 * creates the indexes in awm_alterIndexes. Each table, field and index is tried on its own: a
 * failure is logged, written to the report and counted in _errorCounter, and the run goes on. Only
 * errors outside those handlers mark the update unsuccessful, and storage.Disconnect runs in a
 * finally block.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Text;
using WebMail;

public partial class ModulesWebMail_updatedb : System.Web.UI.Page
{
    protected HtmlGenericControl P1;
    protected HtmlForm Form1;

    /// <summary>
    /// Accumulates the HTML report; each stage appends a numbered heading followed by a list with
    /// one item per table, field or index.
    /// </summary>
    protected StringBuilder sb = new StringBuilder();

    /// <summary>
    /// Incremented once for every failed table creation, field alteration, table update or index
    /// creation; a failure never stops the run.
    /// </summary>
    protected int _errorCounter = 0;
    /// <summary>
    /// Counts stages started and supplies their visible numbers: with a non-empty table list,
    /// creation is stage 1, updates 2 and indexes 3.
    /// </summary>
    protected int _allOps = 0;

    protected void Page_Load(Object sender, EventArgs e)
    {
     // Without an "AUTH" session value the method exits before creating settings or storage
     // objects or touching the database.
     if (Session["AUTH"] == null) return;
        Settings webMailSettings = new SettingsCreator().Create();
        // Declared outside the try block so the finally clause can reach it and call Disconnect.
        DbStorage storage = DbStorageCreator.CreateDatabaseStorage(null);

        String[] awm_newTables;
        // Maps an unprefixed table name to the fields passed one by one to storage.AlterTable; the
        // prefix is supplied separately at call time. Adding the same key twice makes
        // Hashtable.Add throw, and since this runs before the try block that exception is not
        // handled by this page.
        Hashtable alterFields = new Hashtable();
        alterFields.Add("a_users", new AlterField[] { new AlterField("id_user") });      
        alterFields.Add("awm_accounts", new AlterField[] {new AlterField("id_acct"), 
            new AlterField("imap_quota"),
            new AlterField("mailing_list"), 
            new AlterField("id_domain"), 
            new AlterField("mail_protocol"), 
            new AlterField("namespace"),
            new AlterField("use_friendly_nm"),  
            });
        alterFields.Add("awm_folders", new AlterField[] { new AlterField("id_folder"),
            new AlterField("flags") });
        alterFields.Add("awm_folders_tree", new AlterField[] { new AlterField("id") });
        alterFields.Add("awm_filters", new AlterField[] { new AlterField("id_filter"), new AlterField("applied") });
        alterFields.Add("awm_senders", new AlterField[] { new AlterField("id")
            });
        alterFields.Add("awm_columns", new AlterField[] { new AlterField("id")
            });
		alterFields.Add("awm_temp", new AlterField[] { new AlterField("id_temp")
            });
		alterFields.Add("awm_messages", new AlterField[] { new AlterField("id"),
                                                           new AlterField("flags"),
														   new AlterField("sensitivity")
            });
		alterFields.Add("awm_messages_body", new AlterField[] { new AlterField("id")
            });
		alterFields.Add("awm_reads", new AlterField[] { new AlterField("id_read")
            });
        alterFields.Add("awm_settings", new AlterField[] { new AlterField("id_setting"),
            new AlterField("auto_checkmail_interval"),
            new AlterField("white_listing"),
            new AlterField("x_spam"),
            new AlterField("allow_dhtml_editor"),
            new AlterField("allow_direct_mode"),
            new AlterField("hide_contacts"),
            new AlterField("def_editor"),
            new AlterField("def_time_fmt"),
            new AlterField("allow_change_settings"),
            new AlterField("allow_change_account_settings"),
            new AlterField("allow_change_interface_settings"),
            new AlterField("view_mode"),
            new AlterField("layout"),
            new AlterField("def_charset_out"),
            new AlterField("hide_folders"),
			new AlterField("horiz_resizer"),
            new AlterField("vert_resizer"),
            new AlterField("mark"),
            new AlterField("reply")
        });
        alterFields.Add("awm_domains", new AlterField[] { new AlterField("id_domain"),
            new AlterField("override_settings"),
            new AlterField("mail_protocol"),
            new AlterField("mail_out_login"),
            new AlterField("mail_out_pass"),
            new AlterField("mail_out_ssl"),
            new AlterField("mail_in_ssl"),
            new AlterField("mail_out_method"),
            new AlterField("user_quota"),
            new AlterField("allow_webmail"),
            new AlterField("url"),
            new AlterField("site_name"),
            new AlterField("allow_change_interface_settings"),
            new AlterField("settings_mail_protocol"),
            new AlterField("settings_mail_inc_host"),
            new AlterField("settings_mail_inc_port"),
            new AlterField("settings_mail_out_host"),
            new AlterField("settings_mail_out_port"),
            new AlterField("settings_mail_out_auth"),
            new AlterField("allow_direct_mode"),
            new AlterField("direct_mode_is_def"),
            new AlterField("attachment_size_limit"),
            new AlterField("allow_attachment_limit"),
            new AlterField("mailbox_size_limit"),
            new AlterField("allow_mailbox_limit"),
            new AlterField("take_quota"),
            new AlterField("allow_new_users_change_settings"),
            new AlterField("allow_auto_reg_on_login"),
            new AlterField("def_user_charset"),
            new AlterField("allow_users_change_charset"),
            new AlterField("allow_users_change_timezone"),
            new AlterField("allow_users_change_skin"),
            new AlterField("allow_users_change_lang"),
            new AlterField("show_text_labels"),
            new AlterField("allow_ajax"),
            new AlterField("allow_editor"),
            new AlterField("hide_login_mode"),
            new AlterField("domain_to_use"),
            new AlterField("allow_choosing_lang"),
            new AlterField("allow_advanced_login"),
            new AlterField("allow_auto_detect_and_correct"),
            new AlterField("allow_users_add_accounts"),
            new AlterField("allow_users_change_account_def"),
            new AlterField("def_user_timezone"),
            new AlterField("def_user_timeformat"),
            new AlterField("msgs_per_page"),
            new AlterField("skin"),
            new AlterField("lang"),
            new AlterField("allow_contacts"),
            new AlterField("contacts_per_page"),
            new AlterField("allow_calendar"),
            new AlterField("cal_week_starts_on"),
            new AlterField("cal_show_weekends"),
            new AlterField("cal_workday_starts"),
            new AlterField("cal_workday_ends"),
            new AlterField("cal_show_workday"),
            new AlterField("cal_default_tab"),
            new AlterField("global_addr_book"),
            new AlterField("layout"),
            new AlterField("view_mode"),
            new AlterField("check_interval"),
            new AlterField("allow_registration"),
            new AlterField("allow_pass_reset"),
            new AlterField("allow_change_account_settings"),
            new AlterField("save_mail"),
            new AlterField("internal"),
            new AlterField("allow_new_users_register")
            });
			
       alterFields.Add("awm_addr_book", new AlterField[] { new AlterField("id_addr"),
            new AlterField("use_frequency"),
            new AlterField("auto_create"),
            new AlterField("str_id"),
            new AlterField("deleted"),
            new AlterField("date_created"),
            new AlterField("date_modified")
            });
        alterFields.Add("awm_addr_groups", new AlterField[] { new AlterField("id_group"),
            new AlterField("email"),
            new AlterField("company"),
            new AlterField("street"),
            new AlterField("city"),
            new AlterField("state"),
            new AlterField("zip"),
            new AlterField("country"),
            new AlterField("phone"),
            new AlterField("fax"),
            new AlterField("web"),
            new AlterField("organization"),
            new AlterField("use_frequency"),
            new AlterField("str_id")
            });

        alterFields.Add("acal_events", new AlterField[] { new AlterField("event_repeats"),
            new AlterField("event_text"),
            new AlterField("event_str_id"),
            new AlterField("event_last_modified"),
            new AlterField("event_owner_email"),
            new AlterField("event_appointment_access")
            });

        alterFields.Add("acal_calendars", new AlterField[] { new AlterField("calendar_description"),
            new AlterField("calendar_str_id")
            });

        alterFields.Add("acal_publications", new AlterField[] { new AlterField("access_type")
            });

        alterFields.Add("acal_exclusions", new AlterField[] {  new AlterField("id_recurrence_date"),
            new AlterField("event_last_modified")
            });

        alterFields.Add("acal_users_data", new AlterField[] {  new AlterField("reminders_web_url"),
            new AlterField("autoaddinvitation")
            });

        alterFields.Add("acal_sharing", new AlterField[] {  new AlterField("calendar_active")
            });
       
        try
        {
            // Tables passed to storage.CreateTable in this order, by unprefixed name, with the
            // settings prefix passed alongside.
            awm_newTables = new String[]{"awm_senders",
                                    "awm_domains",
									"acal_calendars",
									"acal_events",
									"acal_users_data",
									"acal_sharing",
                                    "acal_publications",
									"acal_eventrepeats",
									"acal_exclusions",
									"acal_appointments",
                                    "acal_cron_runs",
                                    "acal_reminders",
									"awm_subadmins",
                                    "awm_subadmin_domains"
                                    };
                         
            // Each entry holds the prefixed table name, an index name suffix and the column, in
            // the positional order CreateIndex receives them. Keys are only report labels, which
            // is why two indexes on one table use _0 and _1: Hashtable keys must be unique.
            // Example: with DbPrefix "wm_", "awm_folders_1" yields { "wm_awm_folders",
            // "_id_parent_index", "id_parent" }.
            Hashtable awm_alterIndexes = new Hashtable();
            awm_alterIndexes.Add("awm_reads", new string[] { webMailSettings.Common.DbPrefix + "awm_reads", "_id_acct_index", "id_acct" });
            awm_alterIndexes.Add("awm_columns_0", new string[] { webMailSettings.Common.DbPrefix + "awm_columns", "_id_user_index", "id_user" });
            awm_alterIndexes.Add("awm_columns_1", new string[] { webMailSettings.Common.DbPrefix + "awm_columns", "_id_column_index", "id_column" });
            awm_alterIndexes.Add("awm_messages_0", new string[] { webMailSettings.Common.DbPrefix + "awm_messages", "_id_folder_srv_index", "id_folder_srv" });
            awm_alterIndexes.Add("awm_messages_1", new string[] { webMailSettings.Common.DbPrefix + "awm_messages", "_id_folder_db_index", "id_folder_db" });
            awm_alterIndexes.Add("awm_settings", new string[] { webMailSettings.Common.DbPrefix + "awm_settings", "_id_user_index", "id_user" });
            awm_alterIndexes.Add("awm_senders", new string[] { webMailSettings.Common.DbPrefix + "awm_senders", "_id_user_index", "id_user" });
            awm_alterIndexes.Add("awm_accounts", new string[] { webMailSettings.Common.DbPrefix + "awm_accounts", "_id_user_index", "id_user" });
            awm_alterIndexes.Add("awm_addr_groups", new string[] { webMailSettings.Common.DbPrefix + "awm_addr_groups", "_id_user_index", "id_user" });
            awm_alterIndexes.Add("awm_addr_book", new string[] { webMailSettings.Common.DbPrefix + "awm_addr_book", "_id_user_index", "id_user" });
            awm_alterIndexes.Add("awm_folders_0", new string[] { webMailSettings.Common.DbPrefix + "awm_folders", "_id_acct_index", "id_acct" });
            awm_alterIndexes.Add("awm_folders_1", new string[] { webMailSettings.Common.DbPrefix + "awm_folders", "_id_parent_index", "id_parent" });
            awm_alterIndexes.Add("awm_folders_tree_0", new string[] { webMailSettings.Common.DbPrefix + "awm_folders_tree", "_id_folder_index", "id_folder" });
            awm_alterIndexes.Add("awm_folders_tree_1", new string[] { webMailSettings.Common.DbPrefix + "awm_folders_tree", "_id_parent_index", "id_parent" });
            awm_alterIndexes.Add("awm_filters_0", new string[] { webMailSettings.Common.DbPrefix + "awm_filters", "_id_acct_index", "id_acct" });
            awm_alterIndexes.Add("awm_filters_1", new string[] { webMailSettings.Common.DbPrefix + "awm_filters", "_id_folder_index", "id_folder" });
            

            // One connection serves all three stages; a failure here jumps to the outer catch, so
            // no stage runs.
            storage.Connect();

            //Create new tables

            if (awm_newTables.Length > 0)
            {
                // _allOps is read before its increment, so the heading number is the count of
                // stages already started plus one.
                sb.AppendFormat("<font color='black' sise='3' face='verdana'><b>{0}</b>. Start create tables:</font><br />", _allOps + 1);
                _allOps++;
                sb.Append("<ul>");

                foreach (string table in awm_newTables)
                {
                    sb.Append("<li>");
                    sb.AppendFormat("<font color='black' sise='3' face='verdana'>Create <b>{0}</b>:</font><BR />", table);
                    // Each table has its own handler, so a failed creation is logged, reported
                    // under that table and counted, and the loop moves to the next table.
                    try
                    {
                        storage.CreateTable(table, webMailSettings.Common.DbPrefix);
                        sb.AppendFormat("<font color='#808080' sise='3' face='verdana'>{0} create successful</font><BR />", table);
                    }
                    catch (Exception e1)
                    {
                        Log.WriteException(e1);
                        sb.AppendFormat("<font color='#808080' sise='3' face='verdana'>{0}</font><BR />", e1.InnerException.Message);
                        _errorCounter++;
                    }
                    sb.Append("</li>");
                }
                sb.Append("</ul>");
            }

            //Alter tables

            sb.AppendFormat("<font color='black' sise='3' face='verdana'><b>{0}</b>. Start update tables:</font><BR />", _allOps + 1);
            // The update heading is printed whether or not alterFields has entries; the else
            // branch then reports that nothing needs updating.
            _allOps++;
            if (alterFields.Count > 0)
            {
                // Hashtable enumeration does not follow the order of the Add calls, so the order
                // tables are updated in is not fixed by this code; each field array keeps its own
                // order.
                foreach (DictionaryEntry o in alterFields)
                {
                    string curTable = o.Key.ToString();
                    // This per-table handler catches anything the per-field handlers do not, such
                    // as a failed cast of the entry's value, so one bad entry does not stop the
                    // other tables.
                    try
                    {
                        sb.Append("<ul><li>");
                    sb.AppendFormat("<font color='black' sise='3' face='verdana'>Update <b>{0}</b>:</font>", curTable);

                    AlterField[] af = (AlterField[])o.Value;
                    sb.Append("<ul>");
                    foreach (AlterField field in af)
                    {
                        // Each field is altered independently: a failure is logged, its message
                        // appended after the field's list item, counted, and the next field is
                        // tried.
                        try
                        {
                            sb.AppendFormat("<li><font color='black' sise='3' face='verdana'>Update Field {0}:</font></li>", field.Name);
                            // Only the field name reaches storage; the table name stays unprefixed
                            // and the prefix goes as a separate argument.
                            storage.AlterTable(curTable, field.Name, webMailSettings.Common.DbPrefix);
                            sb.AppendFormat("<font color='#808080' sise='3' face='verdana'> Done</font>");
                        }
                        catch (Exception e3)
                        {
                            Log.WriteException(e3);
                            sb.AppendFormat("<font color='#808080' sise='3' face='verdana'> {0}</font>", e3.InnerException.Message);
                            _errorCounter++;
                        }
                    }

                    // Closes the field list and the table's list opened earlier in this iteration.
                    sb.Append("</ul></li></ul>");


                }
                catch (Exception e2)
                {
                    Log.WriteException(e2);
                        sb.AppendFormat("<font color='#808080' sise='3' face='verdana'>{0}</font>", e2.InnerException.Message);
                        _errorCounter++;
                    
                }
            }
            }
            else
            {
                sb.AppendFormat("<font color='#808080' sise='3' face='verdana'>There are no tables for updating</font><BR /><BR />");
            }
			// Runs after all table updates and before the indexes; it sits outside the per-item
			// handlers, so an exception here skips the index stage and reports the whole update as
			// unsuccessful.
			storage.UpdateActiveCalendars();


            //Create new indexes for new tables

            sb.AppendFormat("<br /><font color='black' sise='3' face='verdana'><b>{0}</b>. Start create new index:</font><BR />", _allOps + 1);
            _allOps++;
            sb.Append("<ul>");
            // Index creation order also follows Hashtable enumeration, not the listing order
            // above.
            foreach (DictionaryEntry entry in awm_alterIndexes)
            {
                string[] s = (string[])entry.Value;
                try
                {
                    sb.Append("<li>");
                    // The report line is written before CreateIndex is called, so a failing index
                    // still appears in the list, followed by its error message.
                    sb.AppendFormat("<font color='black' sise='3' face='verdana'>Create <b>{0}</b> with params <b>{1}</b>, <b>{2}</b>, <b>{3}</b>.</font>", entry.Key, s[0], s[1], s[2]);
                    sb.Append("</li>");
                    storage.CreateIndex(s[0], s[1], s[2]);
                }
                catch (Exception e1)
                {
                    Log.WriteException(e1);
                    sb.AppendFormat("<font color='#808080' sise='3' face='verdana'>{0}</font>", e1.InnerException.Message);
                    _errorCounter++;
                }
            }
            sb.Append("</ul>");
            
            // The label shows the same completion text whatever _errorCounter holds; per-item
            // errors are recorded in sb and in the log.
            outputLabel.Text = string.Format("Update is done!", _errorCounter);
            sb.Append("<hr />");
            outputLabel.ForeColor = Color.Black;
            outputLabel.Font.Bold = true;
            
        }
        catch (Exception exception)
        {
            Log.WriteException(exception);
            // Reached only for errors outside the per-item handlers, such as a failed Connect or
            // UpdateActiveCalendars; the label turns red and shows the exception's own message.
            OutputUnsuccess(exception);
        }
        finally
        {
            // Runs on success and failure alike, including when Connect itself threw.
            storage.Disconnect();
        }
    }

    private void OutputUnsuccess(Exception ex)
    {
        outputLabel.Text = "Update unsuccessful! Error: " + ex.Message;
        outputLabel.ForeColor = Color.Red;
        outputLabel.Font.Bold = true;
    }

    protected System.Web.UI.WebControls.Label outputLabel;

    /// <summary>
    /// Describes one column change for AlterTable. Only Name is read in this class; the
    /// one-argument constructor, the only one used here, sets the other four fields to empty
    /// strings rather than null.
    /// </summary>
    public struct AlterField
    {
        public string Name;
        public string Action;
        public string Default;
        public string Type;
        public string Null;

        public AlterField(string _name)
        {
            Name = _name;
            Action = ""; Default = ""; Type = ""; Null = "";
        }

        public AlterField(string _name, string _action, string _default, string _type, string _null)
        {
            Name = _name;
            Action = _action;
            Default = _default;
            Type = _type;
            Null = _null;
        }
    }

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
}

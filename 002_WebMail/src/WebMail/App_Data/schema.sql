-- The tables of the web mail and its calendar (MySQL/MariaDB). setup.sh loads this file into the
-- database of App_Data/settings.xml; the admin panel creates each table from its statement here,
-- with the settings' table prefix before its name. An index is named as the admin panel's update
-- names it (table_column_index), so that the update finds it.

CREATE TABLE IF NOT EXISTS a_users (
  id_user INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  deleted TINYINT(1) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_accounts (
  id_acct INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL DEFAULT 0,
  def_acct TINYINT(1) NOT NULL DEFAULT 1,
  deleted TINYINT(1) NOT NULL DEFAULT 0,
  email VARCHAR(255) NOT NULL DEFAULT '',
  mail_protocol TINYINT NOT NULL DEFAULT 1,
  mail_inc_host VARCHAR(255) NOT NULL DEFAULT '',
  mail_inc_login VARCHAR(255) NOT NULL DEFAULT '',
  mail_inc_pass VARCHAR(255) NOT NULL DEFAULT '',
  mail_inc_port INT NOT NULL DEFAULT 143,
  mail_out_host VARCHAR(255) NOT NULL DEFAULT '',
  mail_out_login VARCHAR(255) NOT NULL DEFAULT '',
  mail_out_pass VARCHAR(255) NOT NULL DEFAULT '',
  mail_out_port INT NOT NULL DEFAULT 25,
  mail_out_auth TINYINT(1) NOT NULL DEFAULT 0,
  friendly_nm VARCHAR(255) NOT NULL DEFAULT '',
  use_friendly_nm TINYINT(1) NOT NULL DEFAULT 1,
  def_order TINYINT NOT NULL DEFAULT 0,
  getmail_at_login TINYINT(1) NOT NULL DEFAULT 0,
  mail_mode TINYINT NOT NULL DEFAULT 0,
  mails_on_server_days SMALLINT NOT NULL DEFAULT 0,
  signature TEXT,
  signature_type TINYINT NOT NULL DEFAULT 1,
  signature_opt TINYINT NOT NULL DEFAULT 0,
  `delimiter` CHAR(1) NOT NULL DEFAULT '.',
  mailbox_size BIGINT NOT NULL DEFAULT 0,
  id_domain INT NOT NULL DEFAULT 0,
  mailing_list TINYINT(1) NOT NULL DEFAULT 0,
  imap_quota INT NOT NULL DEFAULT 0,
  namespace VARCHAR(255) NOT NULL DEFAULT '',
  KEY awm_accounts_id_user_index (id_user)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_settings (
  id_setting INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  msgs_per_page SMALLINT NOT NULL DEFAULT 20,
  auto_checkmail_interval INT NOT NULL DEFAULT 0,
  white_listing TINYINT(1) NOT NULL DEFAULT 0,
  x_spam TINYINT(1) NOT NULL DEFAULT 0,
  last_login DATETIME NULL,
  logins_count INT NOT NULL DEFAULT 0,
  def_skin VARCHAR(255) NOT NULL DEFAULT '',
  def_lang VARCHAR(255) NOT NULL DEFAULT '',
  def_charset_inc INT NOT NULL DEFAULT 65001,
  def_charset_out INT NOT NULL DEFAULT 65001,
  def_timezone SMALLINT NOT NULL DEFAULT 13,
  def_date_fmt TINYINT NOT NULL DEFAULT 0,
  contacts_per_page SMALLINT NOT NULL DEFAULT 20,
  def_time_fmt TINYINT NOT NULL DEFAULT 0,
  def_editor TINYINT(1) NOT NULL DEFAULT 1,
  allow_dhtml_editor TINYINT(1) NOT NULL DEFAULT 1,
  allow_direct_mode TINYINT(1) NOT NULL DEFAULT 0,
  allow_change_settings TINYINT(1) NOT NULL DEFAULT 1,
  allow_change_account_settings TINYINT(1) NOT NULL DEFAULT 1,
  allow_change_interface_settings TINYINT(1) NOT NULL DEFAULT 1,
  hide_contacts TINYINT(1) NOT NULL DEFAULT 0,
  hide_folders TINYINT(1) NOT NULL DEFAULT 0,
  view_mode TINYINT NOT NULL DEFAULT 1,
  layout TINYINT NOT NULL DEFAULT 0,
  horiz_resizer SMALLINT NOT NULL DEFAULT 150,
  vert_resizer SMALLINT NOT NULL DEFAULT 115,
  mark TINYINT NOT NULL DEFAULT 0,
  reply TINYINT NOT NULL DEFAULT 0,
  mailbox_limit BIGINT NOT NULL DEFAULT 0,
  UNIQUE KEY awm_settings_id_user_index (id_user)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_addr_groups_contacts (
  id_group INT NOT NULL,
  id_addr INT NOT NULL,
  PRIMARY KEY (id_group, id_addr)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_folders (
  id_folder INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_acct INT NOT NULL,
  type TINYINT NOT NULL DEFAULT 4,
  name VARCHAR(255) NOT NULL DEFAULT '',
  full_path VARCHAR(255) NOT NULL DEFAULT '',
  id_parent INT NOT NULL DEFAULT -1,
  sync_type TINYINT NOT NULL DEFAULT 0,
  hide TINYINT(1) NOT NULL DEFAULT 0,
  fld_order SMALLINT NOT NULL DEFAULT 1,
  flags VARCHAR(255) NOT NULL DEFAULT '',
  KEY awm_folders_id_acct_index (id_acct)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_messages (
  id_msg INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_acct INT NOT NULL,
  id_folder_srv INT NOT NULL DEFAULT 0,
  id_folder_db INT NOT NULL,
  str_uid VARCHAR(255) NOT NULL DEFAULT '',
  int_uid BIGINT NOT NULL DEFAULT 0,
  from_msg TEXT,
  to_msg TEXT,
  subject TEXT,
  msg_date DATETIME NULL,
  size INT NOT NULL DEFAULT 0,
  attachments TINYINT(1) NOT NULL DEFAULT 0,
  seen TINYINT(1) NOT NULL DEFAULT 0,
  priority TINYINT NOT NULL DEFAULT 3,
  sensitivity TINYINT NOT NULL DEFAULT 0,
  flags INT NOT NULL DEFAULT 0,
  deleted TINYINT(1) NOT NULL DEFAULT 0,
  KEY awm_messages_id_folder_srv_index (id_folder_srv),
  KEY awm_messages_id_folder_db_index (id_folder_db)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_messages_body (
  id_msg INT NOT NULL PRIMARY KEY,
  msg LONGBLOB NOT NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_calendars (
  calendar_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  user_id INT NOT NULL,
  calendar_name VARCHAR(100) NOT NULL DEFAULT '',
  calendar_description TEXT,
  calendar_color INT NOT NULL DEFAULT 1,
  calendar_active TINYINT(1) NOT NULL DEFAULT 1,
  calendar_str_id VARCHAR(255)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_events (
  event_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  calendar_id INT NOT NULL,
  event_timefrom DATETIME NOT NULL,
  event_timetill DATETIME NOT NULL,
  event_allday TINYINT(1) NOT NULL DEFAULT 0,
  event_name VARCHAR(255) NOT NULL DEFAULT '',
  event_text TEXT,
  event_priority TINYINT NOT NULL DEFAULT 0,
  event_repeats TINYINT NOT NULL DEFAULT 0,
  event_str_id VARCHAR(255),
  event_last_modified DATETIME NULL,
  event_owner_email VARCHAR(255) NOT NULL DEFAULT '',
  event_appointment_access TINYINT NOT NULL DEFAULT 1
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_eventrepeats (
  id_repeat INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_event INT NOT NULL,
  repeat_period TINYINT NOT NULL DEFAULT 0,
  repeat_order TINYINT NOT NULL DEFAULT 1,
  repeat_num INT NOT NULL DEFAULT 0,
  repeat_until DATETIME NULL,
  week_number TINYINT NULL,
  repeat_end TINYINT NOT NULL DEFAULT 0,
  excluded TINYINT NOT NULL DEFAULT 0,
  sun TINYINT NOT NULL DEFAULT 0,
  mon TINYINT NOT NULL DEFAULT 0,
  tue TINYINT NOT NULL DEFAULT 0,
  wed TINYINT NOT NULL DEFAULT 0,
  thu TINYINT NOT NULL DEFAULT 0,
  fri TINYINT NOT NULL DEFAULT 0,
  sat TINYINT NOT NULL DEFAULT 0,
  UNIQUE KEY id_event_index (id_event)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_exclusions (
  id_exclusion INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_event INT NOT NULL,
  id_calendar INT NOT NULL,
  id_repeat INT NOT NULL,
  event_timefrom DATETIME NULL,
  event_timetill DATETIME NULL,
  event_name VARCHAR(255),
  event_text TEXT,
  event_allday TINYINT(1) NOT NULL DEFAULT 0,
  event_last_modified DATETIME NULL,
  id_recurrence_date DATETIME NULL,
  is_deleted TINYINT(1) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_reminders (
  id_reminder INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_event INT NOT NULL,
  id_user INT NULL,
  notice_type TINYINT NOT NULL DEFAULT 0,
  remind_offset INT NOT NULL DEFAULT 0,
  sent TINYINT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_appointments (
  id_appointment INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_event INT NOT NULL,
  id_user INT NOT NULL DEFAULT -1,
  email VARCHAR(255) NOT NULL DEFAULT '',
  access_type TINYINT NOT NULL DEFAULT 0,
  status TINYINT NOT NULL DEFAULT 0,
  hash VARCHAR(32) NOT NULL DEFAULT ''
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_users_data (
  settings_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  user_id INT NOT NULL,
  timeformat TINYINT NOT NULL DEFAULT 1,
  dateformat TINYINT NOT NULL DEFAULT 1,
  showweekends TINYINT NOT NULL DEFAULT 1,
  workdaystarts TINYINT NOT NULL DEFAULT 9,
  workdayends TINYINT NOT NULL DEFAULT 18,
  showworkday TINYINT NOT NULL DEFAULT 0,
  weekstartson TINYINT NOT NULL DEFAULT 0,
  defaulttab TINYINT NOT NULL DEFAULT 2,
  country VARCHAR(2) NOT NULL DEFAULT '',
  timezone SMALLINT NULL,
  alltimezones TINYINT NOT NULL DEFAULT 0,
  autoaddinvitation TINYINT NOT NULL DEFAULT 0,
  reminders_web_url VARCHAR(255) NOT NULL DEFAULT '',
  UNIQUE KEY user_id_index (user_id)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_sharing (
  id_share INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  id_calendar INT NOT NULL,
  id_to_user INT NOT NULL DEFAULT 0,
  str_to_email VARCHAR(255) NOT NULL DEFAULT '',
  int_access_level TINYINT NOT NULL DEFAULT 2,
  calendar_active TINYINT(1) NOT NULL DEFAULT 1
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_publications (
  id_publication INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  id_calendar INT NOT NULL,
  str_md5 VARCHAR(32) NOT NULL,
  int_access_level TINYINT NOT NULL DEFAULT 1,
  access_type TINYINT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS acal_cron_runs (
  id_run INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  run_date DATETIME NOT NULL,
  run_date_log DATETIME NOT NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_subadmins (
  id_admin INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  login VARCHAR(255) NOT NULL DEFAULT '',
  password VARCHAR(255) NOT NULL DEFAULT '',
  description VARCHAR(255) NOT NULL DEFAULT '',
  UNIQUE KEY login_index (login)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_subadmin_domains (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_admin INT NOT NULL,
  id_domain INT NOT NULL
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_domains (
  id_domain INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255) NOT NULL DEFAULT '',
  url VARCHAR(255) NOT NULL DEFAULT '',
  site_name VARCHAR(255) NOT NULL DEFAULT '',
  settings_mail_protocol TINYINT NOT NULL DEFAULT 1,
  settings_mail_inc_host VARCHAR(255) NOT NULL DEFAULT '',
  settings_mail_inc_port INT NOT NULL DEFAULT 143,
  settings_mail_out_host VARCHAR(255) NOT NULL DEFAULT '',
  settings_mail_out_port INT NOT NULL DEFAULT 25,
  settings_mail_out_auth TINYINT NOT NULL DEFAULT 0,
  allow_direct_mode TINYINT(1) NOT NULL DEFAULT 0,
  direct_mode_is_def TINYINT(1) NOT NULL DEFAULT 0,
  attachment_size_limit BIGINT NOT NULL DEFAULT 0,
  allow_attachment_limit TINYINT(1) NOT NULL DEFAULT 0,
  mailbox_size_limit BIGINT NOT NULL DEFAULT 0,
  allow_mailbox_limit TINYINT(1) NOT NULL DEFAULT 0,
  take_quota TINYINT(1) NOT NULL DEFAULT 0,
  allow_new_users_change_settings TINYINT(1) NOT NULL DEFAULT 0,
  allow_auto_reg_on_login TINYINT(1) NOT NULL DEFAULT 0,
  allow_users_add_accounts TINYINT(1) NOT NULL DEFAULT 0,
  allow_users_change_account_def TINYINT(1) NOT NULL DEFAULT 0,
  def_user_charset INT NOT NULL DEFAULT 65001,
  allow_users_change_charset TINYINT(1) NOT NULL DEFAULT 0,
  def_user_timezone SMALLINT NOT NULL DEFAULT 0,
  allow_users_change_timezone TINYINT(1) NOT NULL DEFAULT 0,
  msgs_per_page SMALLINT NOT NULL DEFAULT 20,
  skin VARCHAR(255) NOT NULL DEFAULT '',
  lang VARCHAR(255) NOT NULL DEFAULT '',
  allow_users_change_skin TINYINT(1) NOT NULL DEFAULT 0,
  allow_users_change_lang TINYINT(1) NOT NULL DEFAULT 0,
  show_text_labels TINYINT(1) NOT NULL DEFAULT 0,
  allow_ajax TINYINT(1) NOT NULL DEFAULT 1,
  allow_editor TINYINT(1) NOT NULL DEFAULT 0,
  allow_contacts TINYINT(1) NOT NULL DEFAULT 0,
  allow_calendar TINYINT(1) NOT NULL DEFAULT 0,
  view_mode TINYINT NOT NULL DEFAULT 0,
  save_mail SMALLINT NOT NULL DEFAULT 0,
  hide_login_mode TINYINT NOT NULL DEFAULT 0,
  domain_to_use VARCHAR(255) NOT NULL DEFAULT '',
  allow_advanced_login TINYINT(1) NOT NULL DEFAULT 0,
  allow_auto_detect_and_correct TINYINT(1) NOT NULL DEFAULT 0,
  allow_choosing_lang TINYINT(1) NOT NULL DEFAULT 0,
  override_settings TINYINT(1) NOT NULL DEFAULT 0,
  internal TINYINT(1) NOT NULL DEFAULT 0,
  mail_in_ssl TINYINT(1) NOT NULL DEFAULT 0,
  mail_out_login VARCHAR(255) NOT NULL DEFAULT '',
  mail_out_pass VARCHAR(255) NOT NULL DEFAULT '',
  mail_out_ssl TINYINT(1) NOT NULL DEFAULT 0,
  mail_out_method TINYINT NOT NULL DEFAULT 0,
  user_quota BIGINT NOT NULL DEFAULT 0,
  allow_webmail TINYINT(1) NOT NULL DEFAULT 1,
  layout TINYINT NOT NULL DEFAULT 0,
  check_interval SMALLINT NOT NULL DEFAULT 0,
  allow_registration TINYINT(1) NOT NULL DEFAULT 0,
  allow_pass_reset TINYINT(1) NOT NULL DEFAULT 0,
  allow_change_interface_settings TINYINT(1) NOT NULL DEFAULT 0,
  allow_change_account_settings TINYINT(1) NOT NULL DEFAULT 0,
  contacts_per_page SMALLINT NOT NULL DEFAULT 20,
  global_addr_book TINYINT NOT NULL DEFAULT 0,
  cal_week_starts_on TINYINT NOT NULL DEFAULT 0,
  cal_show_weekends TINYINT NOT NULL DEFAULT 1,
  cal_workday_starts TINYINT NOT NULL DEFAULT 9,
  cal_workday_ends TINYINT NOT NULL DEFAULT 18,
  cal_show_workday TINYINT NOT NULL DEFAULT 1,
  cal_default_tab TINYINT NOT NULL DEFAULT 2
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_folders_tree (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_folder INT NOT NULL,
  id_parent INT NOT NULL,
  folder_level TINYINT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_reads (
  id_read INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_acct INT NOT NULL,
  str_uid VARCHAR(255) NOT NULL DEFAULT '',
  tmp TINYINT(1) NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_filters (
  id_filter INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_acct INT NOT NULL,
  field TINYINT NOT NULL DEFAULT 0,
  `condition` TINYINT NOT NULL DEFAULT 0,
  filter VARCHAR(255) NOT NULL DEFAULT '',
  action TINYINT NOT NULL DEFAULT 0,
  id_folder INT NOT NULL DEFAULT 0,
  applied TINYINT(1) NOT NULL DEFAULT 1
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_columns (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_column INT NOT NULL,
  id_user INT NOT NULL,
  column_value INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_senders (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  email VARCHAR(255) NOT NULL DEFAULT '',
  safety TINYINT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_temp (
  id_temp BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_acct INT NOT NULL,
  data_val TEXT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_addr_book (
  id_addr BIGINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  str_id VARCHAR(255),
  h_email VARCHAR(255) NOT NULL DEFAULT '',
  fullname VARCHAR(255) NOT NULL DEFAULT '',
  notes VARCHAR(255) NOT NULL DEFAULT '',
  use_friendly_nm TINYINT(1) NOT NULL DEFAULT 1,
  use_frequency INT NOT NULL DEFAULT 0,
  auto_create TINYINT(1) NOT NULL DEFAULT 0,
  deleted TINYINT(1) NOT NULL DEFAULT 0,
  date_created DATETIME NULL,
  date_modified DATETIME NULL,
  KEY awm_addr_book_id_user_index (id_user)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_addr_groups (
  id_group INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  group_nm VARCHAR(255) NOT NULL DEFAULT '',
  email VARCHAR(255) NOT NULL DEFAULT '',
  company VARCHAR(255) NOT NULL DEFAULT '',
  street VARCHAR(255) NOT NULL DEFAULT '',
  city VARCHAR(255) NOT NULL DEFAULT '',
  state VARCHAR(255) NOT NULL DEFAULT '',
  zip VARCHAR(10) NOT NULL DEFAULT '',
  country VARCHAR(255) NOT NULL DEFAULT '',
  phone VARCHAR(255) NOT NULL DEFAULT '',
  fax VARCHAR(255) NOT NULL DEFAULT '',
  web VARCHAR(255) NOT NULL DEFAULT '',
  organization TINYINT(1) NOT NULL DEFAULT 0,
  use_frequency INT NOT NULL DEFAULT 0,
  str_id VARCHAR(255),
  KEY awm_addr_groups_id_user_index (id_user)
) DEFAULT CHARSET=utf8mb4;


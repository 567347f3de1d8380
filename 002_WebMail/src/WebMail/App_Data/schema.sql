-- The tables of the web mail and its calendar (MySQL/MariaDB). setup.sh loads this file into the
-- database of App_Data/settings.xml; the admin panel creates each table from its statement here,
-- with the settings' table prefix before its name.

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
  KEY id_user_index (id_user)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_settings (
  id_setting INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  msgs_per_page SMALLINT NOT NULL DEFAULT 20,
  def_timezone SMALLINT NOT NULL DEFAULT 13,
  allow_dhtml_editor TINYINT(1) NOT NULL DEFAULT 1,
  def_charset_inc INT NOT NULL DEFAULT 65001,
  def_charset_out INT NOT NULL DEFAULT 65001,
  def_date_fmt TINYINT NOT NULL DEFAULT 0,
  def_lang VARCHAR(50) NOT NULL DEFAULT 'English',
  def_skin VARCHAR(50) NOT NULL DEFAULT 'AllaVo',
  contacts_per_page SMALLINT NOT NULL DEFAULT 20,
  view_mode TINYINT NOT NULL DEFAULT 0,
  def_time_fmt TINYINT NOT NULL DEFAULT 0,
  auto_checkmail_interval INT NOT NULL DEFAULT 0,
  UNIQUE KEY id_user_index (id_user)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_addr_book (
  id_addr INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  fullname VARCHAR(255) NOT NULL DEFAULT '',
  h_email VARCHAR(255) NOT NULL DEFAULT '',
  use_frequency INT NOT NULL DEFAULT 0,
  KEY id_user_index (id_user)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_addr_groups (
  id_group INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_user INT NOT NULL,
  group_nm VARCHAR(255) NOT NULL DEFAULT '',
  KEY id_user_index (id_user)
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
  KEY id_acct_index (id_acct)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE IF NOT EXISTS awm_messages (
  id_msg INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  id_acct INT NOT NULL,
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
  KEY id_folder_index (id_folder_db)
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

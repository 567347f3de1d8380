using System;
using System.Data;
using System.Web.Configuration;
using System.Collections.Specialized;
using LitJson;


namespace Calendar_NET
{
	/// <summary>
	/// Calendar settings of a user.
	/// </summary>
	public class UsersData
	{
		private int _settings_id;
		private int _user_id;
		private byte _timeformat;
		private byte _dateformat;
		private byte _showweekends;
		private byte _workdaystarts;
		private byte _workdayends;
		private byte _showworkday;
		private byte _weekstartson;
		private byte _defaulttab;
		private string _country = string.Empty;
		private short _timezone;
		private byte _alltimezones;
		private string _reminders_web_url = string.Empty;
		private AutoAddInvitationEnum _autoaddinvitation;


		/// <summary>
		/// The UserData class constructor.
		/// </summary>
		public UsersData()
		{
		}


		/// <summary>
		/// Gets Settings class table id (settings_id).
		/// </summary>
		public int SettingsID
		{
			get
			{
				return this._settings_id;
			}
		}

		/// <summary>
		/// Gets and sets Settings class table id (user_id).
		/// </summary>
		public int UserID
		{
			get
			{
				return this._user_id;
			}
			set
			{
				this._user_id = value;
			}
		}

		/// <summary>
		/// Gets and sets Settings class table id (timeformat).
		/// </summary>
		public byte TimeFormat
		{
			get
			{
				return this._timeformat;
			}
			set
			{
				this._timeformat = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table property (dateformat).
		/// </summary>
		public byte DateFormat
		{
			get
			{
				return this._dateformat;
			}
			set
			{
				this._dateformat = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table property (showWeekends).
		/// </summary>
		public byte ShowWeekends
		{
			get
			{
				return this._showweekends;
			}
			set
			{
				this._showweekends = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table property (workDayStarts).
		/// </summary>
		public byte WorkdayStarts
		{
			get
			{
				return this._workdaystarts;
			}
			set
			{
				this._workdaystarts = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table property (workDayEnds).
		/// </summary>
		public byte WorkdayEnds
		{
			get
			{
				return this._workdayends;
			}
			set
			{
				this._workdayends = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table id (ShowWorkDay).
		/// </summary>
		public byte ShowWorkday
		{
			get
			{
				return this._showworkday;
			}
			set
			{
				this._showworkday = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table id (weekstartson).
		/// </summary>
		public byte WeekStartsOn
		{
			get
			{
				return this._weekstartson;
			}
			set
			{
				this._weekstartson = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table id (defaulttab).
		/// </summary>
		public byte DefaultTab
		{
			get
			{
				return this._defaulttab;
			}
			set
			{
				this._defaulttab = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table id (country).
		/// </summary>
		public string Country
		{
			get
			{
				return this._country;
			}
			set
			{
				this._country = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table id (timezone).
		/// </summary>
		public short Timezone
		{
			get
			{
				return this._timezone;
			}
			set
			{
				this._timezone = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table id (alltimezones).
		/// </summary>
		public byte AllTimezones
		{
			get
			{
				return this._alltimezones;
			}
			set
			{
				this._alltimezones = value;
			}
		}
		/// <summary>
		/// gets and sets UserData class member
		/// </summary>
		public AutoAddInvitationEnum AutoAddInvitation
		{
			get
			{
				return this._autoaddinvitation;
			}
			set
			{
				this._autoaddinvitation = value;
			}
		}
		/// <summary>
		/// Gets and sets Settings class table id (reminders_web_url).
		/// </summary>
		public string RemindersWebUrl
		{
			get
			{
				return this._reminders_web_url;
			}
			set
			{
				this._reminders_web_url = value;
			}
		}


		/// <summary>
		/// The static business method (method of the class) which fills the UserData instance fields 
		/// with the database date
		/// </summary>
		/// <param name="user_id">The database row user_id value.</param>
		/// <returns>
		/// A new UserData instance if the database row exists.
		/// Otherwise, the method returns the null value.
		/// </returns>
		public static UsersData Load(int user_id)
		{
			UsersData usersData = null;
			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectUserData(user_id);

			if ((dt.Rows != null) && (dt.Rows.Count > 0))
			{
				usersData = new UsersData();
				usersData._settings_id = Convert.ToInt32(dt.Rows[0]["settings_id"]);
				usersData._user_id = Convert.ToInt32(dt.Rows[0]["user_id"]);
				usersData._timeformat = Convert.ToByte(dt.Rows[0]["timeformat"]);
				usersData._dateformat = Convert.ToByte(dt.Rows[0]["dateformat"]);
				usersData._showweekends = Convert.ToByte(dt.Rows[0]["showweekends"]);
				usersData._workdaystarts = Convert.ToByte(dt.Rows[0]["workdaystarts"]);
				usersData._workdayends = Convert.ToByte(dt.Rows[0]["workdayends"]);
				usersData._showworkday = Convert.ToByte(dt.Rows[0]["showworkday"]);
				usersData._weekstartson = Convert.ToByte(dt.Rows[0]["weekstartson"]);
				usersData._defaulttab = Convert.ToByte(dt.Rows[0]["defaulttab"]);
				usersData._country = WebMail.Utils.ConvertFromDBString(null, dt.Rows[0]["country"].ToString());
				usersData._timezone = Convert.ToInt16(dt.Rows[0]["timezone"]);
				usersData._alltimezones = Convert.ToByte(dt.Rows[0]["alltimezones"]);
				usersData._autoaddinvitation = (AutoAddInvitationEnum)Convert.ToByte(dt.Rows[0]["autoaddinvitation"]);
				usersData._reminders_web_url = WebMail.Utils.ConvertFromDBString(null, dt.Rows[0]["reminders_web_url"].ToString());
			}

			return usersData;
		}
		/// <summary>
		/// Method (method of the class UserData) saving the Settings instance into the database.
		/// </summary>
		public void Save()
		{
			DBHelper dbHelper = new DBHelper();
			dbHelper.UpdateUsersData(this._settings_id,
								this._user_id,
								this._timeformat,
								this._dateformat,
								this._showweekends,
								this._workdaystarts,
								this._workdayends,
								this._showworkday,
								this._weekstartson,
								this._defaulttab,
								this._country,
								this._timezone,
								this._alltimezones,
								(byte)this._autoaddinvitation,
								this._reminders_web_url);
		}
		public string ToJson(string email)
		{
			var resultJson = new OrderedDictionary{
				{"timeformat", this._timeformat.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"dateformat", this._dateformat.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"showweekends", this._showweekends.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"workdaystarts", this._workdaystarts.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"workdayends", this._workdayends.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"showworkday", this._showworkday.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"weekstartson", this._weekstartson.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"defaulttab", this._defaulttab.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"country", _country},
				{"timezone", this._timezone.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"alltimezones", this._alltimezones.ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"reminders_web_url", this._reminders_web_url},
				{"autoaddinvitation", ((byte)this._autoaddinvitation).ToString(System.Globalization.CultureInfo.InvariantCulture)},
				{"email", email}
			};
			return JsonMapper.ToJson(resultJson);
		}
	}
}

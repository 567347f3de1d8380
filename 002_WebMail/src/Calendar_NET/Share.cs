using System;
using System.Data;

namespace Calendar_NET
{
	/// <summary>
	/// A calendar share granted by one user to another.
	/// </summary>
	public class Share
	{
		private int _id_share;
		private int _id_user;
		private int _id_calendar;
		private int _id_to_user;
		private string _str_to_email = string.Empty;
		private byte _int_access_level;
		private bool _calendar_active;

		/// <summary>
		/// Constructor instantiating a new Share instance.
		/// </summary>
		private Share()
		{
		}


		/// <summary>
		/// Gets Share class table id (id_share).
		/// </summary>
		public int IDShare
		{
			get
			{
				return this._id_share;
			}
		}

		/// <summary>
		/// Gets and sets Share class table id (id_user).
		/// </summary>
		public int IDUser
		{
			get
			{
				return this._id_user;
			}
			set
			{
				this._id_user = value;
			}
		}

		/// <summary>
		/// Gets and sets Share class table id (id_calendar).
		/// </summary>
		public int IDCalendar
		{
			get
			{
				return this._id_calendar;
			}
			set
			{
				this._id_calendar = value;
			}
		}
		/// <summary>
		/// Gets and sets Share class table id (id_to_user).
		/// </summary>
		public int IDToUser
		{
			get
			{
				return this._id_to_user;
			}
			set
			{
				this._id_to_user = value;
			}
		}

		/// <summary>
		/// Gets and sets Share class table id (str_to_email).
		/// </summary>
		public string StrToEmail
		{
			get
			{
				return this._str_to_email;
			}
			set
			{
				this._str_to_email = value;
			}
		}
		/// <summary>
		/// Gets and sets Share class table id (str_access_level).
		/// </summary>
		public byte IntAccessLevel
		{
			get
			{
				return this._int_access_level;
			}
			set
			{
				this._int_access_level = value;
			}
		}
		/// <summary>
		/// Gets and sets Share class table id (calendar_active).
		/// </summary>
		public bool CalendarActive
		{
			get
			{
				return this._calendar_active;
			}
			set
			{
				this._calendar_active = value;
			}
		}


		/// <summary>
		/// Static method (method of the class) retrieving the database results and creating a Share instance.
		/// </summary>
		/// <param name="id_share">Database Share table id value to use for Share instance creation.</param>
		/// <returns>A Share instance if there is any data for it, null otherwise.</returns>
		public static Share Load(int id_share)
		{
			Share share = null;
			DBHelper dbHelper = new DBHelper();
			DataTable dt = dbHelper.SelectShare(id_share);

			if ((dt.Rows != null) && (dt.Rows.Count > 0))
			{
				share = new Share();
				share._id_share = id_share;
				share._id_user = Convert.ToInt32(dt.Rows[0]["id_user"]);
				share._id_calendar = Convert.ToInt32(dt.Rows[0]["id_calendar"]);
				share._id_to_user = Convert.ToInt32(dt.Rows[0]["id_to_user"]);
				share._str_to_email = WebMail.Utils.ConvertFromDBString(null, dt.Rows[0]["str_to_email"].ToString());
				share._int_access_level = Convert.ToByte(dt.Rows[0]["int_access_level"]);
				share._calendar_active = Convert.ToBoolean((dt.Rows[0]["calendar_active"].ToString()));
			}

			return share;
		}
		/// <summary>
		/// Saves the Share instance into the database.
		/// </summary>
		public void Save()
		{
			DBHelper dbHelper = new DBHelper();

			dbHelper.UpdateShare(this._id_share,
							 this._id_user,
							 this._id_calendar,
							 this._id_to_user,
							 this._str_to_email,
							 this._int_access_level,
							 this._calendar_active);
		}
	}
}

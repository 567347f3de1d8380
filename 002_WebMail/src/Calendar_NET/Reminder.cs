/*
 * Holds one stored event reminder (ids, notice type, offset and sent flag) and hands every
 * database action to a fresh DBHelper per call. Objects come only from the static Create, Load or
 * Parse, because the constructor is private. Save and Delete rely on the reminder id those set.
 */
using System;
using System.Data;
using System.Globalization;
using System.Web;
namespace Calendar_NET
{
	public class Reminder
	{
		private int _id_reminder;
		private int _id_event;
		private byte _notice_type;
		private int _remind_offset;
		private int _sent;
		private int _id_user;

		public int IDReminder { get { return _id_reminder; } }
		public int IDEvent { get { return _id_event; } set { this._id_event = value; } }
		public byte NoticeType { get { return _notice_type; } set { this._notice_type = value; } }
		public int RemindOffset { get { return _remind_offset; } set { this._remind_offset = value; } }
		public int Sent { get { return _sent; } set { this._sent = value; } }
		public int IDUser { get { return _id_user; } set { this._id_user = value; } }

		private Reminder() { }

		/// <summary>
		/// Inserts a row from the event id, user id and offset, formatted with the invariant
		/// culture, and returns the id DBHelper gives back without storing it on this object.
		/// </summary>
		public int Create() { return new DBHelper().CreateReminder(_id_event.ToString(CultureInfo.InvariantCulture), _id_user.ToString(CultureInfo.InvariantCulture), _remind_offset.ToString(CultureInfo.InvariantCulture)); }

		public static Reminder Create(int id_event, byte notice_type, int remind_offset, int sent, int id_user)
		{
			DBHelper db = new DBHelper();
			Reminder item = new Reminder();

			// Notice type and sent are not part of the insert; they live only on the object until
			// Save writes them.
			item._id_reminder = db.CreateReminder(id_event.ToString(CultureInfo.InvariantCulture), id_user.ToString(CultureInfo.InvariantCulture), remind_offset.ToString(CultureInfo.InvariantCulture));
			item._id_event = id_event;
			item._notice_type = notice_type;
			item._remind_offset = remind_offset;
			item._sent = sent;
			item._id_user = id_user;

			return item;
		}

		public static Reminder Load(int id_event)
		{
			DBHelper db = new DBHelper();
			// When several rows match, only the first is used; no rows gives null.
			DataTable itemList = db.SelectReminder(-1, id_event);
			if (itemList.Rows != null && itemList.Rows.Count > 0)
			{
				return Reminder.Parse(itemList.Rows[0]);
			}
			return null;
		}

		public void Save()
		{
			DBHelper db = new DBHelper();
			// Writes every field back, keyed by the reminder id.
			db.UpdateReminder(this._id_reminder, this._id_event, this._id_user, this._notice_type, this._remind_offset, this._sent);
		}

		public static Reminder Parse(DataRow dr)
		{
			Reminder item = null;
			if (dr != null)
			{
				item = new Reminder();
				// Convert.ToInt32 throws on DBNull, so these columns must hold values; only
				// id_user may be null.
				item._id_reminder = Convert.ToInt32(dr["id_reminder"]);
				item._id_event = Convert.ToInt32(dr["id_event"]);
				item._notice_type = Convert.ToByte(dr["notice_type"]);
				item._remind_offset = Convert.ToInt32(dr["remind_offset"]);
				item._sent = Convert.ToInt32(dr["sent"]);
				object id_user = dr["id_user"];
				if (id_user != System.DBNull.Value)
				{
					// A null id_user leaves the field at its default of 0.
					item._id_user = Convert.ToInt32(id_user);
				}
			}
			return item;
		}

		public void Delete()
		{
			DBHelper db = new DBHelper();
			// Only the reminder id identifies the row to delete.
			db.DeleteReminder(_id_reminder.ToString(CultureInfo.InvariantCulture));
		}
	}
}

/*
 * Looks up strings in file-based resources named "calendar" in a given directory, using a culture
 * callers can change. Whenever no string can be found, it falls back to the key itself.
 */
using System;
using System.Text;
using System.Resources;
using System.Globalization;


namespace Calendar_NET
{
	public class CalendarResourceManager
	{
		protected CultureInfo _cultureInfo;
		protected ResourceManager _resManager;

		#region Properties

		public CultureInfo Culture
		{
			get { return _cultureInfo; }
			set { _cultureInfo = value; }
		}

		public ResourceManager Manager
		{
			get { return _resManager; }
			set { _resManager = value; }
		}

		#endregion


		public CalendarResourceManager(string resourceDir)
		{
			this._cultureInfo = CultureInfo.InvariantCulture;
			this._resManager = ResourceManager.CreateFileBasedResourceManager("calendar", resourceDir, null);
		}

		/// <summary>
		/// Returns the key unchanged when the lookup yields null or throws, so a missing key
		/// "Today" is shown as "Today".
		/// </summary>
		public string GetString(string name)
		{
			try
			{
				string v;
				v = this._resManager.GetString(name, this._cultureInfo);
				if (v == null)
					v = name;
				return v;
			}
			catch (Exception)
			{
				return name;
			}
		}
	}
}

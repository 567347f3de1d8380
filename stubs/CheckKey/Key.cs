// Stand-in for the maker's licence library (see CheckKey.csproj): it refuses every key, always.
// No key is valid, no key is a trial and no key grants licences; nothing passes the licence checks.
namespace CheckKey
{
	public class Key
	{
		public Key(string key)
		{
		}

		public bool IsValid
		{
			get { return false; }
		}

		public bool IsTrial
		{
			get { return false; }
		}

		/// <summary>Days left of a trial key: none.</summary>
		public int DaysLeft
		{
			get { return 0; }
		}

		/// <summary>Users the key allows: none.</summary>
		public int LimitsCount
		{
			get { return 0; }
		}

		/// <summary>How the key limits the users: it grants none.</summary>
		public LimitType LimitType
		{
			get { return LimitType.None; }
		}

		public LicenseStatus Status
		{
			get { return LicenseStatus.Invalid; }
		}

		/// <summary>Whether the key is for this version: no key is.</summary>
		public bool IsVersionValid()
		{
			return false;
		}
	}

	public enum LimitType
	{
		None,
		Unlimited
	}

	public enum LicenseStatus
	{
		Invalid,
		Expired
	}
}

/*
 * Holds one sending identity of a user: an account, email address, display name and signature
 * settings. Each static method creates a DbManager through DbManagerCreator, connects, makes one
 * call and disconnects in a finally block, so the connection is closed even when the call throws
 * and the exception still reaches the caller. GetVirtualIdentity builds an identity from the
 * account's own settings instead of the database and marks it Virtual. IdentityCollection carries
 * the lists that GetIdentities returns.
 */
namespace WebMail
{
	/// <summary>
	/// Identity.
	/// </summary>
	public class Identity
	{
		/// <summary>
		/// Identity ID.
		/// </summary>
		protected int _id;

		/// <summary>
		/// User ID.
		/// </summary>
		protected int _id_user;

		/// <summary>
		/// Account ID.
		/// </summary>
		protected int _id_acct;

		/// <summary>
		/// Account email address.
		/// </summary>
		protected string _email;

		/// <summary>
		/// Display name.
		/// </summary>
		protected string _friendly_nm;

		/// <summary>
		/// User signature.
		/// </summary>
		protected string _signature;

		/// <summary>
		/// Use signature.
		/// </summary>
		protected bool _use_signature;

		/// <summary>
		/// Specifies if the signature is html or plain text.
		/// </summary>
		protected SignatureType _signature_type;

		/// <summary>
		/// Specifies if this instance of Identity is a virtual identity.
		/// </summary>
		protected bool _virtual;

		/// <summary>
		/// Gets or sets identity ID.
		/// </summary>
		/// <value>The ID.</value>
		public int ID
		{
			get { return _id; }
			set { _id = value; }
		}

		/// <summary>
		/// Gets or sets user ID.
		/// </summary>
		/// <value>The I duser.</value>
		public int IDUser
		{
			get { return _id_user; }
			set { _id_user = value; }
		}

		/// <summary>
		/// Gets or sets account ID.
		/// </summary>
		/// <value>The I daccount.</value>
		public int IDAccount
		{
			get { return _id_acct; }
			set { _id_acct = value; }
		}

		/// <summary>
		/// Gets or sets account email address.
		/// </summary>
		/// <value>The email.</value>
		public string Email
		{
			get { return _email; }
			set { _email = value; }
		}

		/// <summary>
		/// Gets or sets display name.
		/// </summary>
		/// <value>The name of the friendly.</value>
		public string FriendlyName
		{
			get { return _friendly_nm; }
			set { _friendly_nm = value; }
		}

		/// <summary>
		/// Gets or sets user signature.
		/// </summary>
		/// <value>The signature.</value>
		public string Signature
		{
			get { return _signature; }
			set { _signature = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating whether use signature.
		/// </summary>
		/// <value><c>true</c> if use signature; otherwise, <c>false</c>.</value>
		public bool UseSignature
		{
			get { return _use_signature; }
			set { _use_signature = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating if the signature is html or plain text.
		/// </summary>
		/// <value>The type of the signature.</value>
		public SignatureType SignatureType
		{
			get { return _signature_type; }
			set { _signature_type = value; }
		}

		/// <summary>
		/// Gets or sets a value indicating if this instance is a virtual identity.
		/// </summary>
		/// <value><c>true</c> if virtual; otherwise, <c>false</c>.</value>
		public bool Virtual
		{
			get { return _virtual; }
			set { _virtual = value; }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="Identity"/> class.
		/// </summary>
		public Identity()
		{
			// Only GetVirtualIdentity sets this to true; identities built by other callers start
			// non-virtual.
			_virtual = false;
		}

		/// <summary>
		/// Gets the collection of all user identities.
		/// </summary>
		/// <param name="acct">User account to load identities for.</param>
		/// <returns>IdentityCollection object.</returns>
		public static IdentityCollection GetIdentities(Account acct)
		{
			// The empty collection is only a placeholder: it is overwritten by whatever
			// SelectIdentities returns.
			IdentityCollection identities = new IdentityCollection();

			DbManagerCreator dbManagerCreator = new DbManagerCreator();
			DbManager db = dbManagerCreator.CreateDbManager();
			try
			{
				// Connect sits inside the try block, so Disconnect runs even when connecting
				// fails.
				db.Connect();
				// Identities are selected by account ID, so acct must be non-null.
				identities = db.SelectIdentities(acct.ID);
			}
			finally
			{
				db.Disconnect();
			}

			return identities;
		}

		/// <summary>
		/// Gets the virtual identity from the account settings.
		/// </summary>
		/// <param name="acct">User account to get identity for.</param>
		/// <returns>Identity object.</returns>
		public static Identity GetVirtualIdentity(Account acct)
		{
			// ID stays 0 because this identity is built from account settings and is never stored.
			Identity identity = new Identity();
			identity.IDAccount = acct.ID;
			identity.IDUser = acct.IDUser;
			identity.Signature = acct.Signature;
			identity.SignatureType = acct.SignatureType;
			// Any signature option other than None turns the signature on.
			identity.UseSignature = (acct.SignatureOptions == SignatureOptions.None) ? false : true;
			identity.Email = acct.Email;
			identity.FriendlyName = acct.FriendlyName;
			identity.Virtual = true;

			return identity;
		}

		#region static methods

        /// <summary>
        /// Loads identity from the database.
        /// </summary>
        /// <param name="id_identity">Identity ID.</param>
        /// <returns>Identity object.</returns>
		public static Identity GetIdentity(int id_identity)
		{
			// Stays null only if SelectIdentity itself returns null; if it throws, the exception
			// propagates after Disconnect.
			Identity ret = null;

			DbManagerCreator dbManagerCreator = new DbManagerCreator();
			DbManager db = dbManagerCreator.CreateDbManager();
			try
			{
				db.Connect();
				ret = db.SelectIdentity(id_identity);
			}
			finally 
			{
				db.Disconnect();
			}
			
			return ret;
		}
	 
		/// <summary>
		/// Adds new identity to the database.
		/// </summary>
		/// <param name="id_user">User ID.</param>
		/// <param name="id_acct">Account ID.</param>
		/// <param name="email">Account email address.</param>
		/// <param name="friendly_nm">Friendly name.</param>
		/// <param name="signature">User signature.</param>
		/// <param name="use_signature">Use signature.</param>
		/// <param name="signature_type">Signature type.</param>
		/// <returns>Returns ID value of the newly added identity.</returns>
		public static int Add(
			int id_user,
			int id_acct, 
			string email, 
			string friendly_nm,
			string signature,
			bool use_signature,
			SignatureType signature_type)
		{
			// Overwritten by CreateIdentity's result; a failure throws after Disconnect instead of
			// returning -1.
			int ret = -1;
			
			DbManagerCreator dbManagerCreator = new DbManagerCreator();
			DbManager db = dbManagerCreator.CreateDbManager();
			try
			{
				db.Connect();
				ret = db.CreateIdentity(id_user, id_acct, email, friendly_nm, 
					signature, use_signature, signature_type);   
			}
			finally 
			{
				db.Disconnect();
			}
			
			return ret;
		}

		/// <summary>
		/// Updates the identity in database.
		/// </summary>
		/// <param name="id_identity">Identity ID.</param>
		/// <param name="id_user">User ID.</param>
		/// <param name="id_acct">Account ID.</param>
		/// <param name="email">Account email address.</param>
		/// <param name="friendly_nm">Friendly name.</param>
		/// <param name="signature">User signature.</param>
		/// <param name="use_signature">Use signature.</param>
		/// <param name="signature_type">Signature type.</param>
		public static void Update(
			int id_identity,
			int id_user,
			int id_acct, 
			string email, 
			string friendly_nm,
			string signature, 
			bool use_signature,
			SignatureType signature_type)
		{
			DbManagerCreator dbManagerCreator = new DbManagerCreator();
			DbManager db = dbManagerCreator.CreateDbManager();
			try
			{
				db.Connect();
				// Every field is passed, so the stored identity with this ID is overwritten as a
				// whole.
				db.UpdateIdentity(id_identity, id_user, id_acct, email, friendly_nm,
					signature, use_signature, signature_type);          
			}
			finally 
			{
				db.Disconnect();
			}
		}

		/// <summary>
		/// Deletes the identity from the database.
		/// </summary>
		/// <param name="id_identity">Identity ID.</param>
		public static void Delete(int id_identity)
		{
			DbManagerCreator dbManagerCreator = new DbManagerCreator();
			DbManager db = dbManagerCreator.CreateDbManager();
			try
			{
				db.Connect();
				// The identity is deleted by ID alone, with no check of user or account.
				db.DeleteIdentity(id_identity);          
			}
			finally 
			{
				db.Disconnect();
			}
		}
		#endregion
	}
}

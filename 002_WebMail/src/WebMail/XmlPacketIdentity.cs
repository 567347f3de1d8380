/*
 * Reads one identity from an XML request packet into public fields. CreateWithXPath looks for an
 * "identity" child of the iterator's current node and returns null when there is none. Otherwise
 * it takes id, id_acct, use_signature and html_signature from attributes, and email, name and
 * signature from child elements whose text is HTML-decoded. id_user and _virtual are not assigned
 * here.
 */
using System;
using System.Xml.XPath;
using System.Globalization;

namespace WebMail
{
    /// <summary>
    /// Class for operations with identity from XML packet.
    /// </summary>
	public class XmlPacketIdentity
	{
        /// <summary>
        ///Identity ID.
        ///</summary> 
        public int id;
        /// <summary>
        ///User ID.
        ///</summary> 
        public int id_user;
        /// <summary>
        ///Account ID.
        ///</summary> 
        public int id_acct;
        /// <summary>
        ///Email.
        ///</summary> 
        public string email;
        /// <summary>
        ///Friendly name.
        ///</summary> 
        public string friendly_nm;
        /// <summary>
        ///Signature.
        ///</summary> 
        public string signature;
        /// <summary>
        ///The value indicates whether use signature.
        ///</summary> 
        public bool use_signature;
        /// <summary>
        ///Signature type.
        ///</summary> 
        public SignatureType signature_type;

        public bool _virtual;

		/// <summary>
		/// Creates identity account object with XPathIterator object.
		/// </summary>
		public static XmlPacketIdentity CreateWithXPath(XPathNodeIterator xpathIterator)
		{
			// This stays null when there is no identity element, so callers must check for null.
			XmlPacketIdentity identityAccount = null;

			XPathNodeIterator identityNavigator = xpathIterator.Current.Select("identity");
			if (identityNavigator.MoveNext())
			{
				identityAccount = new XmlPacketIdentity();

				string strAttrib = identityNavigator.Current.GetAttribute("id", "");
				// A missing or empty attribute leaves the field at 0, while non-numeric text makes
				// Convert.ToInt32 throw a FormatException.
				if (strAttrib.Length > 0)
					identityAccount.id = Convert.ToInt32(strAttrib);

				strAttrib = identityNavigator.Current.GetAttribute("id_acct", "");
				if (strAttrib.Length > 0)
					identityAccount.id_acct = Convert.ToInt32(strAttrib);

				strAttrib = identityNavigator.Current.GetAttribute("use_signature", "");
				if (strAttrib.Length > 0)
					identityAccount.use_signature = string.Compare(identityNavigator.Current.GetAttribute("use_signature", ""), "0", true, CultureInfo.InvariantCulture) == 0 ? false : true;

				strAttrib = identityNavigator.Current.GetAttribute("html_signature", "");
				if (strAttrib.Length > 0)
					identityAccount.signature_type = string.Compare(identityNavigator.Current.GetAttribute("html_signature", ""), "0", true, CultureInfo.InvariantCulture) == 0 ?
						SignatureType.Plain : SignatureType.Html;

				XPathNodeIterator emailNavigator = identityNavigator.Current.Select("email");
				if (emailNavigator.MoveNext())
				{
					identityAccount.email = Utils.DecodeHtml(emailNavigator.Current.Value);
				}
				else
				{
					// A missing element gives an empty string rather than null, and the same holds
					// for name and signature below.
					identityAccount.email = string.Empty;
				}

				XPathNodeIterator friendlyNameNavigator = identityNavigator.Current.Select("name");
				if (friendlyNameNavigator.MoveNext())
				{
					identityAccount.friendly_nm = Utils.DecodeHtml(friendlyNameNavigator.Current.Value);
				}
				else
				{
					identityAccount.friendly_nm = string.Empty;
				}

				XPathNodeIterator signatureNavigator = identityNavigator.Current.Select("signature");
				if (signatureNavigator.MoveNext())
				{
					identityAccount.signature = Utils.DecodeHtml(signatureNavigator.Current.Value);
				}
				else
				{
					identityAccount.signature = string.Empty;
				}
			}
			return identityAccount;
		}
	}
}

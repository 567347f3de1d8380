/*
 * The admin panel's own settings: the super admin's login and password (the password in the form
 * AdminPanelUtils.EncryptPassword gives), the licence key and the advanced-options switch. They
 * are kept in settings.xml in the admin panel's data folder:
 * <settings><login><user/><password/></login><licensekey/><advancedoptions/></settings>
 */
using System;
using System.IO;
using System.Xml;
using WebMail;

public class AdminPanelSettings
{
	public const string FileName = "settings.xml";

	protected string _User = string.Empty;
	public string User
	{
		get { return _User; }
		set { _User = value; }
	}

	protected string _Password = string.Empty;
	public string Password
	{
		get { return _Password; }
		set { _Password = value; }
	}

	protected string _LicenseKey = string.Empty;
	public string LicenseKey
	{
		get { return _LicenseKey; }
		set { _LicenseKey = value; }
	}

	protected bool _AdvancedOptions;
	public bool AdvancedOptions
	{
		get { return _AdvancedOptions; }
		set { _AdvancedOptions = value; }
	}

	public void Load()
	{
		XmlDocument doc = new XmlDocument();
		doc.XmlResolver = null;
		doc.Load(Path.Combine(AdminPanelUtils.GetAdminPanelDataFolderPath(), FileName));
		XmlElement root = doc.DocumentElement;
		User = GetText(root, "login/user");
		Password = GetText(root, "login/password");
		LicenseKey = GetText(root, "licensekey");
		AdvancedOptions = GetText(root, "advancedoptions") == "1";
	}

	public void Save()
	{
		XmlDocument doc = new XmlDocument();
		doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", ""));
		XmlElement root = doc.CreateElement("settings");
		doc.AppendChild(root);
		XmlElement login = doc.CreateElement("login");
		root.AppendChild(login);
		AddText(login, "user", User);
		AddText(login, "password", Password);
		AddText(root, "licensekey", LicenseKey);
		AddText(root, "advancedoptions", AdvancedOptions ? "1" : "0");
		doc.Save(Path.Combine(AdminPanelUtils.GetAdminPanelDataFolderPath(), FileName));
	}

	private static string GetText(XmlElement root, string path)
	{
		XmlNode node = root.SelectSingleNode(path);
		return node != null ? node.InnerText : string.Empty;
	}

	private static void AddText(XmlElement parent, string name, string value)
	{
		XmlElement element = parent.OwnerDocument.CreateElement(name);
		element.AppendChild(parent.OwnerDocument.CreateTextNode(value));
		parent.AppendChild(element);
	}
}

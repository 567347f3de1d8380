/*
 * Stores a login name, password and archive folder path, and reads or writes them as archive.xml
 * in a data folder. Loading parses the file and walks its elements with _LoadXML, which fills the
 * three properties. Saving builds a settings element with a nested login element plus a
 * pathtoarchive element, which is the same shape the loader reads. CreateInstance keeps a loaded
 * copy on the object that calls it, and a successful save clears that copy.
 */
using System;
using System.Xml;
using System.IO;
using WebMail;

public class AdminPanelArchiveSettings
{
    /// <summary>
    /// Cache for CreateInstance. It is an instance field, so each object keeps its own separate
    /// loaded copy.
    /// </summary>
    protected AdminPanelArchiveSettings _instance;

    protected string _User;
    public string User
    {
        get
        {
            return _User;
        }
        set
        {
            _User = value;
        }
    }

    protected string _Pass;
    public string Pass
    {
        get
        {
            return _Pass;
        }
        set
        {
            _Pass = value;
        }
    }

    protected string _PathToArchive;
    public string PathToArchive
    {
        get
        {
            return _PathToArchive;
        }
        set
        {
            _PathToArchive = value;
        }
    }

    /// <summary>
    /// Every value starts as an empty string, so any element missing from the file leaves that
    /// property empty rather than null.
    /// </summary>
    public AdminPanelArchiveSettings()
    {
        _User = string.Empty;
        _Pass = string.Empty;
        _PathToArchive = string.Empty;
    }

    /// <summary>
    /// Builds and loads the copy once, then returns the same object on later calls until
    /// SaveArchiveSettings resets _instance. A missing or invalid file throws here, and the copy is
    /// not cached.
    /// </summary>
    public AdminPanelArchiveSettings CreateInstance()
    {
        if (_instance == null)
        {
            AdminPanelArchiveSettings instance = new AdminPanelArchiveSettings();
            instance.LoadArchiveSettings();
            _instance = instance;
        }

        return _instance;
    }

    /// <summary>
    /// Recurses into login only when it has children, because user and password sit inside login
    /// while pathtoarchive is a direct child of the root. Unknown names are skipped. For example,
    /// settings holding login(user a, password b) and pathtoarchive c gives User a, Pass b and
    /// PathToArchive c.
    /// </summary>
    public void _LoadXML(XmlNode root)
    {
        for (int i = 0; i < root.ChildNodes.Count; i++)
        {
            XmlNode node = root.ChildNodes[i];
            switch (node.Name)
            {
                case "login":
                    {
                        if (node.ChildNodes.Count > 0)
                        {
                            _LoadXML(node);
                        }
                        break;
                    }
                case "user":
                    {
                        this.User = node.InnerText;
                        break;
                    }
                case "password":
                    {
                        this.Pass = node.InnerText;
                        break;
                    }
                case "pathtoarchive":
                    {
                        this.PathToArchive = node.InnerText;
                        break;
                    }
            }
        }
    }

    public void LoadArchiveSettings()
    {
        LoadArchiveSettings(AdminPanelUtils.GetAdminPanelDataFolderPath());
    }

    public void LoadArchiveSettings(string dataFolder)
    {
        string fileName;

        fileName = Path.Combine(dataFolder, "archive.xml");

        XmlDocument doc = new XmlDocument();
        // With no resolver, the parser does not fetch external resources that the file refers to.
        doc.XmlResolver = null;
        doc.Load(fileName);

        XmlNode root = doc.DocumentElement;
        _LoadXML(root);
    }

    public void SaveArchiveSettings()
    {
        SaveArchiveSettings(AdminPanelUtils.GetAdminPanelDataFolderPath());
    }

    /// <summary>
    /// Errors are logged and not rethrown, so callers are not told that a save failed.
    /// </summary>
    public void SaveArchiveSettings(string dataFolder)
    {
        try
        {
            string fileName = Path.Combine(dataFolder, "archive.xml");

            XmlDocument doc = new XmlDocument();
            doc.PreserveWhitespace = false;

            XmlDeclaration xmldecl;
            xmldecl = doc.CreateXmlDeclaration("1.0", "utf-8", "");
            doc.AppendChild(xmldecl);

            XmlElement root = doc.CreateElement("settings");
            doc.AppendChild(root);

            // Login
            XmlElement login = doc.CreateElement("login");
            root.AppendChild(login);

            // User name
            XmlElement userName = doc.CreateElement("user");
            userName.AppendChild(doc.CreateTextNode(this.User));
            login.AppendChild(userName);

            // User password
            XmlElement password = doc.CreateElement("password");
            password.AppendChild(doc.CreateTextNode(this.Pass));
            login.AppendChild(password);

            // Path to Archive
            XmlElement pathToArchive = doc.CreateElement("pathtoarchive");
            pathToArchive.AppendChild(doc.CreateTextNode(PathToArchive));
            root.AppendChild(pathToArchive);

            doc.Save(fileName);

            // This runs only after a successful write, so the next CreateInstance call reloads
            // from disk.
            _instance = null;
        }
        catch (Exception e)
        {
            Log.WriteException(e);
        }
    }
}

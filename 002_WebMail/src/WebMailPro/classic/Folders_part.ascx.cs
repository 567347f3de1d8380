/*
 * Supplies the search-field values and an HTML domain drop-down that a page renders, and checks
 * the session before the page goes on. Page_Load fills the protected search strings, each
 * HTML-encoded, from a saved search file on first view or from the posted form on later posts. It
 * then builds foldersList from the archive's domain list, marking the matching domain as selected.
 * OutputFoldersTree redirects to the login page when the session has no AUTH entry. Any exception
 * it catches goes to the hosting page's OutputException, so the hosting page must be a
 * basewebmail.
 */
namespace WebMailPro.classic {
    using System;
    using System.Web;
    using System.Web.Caching;
    using System.Web.Security;
    using System.Web.UI;
    using System.Web.UI.HtmlControls;
    using System.Web.UI.WebControls;
    using System.Web.UI.WebControls.WebParts;
    using WebMail;
    using WebMailPro;
    using System.Globalization;

    public class Folders_part : System.Web.UI.UserControl {
        /// <summary>
        /// Holds -1 until a caller sets it through selectedFolderID; nothing in this control reads
        /// it.
        /// </summary>
        protected long _selectedFolderID = -1;
        protected FolderCollection _folderCollection = new FolderCollection();
        protected WebmailResourceManager _manager;
        /// <summary>
        /// Holds the full select element markup once Page_Load has run.
        /// </summary>
        protected string foldersList;
        protected string searchDateTo;
        protected string searchDateFrom;
        protected string searchSubject;
        protected string searchFrom;
        protected string searchTo;
        protected string searchText;
        protected string searchDomain;

        /// <summary>
        /// Gets or sets the selected folder ID
        /// </summary>
        public long selectedFolderID {
            get { return _selectedFolderID;  }
            set { _selectedFolderID = value; }
        }



        protected void Page_Load(object sender, System.EventArgs e) {
            Search search;

            if (!Page.IsPostBack) { // first time load
                foldersList = null;
                // The saved search file is resolved relative to the hosting page's directory, not
                // this control's.
                search = Search.Create(Page.MapPath("search.xml"));
                searchSubject = Server.HtmlEncode(search.criteria.subject);
                searchFrom = Server.HtmlEncode(search.criteria.from);
                searchTo = Server.HtmlEncode(search.criteria.to);
                searchText = Server.HtmlEncode(search.criteria.text);
                // Formats with the invariant culture (day without a leading zero, abbreviated
                // English month, four-digit year), so the output does not depend on the server's
                // culture.
                searchDateFrom = Server.HtmlEncode(search.criteria.fromDate.ToString("d MMM yyyy", CultureInfo.InvariantCulture));
                searchDateTo = Server.HtmlEncode(search.criteria.toDate.ToString("d MMM yyyy", CultureInfo.InvariantCulture));
                searchDomain = Server.HtmlEncode(search.criteria.domain);
            } else {
                foldersList = null;
                searchSubject = Server.HtmlEncode(Request.Form["searchSubject"]);
                searchFrom = Server.HtmlEncode(Request.Form["searchFrom"]);
                searchTo = Server.HtmlEncode(Request.Form["searchTo"]);
                searchText = Server.HtmlEncode(Request.Form["searchText"]);
                // Takes the calendar inputs' raw text without parsing, so whatever was typed is
                // sent back encoded.
                searchDateFrom = Server.HtmlEncode(Request.Form["dateFromCal_input"]);
                searchDateTo = Server.HtmlEncode(Request.Form["dateToCal_input"]);
                searchDomain = Server.HtmlEncode(Request.Form["searchDomain"]);


            }
            WMServerStorageArchive storageArchive = new WMServerStorageArchive();
            string[] domains = storageArchive.GetDomainsList();


            foldersList = "<select name=\"searchDomain\" style=\"width: 150px;\">\r\n"+
            "            <option value=\"All\" >All</option>";
            foreach (string domain in domains) {
                // Compares against the encoded value, so a domain whose text HtmlEncode changes
                // never matches. When searchDomain is null or "All", no domain option is marked,
                // so the browser shows All.
                if(searchDomain == domain) {
                    foldersList+= "<option value=\"" +Server.HtmlEncode(domain)+ "\" selected>" + Server.HtmlEncode(domain) + "\r\n"+ 
                    "                    </option>";                             
                } else {
                    foldersList += "<option value=\"" + Server.HtmlEncode(domain) + "\">" + Server.HtmlEncode(domain) + "\r\n" +
                    "                    </option>";                             
                }
            }
            foldersList += "</select>";
        }

        public void OutputFoldersTree() {
            try {
                // Only the presence of AUTH is tested.
                if (Session["AUTH"] != null) {
                    if (!IsPostBack) {



                    }
                } else {
                    Log.Write("Account is NULL");

                    // Passing true ends the response, so no further page processing runs after the
                    // redirect.
                    Response.Redirect("../Login.aspx", true);
                }
            } catch (Exception exc) {
                ((basewebmail)Page).OutputException(exc);
            }
        }

        #region Web Form Designer generated code
        override protected void OnInit(EventArgs e) {
            //
            // Required for Designer support
            // 
            InitializeComponent();
            base.OnInit(e);
        }

        /// <summary>
        ///		Required method for Designer support - do not modify
        ///		the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
        }
        #endregion

    }

}

using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using WebMail;
#if DEMO
using MySql.Data.MySqlClient;
#endif

namespace WebMailPro.classic
{
    public class SettingsEmailAccountsAutoresponder : System.Web.UI.UserControl
    {
        protected string _skin = "AllaVo";

        protected WebmailResourceManager _resMan;

        protected WebMail.Account _acct;

        protected jsbuilder _js;

        protected HtmlInputCheckBox checkBoxAutoresponderEnable;

        protected HtmlInputText textAutoresponderSubject;

        protected HtmlTextArea textAutoresponderMessage;

        protected HtmlInputButton saveButton;

        public string Skin
        {
            get { return _skin; }
            set { _skin = value; }
        }

        public WebMail.Account EditAccount
        {
            get { return _acct; }
            set { _acct = value; }
        }

        public jsbuilder js
        {
            get { return _js; }
            set { _js = value; }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            _resMan = new WebmailResourceManagerCreator().CreateResourceManager();
            InitControls();
        }


        protected void saveButton_ServerClick(object sender, EventArgs e)
        {
        }

        private void InitControls()
        {
        }
    }
}

/*
 * Creates a mail domain from the admin form. The typed name and the override checkbox are put on a
 * new Domain, and a "domain_exists" plugin call marks the domain internal when it answers true.
 * The domain is then saved, accounts under that name are updated with the saved ID, and the ID is
 * kept in session state before the browser is redirected.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using WebMail;


public class DomainCreate : System.Web.UI.UserControl
{
    protected HtmlInputText txtDomainName;
    protected HtmlInputCheckBox chOverrideDefSettings;
    protected HtmlInputSubmit btnCreateDomain;

    protected void Page_Load(object sender, EventArgs e)
    {
        this.Page.Form.Attributes["autocomplete"] = "off";
    }
    protected void Save(Object sender, EventArgs e)
    {
        WebMail.Domain domain = new WebMail.Domain();

        // A blank or whitespace-only name does nothing: nothing is saved and there is no redirect.
        // The name itself is stored untrimmed.
        if (txtDomainName.Value.Trim() != string.Empty)
        {
            domain.Name = txtDomainName.Value;
            domain.OverrideSettings = chOverrideDefSettings.Checked;

            WebMail.PluginManager plugins = new PluginManagerCreator().Create();
            object[] args = new object[1] { domain.Name };
            object exists = plugins.Execute("domain_exists", ref args);
            // Convert.ToBoolean turns a null plugin result into false, so the domain then stays
            // non-internal.
            if (Convert.ToBoolean(exists))
            {
                domain.Internal = true;
            }

            WebMail.Domain saveInfo = domain.Save();
            
            WebMail.Account.UpdateAccountsByDomain(saveInfo.Name, 0, saveInfo.ID, -1);
            

            AdminPanelUtils.SaveState("OverrideDefSettingsDomID", saveInfo.ID, this.Session);
            // If override is checked and the saved domain is the default, there is no redirect and
            // the page stays. If override is unchecked, the browser goes back to the domain list.
            if (chOverrideDefSettings.Checked)
            {
                if (!saveInfo.IsDefault)
                {
                    Response.Redirect("default.aspx?mid=domains&mode=edit&uid=" + saveInfo.ID, false);
                }
            }
            else
            {
                Response.Redirect("default.aspx?mid=domains", false);
            }
        }
    }

}

/*
 * Toolbar user control exposing placeholders named NewSubadmin and DeleteSubadmins and a div; its
 * load handler does nothing.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;

public class ModulesSubadmins_subadmins_toolbar : System.Web.UI.UserControl
{
	protected PlaceHolder NewSubadmin;
	protected HtmlGenericControl div_reg;
	protected PlaceHolder DeleteSubadmins;

	protected void Page_Load(object sender, EventArgs e)
	{
	}
}

/*
 * Toolbar control loaded by the subadmin list; its load handler is empty.
 */
using System;
using System.Web.UI;

public partial class PlugIns_Subadmins_subadmins_toolbar : UserControl
{
	protected void Page_Load(object sender, System.EventArgs e)
	{
    }
}

/*
 * Hosts the services admin module, which loads only for a super admin with a valid license key. On
 * each page load the mode query value picks which child control, sync or logging, goes into the
 * placeholder. It also picks which Screen number the menu gets.
 */
using System;

using System.Web.UI.WebControls;
using WebMail;

public class ServicesMain : Module
{
    protected PlaceHolder ContentPlaceHolder;
    protected ServicesMenu MenuID;

    protected ServicesMain()
    {
        ModuleID = "Services";
        FolderName = "Services";
        Caption = "Services";
        Order = 1;
    }

    public override bool CanLoadModule()
    {
        WebMail.Settings settings = new WebMail.SettingsCreator().Create();

        return AdminPanelUtils.ValidationLicenseKey(settings.Common.LicenseKey) &&
            AdminPanelUtils.IsSuperAdmin(Session);
    }

    protected void Page_Load(object sender, EventArgs e)
    {
        // A missing or empty mode falls back to sync. Any other value matches no case, so the
        // placeholder stays empty and Screen is not set.
        string mode = (!string.IsNullOrEmpty(Request.QueryString["mode"])) ? Request.QueryString["mode"] : "sync";
        switch (mode)
        {
            case "sync": {
                    MenuID.Screen = 1;
                    // The cast requires the ascx to be backed by ServicesSync; a different type
                    // throws InvalidCastException here.
                    ServicesSync ctrl = (ServicesSync)this.LoadControl("Controls\\sync.ascx");
                    if (ctrl != null)
                    {
                        ctrl.ID = "syncID";
                        ContentPlaceHolder.Controls.Add(ctrl);
                    }
                }
                break;
            case "logging": {
                    MenuID.Screen = 2;
                    ServicesLogging ctrl = (ServicesLogging)this.LoadControl("Controls\\logging.ascx");
                    if (ctrl != null)
                    {
                        ctrl.ID = "loggingID";
                        ContentPlaceHolder.Controls.Add(ctrl);
                    }
                }
                break;
        }
    }
}

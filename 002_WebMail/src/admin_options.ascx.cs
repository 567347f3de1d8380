/*
 * Binds the control-channel settings and the admin panel's control-account list to form fields.
 * InitControl copies the rows it finds in the passed XMServerSettings into inputs and then fills
 * the account list. SaveSettings writes every field back as a row with false as the first
 * argument, saves the admin panel's advanced-options flag, removes the application-state copy of
 * the settings and redirects to the admin view. The three button handlers change control accounts
 * through AdminPanelControlAccounts, reload the list and show either a report message or the
 * exception's message on the page.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Collections.Generic;
using System.Security.Principal;

using WebMail;

public partial class PlugIns_Server_Controls_admin_options : System.Web.UI.UserControl, IXMSettingsCtrl
{

    public AdminPanelSettings apSettings = new AdminPanelSettings();

    protected void Page_Load(object sender, System.EventArgs e)
    {

    }

    public void InitControl(XMServerSettings xmSettings)
    {
        // The host page must be a DefaultPage, otherwise this cast throws InvalidCastException.
        AdminPanelSettings adminSettings = ((DefaultPage)this.Page).Settings;

        // The advanced block is hidden only by a CSS class, so its inputs still render and post
        // back, and SaveSettings still writes them.
        if (!adminSettings.AdvancedOptions)
        {
            divAdvanced.Attributes.Add("class", "wm_hide");
        }

        check_DisplayAdvancedOptions.Checked = adminSettings.AdvancedOptions;
        hidCurrentAccount.Value = adminSettings.User;

        // A missing row leaves the field at its markup default, and the same holds for each lookup
        // below.
        XMSettingsRow xmRow = xmSettings.GetXMSettingsRow("PostMaster");
        if (xmRow != null)
        {
            var_PostMaster.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("ControlProto");
        if (xmRow != null)
        {
            // The flag is stored inverted: the box is checked when the value is "0", and
            // SaveSettings writes "0" when it is checked, so a stored "1" loads unchecked and
            // saves back as "1".
            box_ControlProto.Checked = (xmRow.Value == "0");
        }

        xmRow = xmSettings.GetXMSettingsRow("ControlPort");
        if (xmRow != null)
        {
            var_ControlPort.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("ControlPortSSL");
        if (xmRow != null)
        {
            var_ControlPortSSL.Value = xmRow.Value;
        }

        xmRow = xmSettings.GetXMSettingsRow("EnableCTRL-TLS");
        if (xmRow != null)
        {
            box_EnableCTRL_TLS.Checked = (xmRow.Value == "1");
        }

        // LoadAccountsData rethrows, so a failure here escapes InitControl.
        LoadAccountsData();
    }

    public void SaveSettings(ref XMServerSettings xmSettings)
    {
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "PostMaster", var_PostMaster.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "ControlProto", (box_ControlProto.Checked) ? "0" : "1"));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "ControlPort", var_ControlPort.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "ControlPortSSL", var_ControlPortSSL.Value));
        xmSettings.SetXMSettingsRow(new XMSettingsRow(false, "EnableCTRL-TLS", (box_EnableCTRL_TLS.Checked) ? "1" : "0"));

        AdminPanelSettings adminSettings = ((DefaultPage)this.Page).Settings;
        adminSettings.AdvancedOptions = check_DisplayAdvancedOptions.Checked;
        adminSettings.Save();
        // Removes the application-state entry under this key, so later readers do not get the copy
        // held before this save.
        this.Context.Application.Remove("XMServerSettings");
        // Passing false lets the request run to completion instead of ending the response at this
        // point.
        Response.Redirect("default.aspx?mode=admin",false);
    }

    protected void AddAccount(object sender, EventArgs e)
    {
        try
        {
            AdminPanelControlAccounts.AddControlAccount(
                new AdminPanelControlAccounts.AdminPanelControlAccount
                {
                    Name = textAdmName.Value,
                    Password = textAdmPassword.Value,

                });
            // Refreshes the list so the new name appears; a failure here is caught below like a
            // failed add.
            LoadAccountsData();
            AdminPanelUtils.SetPageReportMessage(this.Page, "Account is Add!");
        }
        catch (Exception ex)
        {
            Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
        }
    }

    protected void DeleteAcoountsData(object sender, EventArgs e)
    {
        try
        {
            // Deletion is keyed only on the selected list entry, with an empty password.
            AdminPanelControlAccounts.DeleteControlAccount(
                new AdminPanelControlAccounts.AdminPanelControlAccount
                {
                    Name = AccountsListDDL.SelectedValue,
                    Password = ""
                });
            LoadAccountsData();
            AdminPanelUtils.SetPageReportMessage(this.Page, "Account is Delete!");
        }
        catch (Exception ex)
        {
            Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
        }
    }

    protected void SetPassword(object sender, EventArgs e)
    {
        try
        {
            AdminPanelControlAccounts.SetControlAccountPassword(AccountsListDDL.SelectedValue, txtNewPassword.Value);
            // When the changed account is the signed-in user, the new password is also stored in
            // the session. For any other account, no report message is set.
            if (((DefaultPage)this.Page).Settings.User == AccountsListDDL.SelectedValue)
            {
                AdminPanelUtils.SaveState("Password", txtNewPassword.Value, this.Page.Session);
                AdminPanelUtils.SetPageReportMessage(this.Page, "Pasword Save!");
            }
        }
        catch (Exception ex)
        {
            Log.WriteException(ex);
            AdminPanelUtils.SetPageErrorMessage(this.Page, ex.Message);
        }
    }

    protected void LoadAccountsData()
    {
        try
        {
            List<AdminPanelControlAccounts.AdminPanelControlAccount> list = AdminPanelControlAccounts.GetControlAccounts();
            // Clearing first keeps repeated calls from duplicating names.
            AccountsListDDL.Items.Clear();
            foreach (AdminPanelControlAccounts.AdminPanelControlAccount account in list)
            {
                AccountsListDDL.Items.Add(account.Name);
            }
        }
        catch (Exception ex)
        {
            Log.WriteException(ex);
            // The exception is rethrown after logging: the button handlers catch it and show its
            // message, while InitControl lets it propagate.
            throw;
        }
    }
}

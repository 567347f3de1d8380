/*
 * Builds the site's Settings object once and keeps it in application state under
 * "webmail_settings", so every later Create call in any request returns that same cached instance.
 * The plain overloads read settings from the data folder. The url overload instead copies a matching
 * domain's values over the sections of a new object each call, which it does not cache. Reset
 * drops the cached entry, and it is the only way shown here to make the next Create build a fresh
 * object, for example after settings are saved.
 */
using System.Web;
using System.Web.UI;

namespace WebMail
{
    public class SettingsCreator : Control
    {
        #region Methods

        /// <summary>
        /// Uses the folder from Utils.GetDataFolderPath, which matters only when no cached object
        /// exists yet.
        /// </summary>
        public Settings Create()
        {
            return Create(Utils.GetDataFolderPath());
        }

        public Settings Create(string dataFolder)
        {
            // This instance is used only to call CreateInstance on; it is then replaced by either
            // the cached object or the one CreateInstance returns.
            Settings settings = new Settings();

            // When Context is null, nothing is read from or added to the cache, so each call
            // builds a new object.
            if (Context != null && Context.Application["webmail_settings"] != null)
            {
                settings = (Settings)Context.Application["webmail_settings"];
            }
            else
            {
                settings = settings.CreateInstance(dataFolder);
                if (Context != null)
                {
                    Context.Application.Add("webmail_settings", settings);
                }
            }

            return settings;
        }

        /// <summary>
        /// A url that matches a domain gets a new object with that domain's values on every call,
        /// which is not cached; any other url gets the cached site object. This overload reads
        /// Context without a null test, so it needs a request.
        /// </summary>
        public Settings Create(string dataFolder, string url)
        {
            Settings settings = new Settings();
            Domain dom = Domain.GetDomainByUrl(url);
            if (dom == null && Context.Application["webmail_settings"] != null)
            {
                settings = (Settings)Context.Application["webmail_settings"];
            }
            else
            {
                Reset();
                settings = settings.CreateInstance(dataFolder);

                // When no domain matches the url, the object read from the data folder is cached
                // unchanged.
                if (dom != null)
                {
                    settings.Common.SiteName = dom.SiteName;
                    settings.Common.DefaultTimeZone = dom.DefUserTimezone;
                    settings.Common.DefaultLanguage = dom.Lang;
                    settings.Common.AllowRegistration = dom.AllowRegistration;
                    settings.Common.AllowPasswordReset = dom.AllowPasswordReset;

                    settings.Webmail.IncomingMailProtocol = dom.MailIncomingProtocol;
                    settings.Webmail.IncomingMailServer = dom.MailIncomingHost;
                    settings.Webmail.IncomingMailPort = dom.MailIncomingPort;

                    settings.Webmail.OutgoingMailServer = dom.MailOutgoingHost;
                    settings.Webmail.OutgoingMailPort = dom.MailOutgoingPort;
                    settings.Webmail.ReqSmtpAuth = dom.MailOutgoingAuthentication;
                    settings.Webmail.MailsPerPage = dom.MsgsPerPage;
                    settings.Webmail.DefaultSkin = dom.Skin;
                    settings.Webmail.Layout = dom.Layout;
                    settings.Webmail.OutgoingMailLogin = dom.MailOutgoingLogin;
                    settings.Webmail.OutgoingMailPassword = dom.MailOutgoingPassword;
                    settings.Webmail.OutgoingMailUseSSL = dom.MailOutgoingUseSSL;
                    settings.Webmail.OutgoingSendingMethod = dom.MailOutgoingSendingMethod;

                    settings.Webmail.UserQuota = dom.UserQuota;
                    settings.Webmail.AllowWebMail = dom.AllowWebMail;
                    settings.Webmail.AllowUsersChangeInterfaceSettings = dom.AllowChangeInterfaceSettings;
                    settings.Webmail.AllowUsersChangeAccountSettings = dom.AllowChangeAccountSettings;
                    settings.Webmail.AllowUsersAddNewAccounts = dom.AllowUsersAddAccounts;
                    settings.Webmail.MailsPerPage = dom.MsgsPerPage;
                    settings.Webmail.DefaultSkin = dom.Skin;
                    settings.Webmail.Savemail = dom.SaveMail;
                    settings.Webmail.AutoCheckMailInterval = dom.AutoCheckMailInterval;

                    settings.Contacts.AllowContacts = dom.AllowContacts;
                    settings.Contacts.ContactsPerPage = dom.ContactsPerPage;
                    settings.Contacts.GlobalABVisibility = dom.GlobalAddrBook;

                    settings.Calendar.AllowCalendar = dom.AllowCalendar;
                    settings.Calendar.WeekStartsOn = dom.CalWeekStartsOn;
                    settings.Calendar.ShowWeekends = dom.CalShowWeekends;
                    settings.Calendar.WorkdayStarts = dom.CalWorkdayStarts;
                    settings.Calendar.WorkdayEnds = dom.CalWorkdayEnds;
                    settings.Calendar.ShowWorkDay = dom.CalShowWorkday;
                    settings.Calendar.DefaultTab = dom.CalDefaultTab;
                }
                else
                {
                    Context.Application.Add("webmail_settings", settings);
                }
            }

            return settings;
        }
        
        /// <summary>
        /// Removes the cached object so the next Create call rebuilds it from the data folder; the
        /// domain edit page calls this after saving global settings.
        /// </summary>
        public void Reset()
        {
            if (Context.Application["webmail_settings"] != null)
            {
                Context.Application.Remove("webmail_settings");
            }
        }
        
        #endregion
    }
}

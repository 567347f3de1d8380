/*
 * Admin-panel "WebMail" tab for a domain, registered with order 2. Page_Load fills the enable
 * checkbox, the layout radios and the two selects from the Domain held in Data. Save reads the
 * same controls back. For the default domain it writes into the Webmail section of the settings
 * object, and for any other domain it writes into the Domain object itself. Save does not store
 * anything by itself.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Globalization;
using WebMail;


public class DomainsWebMailTab : AdminPanelTab
{
	#region Fields

	protected HtmlInputCheckBox chEnableWebmail;

	protected HtmlSelect selMessagesPerPage;
	protected HtmlSelect selAutochekMailInterval;

	protected HtmlInputRadioButton radioLayoutSide;
	protected HtmlInputRadioButton radioLayoutBottom;

	#endregion

	#region Constructor

	/// <summary>
	/// The ID, name and order are handed to the base tab class.
	/// </summary>
	protected DomainsWebMailTab()
	{
		SetTabID("webmail");
		SetTabName("WebMail");
		SetOrder(2);
	}

	#endregion

	#region Methods

	protected void Page_Load(object sender, EventArgs e)
	{
		if (Data != null)
		{
			Domain dom = Data as Domain;
			chEnableWebmail.Checked = dom.AllowWebMail;

			// Only Bottom and Side check a radio button, so any other layout leaves both
			// unchecked.
			if (dom.Layout == Layout.Bottom)
			{
				radioLayoutBottom.Checked = true;
			}
			else if (dom.Layout == Layout.Side)
			{
				radioLayoutSide.Checked = true;
			}
			foreach (ListItem item in selMessagesPerPage.Items)
			{
				// The option whose value text equals the number is selected. For example,
				// MsgsPerPage 20 selects option "20", and with no match nothing is selected.
				if (string.Compare(item.Value, dom.MsgsPerPage.ToString(), true, CultureInfo.InvariantCulture) == 0)
				{
					item.Selected = true;
				}
			}
			foreach (ListItem item in selAutochekMailInterval.Items)
			{
				if (string.Compare(item.Value, dom.AutoCheckMailInterval.ToString(), true, CultureInfo.InvariantCulture) == 0)
				{
					item.Selected = true;
				}
			}

		}
	}

	public override void Save(Object sender, EventArgs e)
	{
		if (Data != null)
		{
			Domain dom = Data as Domain;
			// The default domain's values live in the settings object, not on the Domain.
			if (dom.IsDefault)
			{
				settings.Webmail.AllowWebMail = chEnableWebmail.Checked;
				// Int16.Parse throws if the posted value is not a number in Int16 range.
				settings.Webmail.MailsPerPage = Int16.Parse(selMessagesPerPage.Value);
				settings.Webmail.AutoCheckMailInterval = Int16.Parse(selAutochekMailInterval.Value);

				// If neither radio button is checked, the layout keeps its earlier value.
				if (radioLayoutBottom.Checked)
				{
					settings.Webmail.Layout = Layout.Bottom;
				}
				if (radioLayoutSide.Checked)
				{
					settings.Webmail.Layout = Layout.Side;
				}
			}
			else
			{
				dom.AllowWebMail = chEnableWebmail.Checked;
				dom.MsgsPerPage = Int16.Parse(selMessagesPerPage.Value);
				dom.AutoCheckMailInterval = Int16.Parse(selAutochekMailInterval.Value);

				if (radioLayoutBottom.Checked)
				{
					dom.Layout = Layout.Bottom;
				}
				if (radioLayoutSide.Checked)
				{
					dom.Layout = Layout.Side;
				}
			}

		}
	}

	#endregion
}

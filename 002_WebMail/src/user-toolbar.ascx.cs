/*
 * Toolbar control for the users list. It hides the new mailing list button when the selected
 * domain's type is "wm".
 */
using System;

using WebMail;

public class user_toolbar : System.Web.UI.UserControl
{
	protected string _selectedDomain = String.Empty;

	protected System.Web.UI.WebControls.PlaceHolder NewUser;
	protected System.Web.UI.HtmlControls.HtmlGenericControl div_new_user;
	protected System.Web.UI.HtmlControls.HtmlGenericControl div_new_mlist;
	protected System.Web.UI.WebControls.PlaceHolder PlaceholderDisable;
	protected System.Web.UI.WebControls.PlaceHolder PlaceholderContacts;

	protected void Page_Load(object sender, System.EventArgs e)
	{
		// The selected domain is read only on first load, so _selectedDomain stays empty on
		// postbacks.
		if(!Page.IsPostBack)
		{
			_selectedDomain = AdminPanelUtils.LoadState("selectedDomain", Page.Session).ToString();
			SelectedValueStruct selVal = AdminPanelUtils.ParseSelectedValue(_selectedDomain);
			if (selVal.Type == "wm")
			{
				div_new_mlist.Visible = false;
			}
		}
	}
	
	protected int xShift = 40;
	protected int yShift = 40;

	/// <summary>
	/// Column indexes restart at 0 for each group of names, so values repeat; the matching yPos
	/// entry gives each group's row.
	/// </summary>
	protected enum xPos : int
	{
		NewMessage = 0,
		CheckMail = 1,
		ReloadFolders = 2,
		Reply = 3,
		ReplyAll = 4,
		Forward = 5,
		MarkRead = 6,
		MoveToFolder = 7,
		Delete = 8,
		Undelete = 9,
		Purge = 10,
		EmptyTrash = 11,
		IsSpam = 12,
		NotSpam = 13,
		Search = 14,
		BigSearch = 15,
		SearchArrowDown = 16,
		SearchArrowUp = 17,
		Arrow = 18,

		BackToList = 0,
		SendMessage = 1,
		SaveMessage = 2,
		HighImportance = 3,
		LowImportance = 4,
		NormalImportance = 5,
		PrintMessage = 6,
		NextActive = 7,
		NextInactive = 8,
		PrevActive = 9,
		PrevInactive = 10, 
		NewContact = 11, 
		NewGroup = 12, 
		AddContactsTo = 13, 
		ImportContacts = 14,

		MarkUnread = 0,
		Flag = 1,
		Unflag = 2,
		MarkAllRead = 3,
		MarkAllUnread = 4,
	}

	/// <summary>
	/// Each group of names shares one row value: 0 for the first group, 1 for the second, 3 for the
	/// third.
	/// </summary>
	protected enum yPos : int
	{
		NewMessage = 0,
		CheckMail = 0,
		ReloadFolders = 0,
		Reply = 0,
		ReplyAll = 0,
		Forward = 0,
		MarkRead = 0,
		MoveToFolder = 0,
		Delete = 0,
		Undelete = 0,
		Purge = 0,
		EmptyTrash = 0,
		IsSpam = 0,
		NotSpam = 0,
		Search = 0,
		BigSearch = 0,
		SearchArrowDown = 0,
		SearchArrowUp = 0,
		Arrow = 0,

		BackToList = 1,
		SendMessage = 1,
		SaveMessage = 1,
		HighImportance = 1,
		LowImportance = 1,
		NormalImportance = 1,
		PrintMessage = 1,
		NextActive = 1,
		NextInactive = 1,
		PrevActive = 1,
		PrevInactive = 1, 
		NewContact = 1, 
		NewGroup = 1, 
		AddContactsTo = 1, 
		ImportContacts = 1,

		MarkUnread = 3,
		Flag = 3,
		Unflag = 3,
		MarkAllRead = 3,
		MarkAllUnread = 3,
	}
}

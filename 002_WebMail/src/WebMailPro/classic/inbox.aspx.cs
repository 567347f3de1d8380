/*
 * Renders search results from a mail archive as an HTML table of message rows, plus the script
 * that registers each row for client-side selection. On every authenticated load the control reads
 * folder and search state from session and builds a Search from search.xml. On a postback it fills
 * search criteria from posted form fields and runs the search through WMServerStorageArchive.
 * OutputMessagesList then turns each result into a row through OutputWebMailMessage, which also
 * appends that row's script to _messObj, and finally hands the collected script to the page's
 * jsbuilder.
 */
using System;

namespace WebMailPro.classic 
{
	using System.Collections.Generic;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using WebMailPro.classic;
	
	using MailBee.Mime;
	
	public class Inbox : System.Web.UI.UserControl
	{
		protected Folders_part _Control_FoldersPart;
		
		protected WebMail.WebmailResourceManager _manager;
		protected string _skin = "AllaVo";

		/// <summary>
		/// Stays -1 when the session holds no "id_folder".
		/// </summary>
		protected long _id_folder = -1;
		protected string _full_name_folder = String.Empty;
		
		protected int _page_number = 1;
		protected int _sort_field = 0;
		protected int _sort_order = 0;
		protected string _look_for = String.Empty;

		protected bool IsSearch = false;
		
		protected int _search_fields = 0;
		
		protected int _folderMessageCount;
		protected int _folderUnreadMessageCount;
		
		/// <summary>
		/// Collects one script fragment per rendered row; ResetValues clears it before each render
		/// so rows are not registered twice.
		/// </summary>
		protected string _messObj;
		
		protected string LabelToFrom = "From";
		
		protected string _mailId;
		
		protected WebMail.Account acct;
		
		protected Search _search;
		
		protected string _searchSubject;
		
		public string SearchSubject
		{
			get { return _searchSubject; }
			set { _searchSubject = value; }
		}

		public string MailId
		{
			get { return _mailId; }
			set { _mailId = value; }
		}

		protected jsbuilder _js;
		
		public jsbuilder js
		{
			get { return _js; }
			set { _js = value; }
		}
		
		public string Skin
		{
			get { return _skin; }
			set { _skin = value; }
		}

		public int PageNumber
		{
			get { return _page_number; }
			set { _page_number = value; }
		}

		public int SortField
		{
			get { return _sort_field; }
			set { _sort_field = value; }
		}

		public int SortOrder
		{
			get { return _sort_order; }
			set { _sort_order = value; }
		}

		public string LookFor
		{
			get { return _look_for; }
			set { _look_for = value; }
		}

		public int SearchFields
		{
			get { return _search_fields; }
			set { _search_fields = value; }
		}

		public int FolderMessageCount
		{
			get { return _folderMessageCount; }
		}

		public int FolderUnreadMessageCount
		{
			get { return _folderUnreadMessageCount; }
		}

		protected System.Web.UI.WebControls.Literal LiteralList;
		
		/// <summary>
		/// Does nothing unless session "AUTH" is set; the account is read first because
		/// OutputWebMailMessage formats dates with it.
		/// </summary>
		protected void Page_Load(object sender, System.EventArgs e)
		{
			acct = Session["account"] as WebMail.Account;

			if (Session["AUTH"] != null) 
			{
				ResetValues();
				
				LoadData();
				
				_search = Search.Create(Page.MapPath("search.xml"));
				
				SearchCriteria _criteria = new SearchCriteria();
				
				if (!IsPostBack)
				{
					_criteria.usesearchcriteria = false;
					
					OutputMessagesList(_id_folder);
				}
				else
				{
					string searchSubject = Request.Form["searchSubject"];
					string searchFrom = Request.Form["searchFrom"];
					string searchTo = Request.Form["searchTo"];
					string searchText = Request.Form["searchText"];
					
					string fromCal = Request.Form["dateFromCal_input"];
					string toCal = Request.Form["dateToCal_input"];
					
					string searchDomain = Request.Form["searchDomain"];
					
					_criteria.usesearchcriteria = true;
					
					// Only non-empty text, subject, to and from fields become criteria, while the
					// domain is copied even when empty.
					if (searchText.Length > 0)
						_criteria.text = searchText;
					
					if (searchSubject.Length > 0)
						_criteria.subject = searchSubject;
					
					if (searchTo.Length > 0)
						_criteria.to = searchTo;
					
					if (searchFrom.Length > 0)
						_criteria.from = searchFrom;
					
					_criteria.domain = searchDomain;

					DateTime _date, _parsed;

					// A date that is present but does not parse falls back to the current time, so
					// "abc" in the from field gives a lower bound of now.
					if (!String.IsNullOrEmpty(fromCal))
					{
						_date = DateTime.Now;
						if (DateTime.TryParse(fromCal, out _parsed)) _date = _parsed;
						_criteria.fromDate = _date;
					}
					
					if (!String.IsNullOrEmpty(toCal))
					{
						_date = DateTime.Now;
						if (DateTime.TryParse(toCal, out _parsed)) _date = _parsed;
						_criteria.toDate = _date;
					}

					_search.criteria = _criteria;
					
					WMServerStorageArchive _api = new WMServerStorageArchive();
					
					bool limitReached;
					// Passed by ref, so the archive call may replace _search, and the results are
					// read from it afterwards.
					_api.Search(ref _search, out limitReached);
					
					// The notice is only stored in session here, for whatever later reads
					// "report_text".
					if (limitReached)
						Session["report_text"] = "Only 100 first search results are displayed. Please specify stricter search conditions to narrow search results down.";

					OutputMessagesList(_id_folder);
				}
			}
		}
	
		private void InitializeComponent()
		{    
		}

		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}

		protected void ResetValues()
		{
			LiteralList.Text = String.Empty;
			_messObj = String.Empty;
		}
		
		protected void LoadData()
		{
			_id_folder = (Session["id_folder"] != null) ? (long)Session["id_folder"] : -1;
			
			IsSearch = (Session["is_search"] != null) ? (bool)Session["is_search"] : false;
			
			if (IsSearch)
			{
				_look_for = (Session["look_for"] != null) ? (string)Session["look_for"] : String.Empty;
			}
			else
			{
				_look_for = String.Empty;
			}
		}
		
		public void OutputMessagesList(long IDFolder)
		{
			string ControlsHTML = "";	

			string Message = "No search results";
			
			// Default body, kept when there are no results or an exception happens before any row
			// is built.
			ControlsHTML = String.Format(@"<tr><td style=""width: 404px;"" colspan=""6""/><td id=""subject"" style=""width: 150px;""/></tr><tr><td colspan=""7""><div class=""wm_inbox_info_message"">{0}</div></td></tr>", Message);
			
				if (_search.results.Count > 0)
				{
					try 
					{
						ResetValues();
						
						_sort_order = 0;
						_sort_field = 0;

						LabelToFrom = "To";
						
						_id_folder = IDFolder;
						_full_name_folder = "";

						_folderMessageCount = _search.results.Count;
						
						HtmlInputHidden PageInfo =
							(HtmlInputHidden)Page.FindControl("HFPageInfo");
						
						// Hidden field format is page, page size 20 and total joined by "----",
						// e.g. "1----20----37" for page 1 of 37 results.
						PageInfo.Value = _page_number + "----" + 20 + "----" +
							_folderMessageCount;
			  
						if (_folderMessageCount > 0)
						{
							if (_search.results.Count > 0)
							{
								// Drops the "No search results" row so that only message rows
								// follow.
								ControlsHTML = string.Empty;
							}
							
							// Only the first row carries column widths and the subject id, so the
							// table takes its layout from that row.
							bool firstMessage = true;
							
							foreach (KeyValuePair<string, SearchResult> _res in _search.results) {
								
								SearchResult _message = _res.Value;
								
								ControlsHTML += OutputWebMailMessage(_message, firstMessage);
								
								firstMessage = false;
							}
							
							// Prepended so that InboxLines exists before any of the appended
							// AddLine calls run.
							_messObj = "InboxLines = new CSelection();" + _messObj;
              
							_js.AddInitText(_messObj);
						}
					}
					catch (Exception e)
					{
						((basewebmail)Page).OutputException(e);
					}
					finally 
					{
						// Runs even after an exception, so a table is always written;
						// border-collapse is separate when there are results and height is 100%
						// when there are none.
						LiteralList.Text = 
							String.Format(@"<table id=""list"" cellspacing=""0"" style=""{0}"">",
							_folderMessageCount>0? "border-collapse: separate;" : "height: 100%;"
							) + ControlsHTML + "</table>";
					}
				}
				else
				{
					LiteralList.Text = "<table id=\"list\" style=\"height: 100%\">" + ControlsHTML + "</table>";
				}
		}
		
		/// <summary>
		/// Encodes the term the same way as the text so matches line up inside encoded HTML; Escape
		/// makes the term literal and "$$" stops it being read as a substitution. Matching ignores
		/// case but inserts the term as typed, so "abc" against "ABC" yields
		/// "&lt;font&gt;abc&lt;/font&gt;". Callers only use it when _look_for is non-empty.
		/// </summary>
		private string HighlightLookFor(string encodedText)
		{
			string term = Server.HtmlEncode(_look_for);
			return System.Text.RegularExpressions.Regex.Replace(encodedText,
				System.Text.RegularExpressions.Regex.Escape(term),
				"<font>" + term.Replace("$", "$$") + "</font>",
				System.Text.RegularExpressions.RegexOptions.IgnoreCase);
		}

		/// <summary>
		/// Returns one table row for a result and, as a side effect, overwrites _mailId and appends
		/// that row's registration script to _messObj.
		/// </summary>
		public string OutputWebMailMessage(SearchResult webMsg, bool firstMessage)
		{
			string attachIcon = string.Empty;
			if (webMsg.hasAttachment)
				attachIcon = string.Format(@"<div class=""wm_inbox_lines_attachment""></div>", _skin);

			string toIcon = String.Empty;
			string toTitle = String.Empty;

			EmailAddressCollection msgToColl = EmailAddressCollection.Parse(webMsg.to);

			string fromTitle = String.Empty;

			EmailAddress fromItem = EmailAddress.Parse(webMsg.from);

			// Shows the sender's display name, or the whole address when the name is empty, and
			// highlights the search term only when one is set.
			fromTitle = (_look_for.Length > 0 == true)
				? HighlightLookFor(Server.HtmlEncode(!String.IsNullOrEmpty(fromItem.DisplayName)
				? fromItem.DisplayName
				: fromItem.ToString()))
				: Server.HtmlEncode(!String.IsNullOrEmpty(fromItem.DisplayName) ? fromItem
				.DisplayName : fromItem.ToString());

			toTitle = (_look_for.Length > 0 == true)
				? HighlightLookFor(Server.HtmlEncode(
				WebMail.Utils.GetAddressesFriendlyName(msgToColl)))
				: Server.HtmlEncode(WebMail.Utils.GetAddressesFriendlyName(msgToColl));

			
			WebMail.DateFormatting df = new WebMail.DateFormatting(acct, webMsg.date);

			// Row id built from the result id between -1 placeholders, e.g. id "abc" gives
			// "-1----abc-----1-----1-----1"; the script below finds the row by this same string.
			_mailId = string.Format("{0}----{1}----{2}----{3}----{4}",
				-1,
				webMsg.id,
				-1,
				-1,
				-1);

			string ControlHTML = @"
			<tr id=""" + WebMail.Utils.AttributeQuote(_mailId) + @""" onclick=""CheckThisLine(event, this);"">
				<td" + (firstMessage ? " style=\"width: 21px; text-align: center;\"" : string.Empty) + @"></td>
				<!--<td" + (firstMessage ? " style=\"width: 21px; text-align: center;\"" : string.Empty) + @" id=""none""><input type=""checkbox"" /></td>-->
				<td" + (firstMessage ? " style=\"width: 20px\"" : string.Empty) + @">" + attachIcon + @"</td>
				<td" + (firstMessage ? " style=\"width: 20px\"" : string.Empty) + @">" + toIcon + @"</td>
				<td class=""wm_inbox_from_subject""" + (firstMessage ? " style=\"width: 150px\"" : string.Empty) + "><nobr>" + fromTitle + @"</nobr></td>
				<td class=""wm_inbox_from_subject""" + (firstMessage ? " style=\"width: 150px\"" : string.Empty) + "><nobr>" + toTitle + @"</nobr></td>
				<td" + (firstMessage ? " style=\"width: 140px\"" : string.Empty) + @"><nobr>" + df.FullDate + @"</nobr></td>
				<td" + (firstMessage ? " style=\"width: 48px\"" : string.Empty) + @"><nobr>" + WebMail.Utils.GetFriendlySize(webMsg.size) + @"</nobr></td>
				<td class=""wm_inbox_from_subject""" + (firstMessage ? " style=\"width: auto;\"" : string.Empty) + (firstMessage ? " id=\"subject\"" : string.Empty) +
				"><nobr>" + ((_look_for.Length > 0 == true) ?
				HighlightLookFor(Server.HtmlEncode(webMsg.subject))
				: Server.HtmlEncode(webMsg.subject)) + @"</nobr></td>
			</tr>
";

			// Flags are fixed as read, replied, forwarded and flagged, with Id and FolderId set to
			// -1; only Uid and the row lookup depend on the result, both escaped for a JavaScript
			// string.
			_messObj += string.Format(@"
messObj = {{Read: {0}, Replied: {1}, Forwarded: {2}, Flagged: {3}, Deleted: {4}, Gray: {5}, Id: {6}, Uid: ""{7}"", FolderId: {8}, FolderFullName: ""{9}"", FromAddr: """", Subject: """"}};
var messTr = document.getElementById(""{10}"");
if (messTr) InboxLines.AddLine(new CSelectionPart(messTr, ""{11}"" , messObj));",
"true",
"true",
"true",
"true",
"false",
"false",
"-1",
WebMail.Utils.EncodeJsSaveString(webMsg.id),
"-1",
"a",
WebMail.Utils.EncodeJsSaveString(_mailId),
_skin);

			return ControlHTML;
		}
	}
}

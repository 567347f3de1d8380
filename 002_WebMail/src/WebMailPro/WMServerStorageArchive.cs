/*
 * Reads archived mail kept as message files in a directory tree below the data folder and turns
 * them into WebMailMessage objects bound to a fixed, in-memory archive account. The constructor
 * resolves the archive root from the archive settings and builds that account, which every loaded
 * message is attached to. Search expects the layout domain/yyyy-MM/dd/mailbox/IN and OUT, and
 * walks it one day at a time. It keeps its progress in the Search object, so a run capped at 100
 * results can be resumed. The other loaders enumerate mailbox subdirectories through
 * GetMailBoxFolders and parse each file with the MailBee MailMessage parser, using headers-only
 * parsing for listings.
 */
#region Using
using System;
using System.Collections;
using System.Globalization;
using WebMail;
using System.IO;

#endregion

namespace WebMailPro
{
	public class WMServerStorageArchive
	{
		/// <summary>
		/// This is the synthetic archive account built in the constructor; every WebMailMessage
		/// created here is bound to it, and its Delimiter splits names in _addLevelToFolderTree.
		/// </summary>
		public Account Account
		{
			get{ return _account;}
			set{ _account = value; }
		}
		public string FolderName
		{
			get{ return _folderName; }
		}
		public int MsgsCount
		{
			get{ return _msgsCount; }
		}
		public int MsgsNumber
		{
			get{ return _msgNumber; }
		}
		/// <summary>
		/// Supplies the localized error texts that PrepareFriendlyException wraps.
		/// </summary>
		protected WebmailResourceManager _resMan;
		protected Account _account;
		/// <summary>
		/// Set in LoadMessages function. If not zero - indicates fetching of messages.
		/// </summary>
		protected int _msgsCount;
		/// <summary>
		/// Set in LoadMessages function. If not zero - indicates fetching of messages.
		/// </summary>
		protected int _msgNumber;

		/// <summary>
		/// The archive root is the configured archive path joined to the data folder, forced to end
		/// in a slash so Search and GetDomainsList can append segments directly; for example, a
		/// path of Archive becomes &lt;data folder&gt;/Archive/.
		/// </summary>
		public WMServerStorageArchive()
		{
			AdminPanelArchiveSettings archiveSettings = new AdminPanelArchiveSettings();
            archiveSettings.LoadArchiveSettings();            
			maildirPath = Path.Combine(Utils.GetDataFolderPath(), archiveSettings.PathToArchive);
			if(!maildirPath.EndsWith("/"))
				maildirPath += "/";

			
			// The account exists only in memory and is never loaded from storage: a local,
			// leave-on-server mailbox with ID 1 owned by user 1, whose settings are fresh
			// defaults.
			this._account = new Account();
			this._account.DefaultAccount = true;
			this._account.Deleted = false;
			this._account.Delimiter = "\\";
			this._account.Email = "Archiving";
			this._account.GetMailAtLogin = false;
			this._account.ID = 1;
			this._account.IDDomain = 0;
			this._account.IDUser = 1;
			this._account.MailboxSize = 1000000;
			this._account.MailIncomingHost = "localhost";
			this._account.MailIncomingLogin = "arch";
			this._account.MailIncomingPassword = "arch";
			this._account.MailIncomingPort = 110;
			this._account.MailIncomingProtocol = WebMail.IncomingMailProtocol.WMServer;
			this._account.MailingList = false;
			this._account.MailMode = WebMail.MailMode.LeaveMessagesOnServer;
			this._account.MailOutgoingAuthentication = false;
			this._account.MailOutgoingHost = "localhost";
			this._account.MailOutgoingLogin = "";
			this._account.MailOutgoingPassword = "";
			this._account.MailOutgoingPort = 25;
			this._account.MailsOnServerDays = 0;
			this._account.Signature = "";
			this._account.SignatureOptions = WebMail.SignatureOptions.DontAddSignature;
			this._account.SignatureType = WebMail.SignatureType.Plain;
			this._account.UseFriendlyName = false;
			
			User user = new User();
			user.Deleted = false;
			user.ID = 1;
			UserSettings settings = new UserSettings();
			user.Settings = settings;

			this._account.UserOfAccount = user;

			this._resMan = new WebmailResourceManagerCreator().CreateResourceManager();
		}

		/// <summary>
		/// This is the archive root set in the constructor, always ending in a slash.
		/// </summary>
		protected string maildirPath = string.Empty;

		protected string _folderName = "";

		/// <summary>
		/// Archived messages are marked as read when loaded, so this reports zero for any path.
		/// </summary>
		public int GetFolderUnreadMessageCount(string fullPath)
		{
			return 0;
		}

		/// <summary>
		/// Each immediate subdirectory of the archive root whose name does not start with a dot
		/// counts as a domain. A missing root yields an empty array rather than null. Any failure
		/// is rethrown as a WebMailWMServerException carrying the method name and the original
		/// message.
		/// </summary>
		public string[] GetDomainsList()
		{
			ArrayList domains = null;
			string[] result = null;

			try
			{
				domains = new ArrayList();
				new WebMailSettingsCreator().CreateWebMailSettings();
				if(Directory.Exists(maildirPath))
				{
					string[] dirs = Directory.GetDirectories(maildirPath);
					foreach(string dir in dirs)
					{
						string domainName = Path.GetFileName(dir);
						if(domainName.Length > 0 && domainName[0] != '.' && Directory.Exists(dir))
						{
							domains.Add(domainName);
						}
					}
				}
				result = (string[])domains.ToArray(typeof(string));
			}
			catch(Exception ex)
			{
				throw this.PrepareFriendlyException(ex, "GetDomainsList()");
			}
			
			return result;
		}

		/// <summary>
		/// Scans days from the resume point up to sc.toDate, reading every file in each mailbox's
		/// IN and OUT folders of every chosen domain, and stops once 100 results are stored.
		/// search.CurrentDate is the resume cursor. DateTime.MinValue means a fresh search, which
		/// clears old results and starts at sc.fromDate; any other value continues from that day.
		/// The Search object is saved at the start of each day and after each added result, so
		/// progress persists between calls.
		/// </summary>
		public void Search(ref Search search, out bool maxResultReached)
		{
			if(search.CurrentDate == DateTime.MinValue)
				search.results.Clear();
			SearchCriteria sc = search.criteria;
			maxResultReached = false;
			int resultLimit = 100;

			WebMailMessage wmm;
			DateTime date;

			string folder;
			string[] foldersList;
			bool headersonly = true;

			// Bodies are parsed only when a body text criterion is given; otherwise headers are
			// enough for the subject, sender and recipient checks.
			if (sc.text != null)
				headersonly = false;

			// An inverted date range returns at once with no results added.
			if(sc.fromDate > sc.toDate)
				return;

			if(search.CurrentDate == DateTime.MinValue)
				date = sc.fromDate;
			else
				date = search.CurrentDate;

			string[] arrDom;

			// A null domain or the value All searches every domain found under the archive root;
			// any other value searches only that one domain folder.
			if( sc.domain == null || sc.domain == "All")
				arrDom = GetDomainsList(); 
			else
			{
				arrDom = new string[1];
				arrDom[0] = sc.domain;
			}
			
			// The cursor date must stay inside the range; for a three-day range on a fresh search,
			// each of the three days is visited in turn and recorded in CurrentDate before its
			// folders are read.
			while(date >= sc.fromDate && date <= sc.toDate)
			{
				search.CurrentDate = date;
				search.Save();
				foreach(string curDom in arrDom)
				{
					// The day folder path takes the form <root><domain>/<yyyy-MM>/<dd>/, formatted
					// with the invariant culture so month and day names never vary by locale.
					folder = maildirPath + curDom + "/";
					folder += date.ToString("yyyy-MM", CultureInfo.InvariantCulture) + "/";
					folder += date.ToString("dd", CultureInfo.InvariantCulture) + "/";

					// Each non-dot subdirectory of the day folder is one mailbox; a day with no
					// folder returns null and is skipped.
					foldersList = GetMailBoxFolders(folder);

					if(foldersList != null)
					{
						foreach(string curUser in foldersList)
						{
							if(Directory.Exists(curUser + "/IN"))
							{
								DirectoryInfo inf = new DirectoryInfo(curUser + "/IN");
								FileInfo[] files = inf.GetFiles();
								foreach(FileInfo file in files)
								{
									// With usesearchcriteria off, every file is added without
									// being matched.
									if(sc.usesearchcriteria)
									{
										wmm = GetMessageArch(curUser + "/IN", file.Name, headersonly, file.Length);

										if(SearchInMessage(ref wmm, sc))
										{
											search.AddResult(file.Name, new SearchResult(wmm.StrUid,
												wmm.MailBeeMessage.HasAttachments,
												wmm.MailBeeMessage.From.ToString(),
												wmm.MailBeeMessage.To.ToString(),
												wmm.MailBeeMessage.DateReceived,
												wmm.MailBeeMessage.Size,
												wmm.MailBeeMessage.Subject));
											search.Save();

											// Reaching the cap resets CurrentDate to MinValue, so
											// the next call clears the results and starts again
											// from sc.fromDate instead of resuming.
											if (search.results.Count == resultLimit)
											{
												maxResultReached = true;
												search.CurrentDate = DateTime.MinValue;
												search.Save();
												return;
											}
										}
									}
									else
									{
										wmm = GetMessageArch(curUser + "/IN", file.Name, headersonly, file.Length);

										search.AddResult(file.Name, new SearchResult(wmm.StrUid,
											wmm.MailBeeMessage.HasAttachments,
											wmm.MailBeeMessage.From.ToString(),
											wmm.MailBeeMessage.To.ToString(),
											wmm.MailBeeMessage.DateReceived,
											wmm.MailBeeMessage.Size,
											wmm.MailBeeMessage.Subject));
										search.Save();

										if (search.results.Count == resultLimit)
										{
											maxResultReached = true;
											search.CurrentDate = DateTime.MinValue;
											search.Save();
											return;
										}
									}
								}
							}
							// The OUT folder is handled the same way as IN, sharing the same
							// result count and cap.
							if(Directory.Exists(curUser + "/OUT"))
							{
								DirectoryInfo inf = new DirectoryInfo(curUser + "/OUT");
								FileInfo[] files = inf.GetFiles();
								foreach(FileInfo file in files)
								{
									if(sc.usesearchcriteria)
									{
										wmm = GetMessageArch(curUser + "/OUT", file.Name, headersonly, file.Length);

										if(SearchInMessage(ref wmm, sc))
										{
											search.AddResult(file.Name, new SearchResult(wmm.StrUid,
												wmm.MailBeeMessage.HasAttachments,
												wmm.MailBeeMessage.From.ToString(),
												wmm.MailBeeMessage.To.ToString(),
												wmm.MailBeeMessage.DateReceived,
												wmm.MailBeeMessage.Size,
												wmm.MailBeeMessage.Subject));
											search.Save();

											if (search.results.Count == resultLimit)
											{
												maxResultReached = true;
												search.CurrentDate = DateTime.MinValue;
												search.Save();
												return;
											}

										}
									}
									else
									{
										wmm = GetMessageArch(curUser + "/OUT", file.Name, headersonly, file.Length);

										search.AddResult(file.Name, new SearchResult(wmm.StrUid,
											wmm.MailBeeMessage.HasAttachments,
											wmm.MailBeeMessage.From.ToString(),
											wmm.MailBeeMessage.To.ToString(),
											wmm.MailBeeMessage.DateReceived,
											wmm.MailBeeMessage.Size,
											wmm.MailBeeMessage.Subject));
										search.Save();

										if (search.results.Count == resultLimit)
										{
											maxResultReached = true;
											search.CurrentDate = DateTime.MinValue;
											search.Save();
											return;
										}
									}
								}
							}
						}
					}
				}
				date = date.AddDays(1);
			}
			// A completed scan also resets the cursor, so a repeated call begins a fresh search.
			search.CurrentDate = DateTime.MinValue;
			search.Save();
		}


		/// <summary>
		/// Criteria are combined with OR: the message matches if any non-empty criterion is found
		/// as a case-insensitive substring of its field, and every message matches when all four
		/// are empty. For example, with subject invoice and from sales, a message whose sender
		/// contains sales matches even if its subject does not.
		/// </summary>
		protected bool SearchInMessage(ref WebMailMessage wmm, SearchCriteria sc)
		{
			if (String.IsNullOrEmpty(sc.subject) && String.IsNullOrEmpty(sc.from) &&
				String.IsNullOrEmpty(sc.to) && String.IsNullOrEmpty(sc.text))
				return true;

			if(!String.IsNullOrEmpty(sc.subject) && (wmm.MailBeeMessage.Subject.IndexOf(sc.subject, StringComparison.InvariantCultureIgnoreCase) >= 0))
				return true;
			if(!String.IsNullOrEmpty(sc.from) && (wmm.MailBeeMessage.From.AsString.IndexOf(sc.from, StringComparison.InvariantCultureIgnoreCase) >= 0))
				return true;
			if(!String.IsNullOrEmpty(sc.to) && (wmm.MailBeeMessage.To.AsString.IndexOf(sc.to, StringComparison.InvariantCultureIgnoreCase) >= 0))
				return true;

			if(!String.IsNullOrEmpty(sc.text))
			{
				// The plain body is searched first; failing that, an HTML body is converted to
				// plain text with MakePlainBodyFromHtmlBody and the converted text is searched.
				if(wmm.MailBeeMessage.BodyPlainText.Length > 0 && (wmm.MailBeeMessage.BodyPlainText.IndexOf(sc.text, StringComparison.InvariantCultureIgnoreCase) >= 0))
					return true;//search in plain text
				else if(wmm.MailBeeMessage.BodyHtmlText.Length > 0 && wmm.MailBeeMessage.MakePlainBodyFromHtmlBody() && (wmm.MailBeeMessage.BodyPlainText.IndexOf(sc.text, StringComparison.InvariantCultureIgnoreCase) >= 0))
					return true;//search in html text
			}

			return false;
		}

		/// <summary>
		/// Parses one archived file into a message marked as read whose StrUid is the full file
		/// path; Search stores that path in its results. In header-only mode the body is not
		/// parsed, so the size comes from the file length the caller passes.
		/// </summary>
		public WebMailMessage GetMessageArch(string filePath, string fileName, bool headersonly, long fileLength)
		{
			MailBee.Mime.MailMessage aMessage = new MailBee.Mime.MailMessage();
			aMessage.Parser.ParseHeaderOnly = headersonly;
			aMessage.LoadMessage(filePath + "/" + fileName);
            
			WebMailMessage wmm = new WebMailMessage(_account);
			if(headersonly==true) wmm.Size = fileLength;
            wmm.Init(aMessage, true, new Folder());
			wmm.Seen = true;
			wmm.StrUid = filePath + "/" + fileName;
            
			return wmm;
		}

		/// <summary>
		/// This overload always parses the whole message, and the given path becomes the UID.
		/// </summary>
		public WebMailMessage GetMessageArch(string fullFilePath)
		{
			MailBee.Mime.MailMessage aMessage = new MailBee.Mime.MailMessage();
			aMessage.Parser.ParseHeaderOnly = false;
			aMessage.LoadMessage(fullFilePath);

			WebMailMessage wmm = new WebMailMessage(_account);
			wmm.Init(aMessage, true, new Folder());

			wmm.Seen = true;
			wmm.StrUid = fullFilePath;
			

			return wmm;
		}

		/// <summary>
		/// Gathers the files of every mailbox folder under the archive root, sorts them with
		/// FileDateComparerArch, takes a page of up to 20 counted from the end of the sorted list,
		/// loads their headers and reverses the page. Example with 45 files: page 1 gives
		/// startIndex 25 and files 25 to 44, and page 2 gives files 5 to 24. Page 3 exceeds the
		/// count, so startIndex stays 0 and endIndex becomes 45 % 20 = 5, which gives files 0 to 4.
		/// </summary>
		public WebMailMessageCollection LoadMessageHeaders(int pageNumber)
		{
			WebMailMessageCollection dm = new WebMailMessageCollection();
			
			ArrayList allFilesList = new ArrayList();
			string[] foldersList = GetMailBoxFolders(maildirPath);

			if(foldersList != null)
			{
				foreach(string tmpFolder in foldersList)
				{
					DirectoryInfo tmpDirInfo = new DirectoryInfo(tmpFolder);
					allFilesList.AddRange(tmpDirInfo.GetFiles());
				}
			}

			FileInfo[] fileList = (FileInfo[])allFilesList.ToArray(typeof(FileInfo));
			Array.Sort(fileList, new FileDateComparerArch());

			WebmailSettings settings = new WebMailSettingsCreator().CreateWebMailSettings();
			int mailsPerPage = settings.MailsPerPage;
			int nFilesCount = fileList.Length;

			mailsPerPage = 20;

			int startIndex = 0;
			int endIndex = mailsPerPage;

			if(pageNumber*mailsPerPage > nFilesCount)
			{
				if(nFilesCount > mailsPerPage)
					endIndex = nFilesCount%mailsPerPage;
				else
					endIndex = nFilesCount;
			}
			else
			{
				startIndex = nFilesCount - pageNumber*mailsPerPage;
			}

			for (int i = 0; i < endIndex; i++)
			{
				// The bounds check skips indices outside the list; for example, page 0 sets
				// startIndex to the file count and so loads nothing.
				if( (startIndex + i) < nFilesCount && (startIndex + i) >= 0)
					dm.Add(this.LoadMessageArch(fileList[startIndex + i].Name, true));
			}

			// The page is reversed in place through the CollectionBase reference, so dm itself is
			// reordered.
			CollectionBase reversed = dm;
			if (reversed != null)
				Utils.ReverseCollection(ref reversed);

			return dm;
		}

		/// <summary>
		/// These four wrappers only choose the headersOnly flag for the two LoadMessages variants;
		/// the IMAP folder argument is passed along but not read.
		/// </summary>
		public WebMailMessageCollection LoadMessageHeaders(object[] messageIndexSet, MailBee.ImapMail.Folder fld)
		{
			return LoadMessages(messageIndexSet, fld, true);
		}
		public WebMailMessageCollection LoadMessageHeaders(MailBee.ImapMail.Folder fld)
		{
			return LoadMessages(fld, true);
		}

		public WebMailMessageCollection LoadMessages(object[] messageIndexSet, MailBee.ImapMail.Folder fld)
		{
			return LoadMessages(messageIndexSet, fld, false);
		}
		public WebMailMessageCollection LoadMessages(MailBee.ImapMail.Folder fld)
		{
			return LoadMessages(fld, false);
		}

		/// <summary>
		/// Builds the exception the callers throw: the friendly text, a blank line, then the
		/// original message after the label Server response.
		/// </summary>
		protected WebMailWMServerException PrepareFriendlyException(Exception ex, string friendlyMessage)
		{
			string newMessage = string.Format("{0}\r\n\r\nServer response: {1}", friendlyMessage, ex.Message);
			return new WebMailWMServerException(newMessage);
		}

		protected string _response = string.Empty;

		/// <summary>
		/// Splits _response on CRLF and drops a final line that consists of a single dot.
		/// </summary>
		private string[] PrepareResultList()
		{
			ArrayList lines = Utils.Split(_response, "\r\n");
			string s = (string)lines[lines.Count - 1];
			if(string.Compare(s, ".", true, CultureInfo.InvariantCulture) == 0)
				lines.RemoveAt(lines.Count - 1);
			return (string[])lines.ToArray(typeof(string));
		}

		/// <summary>
		/// Returns the full paths of the subdirectories of folder whose names do not start with a
		/// dot, or null when folder does not exist; Search and LoadMessageHeaders check for that
		/// null.
		/// </summary>
		protected string[] GetMailBoxFolders(string folder)
		{
			ArrayList foldersList = new ArrayList();
			new WebMailSettingsCreator().CreateWebMailSettings();
			if(Directory.Exists(folder))
			{
				string[] dirs = Directory.GetDirectories(folder);
				foreach(string dir in dirs)
				{
					string mailBoxname = Path.GetFileName(dir);
					if(mailBoxname.Length > 0 && mailBoxname[0] != '.' && Directory.Exists(dir))
					{
						foldersList.Add(dir);
					}
				}
				return (string[])foldersList.ToArray(typeof(string));
			} 
			else 
			{
				return null;
			}
		}

		/// <summary>
		/// Each file is loaded through FileMessage to read its UID, with one FileMessage reused per
		/// mailbox directory; any failure becomes a WebMailWMServerException with the localized
		/// message-list error.
		/// </summary>
		protected string[] GetUids(string folder) // returns all message UIDs from the mailbox subdirectories of 'folder'
		{
			ArrayList uidsList = new ArrayList();
			try
			{
				string[] foldersList = GetMailBoxFolders(folder);

				FileMessage fm;
				DirectoryInfo inf;
				FileInfo[] files;

				foreach(string userDir in foldersList)
				{
					inf = new DirectoryInfo(userDir );
					fm = new FileMessage(inf.FullName);
					
					files = inf.GetFiles();

					foreach(FileInfo file in files)
					{
						string fileName = file.Name;

						fm.Load(fileName, false);

						uidsList.Add(fm.UID);
					}
				}
			}
			catch(Exception ex)
			{
				throw this.PrepareFriendlyException(ex, this._resMan.GetString("PROC_CANT_GET_MSG_LIST"));
			}
			return (string[])uidsList.ToArray(typeof(string));
		}
        
		/// <summary>
		/// Unlike GetUids, this returns bare file names without parsing any file; failures are
		/// wrapped the same way.
		/// </summary>
		protected string[] GetNames(string folder) // returns all message names from the mailbox subdirectories of 'folder'
		{
			ArrayList uidsList = new ArrayList();
			try
			{
				string[] foldersList = GetMailBoxFolders(folder);

				DirectoryInfo inf;
				FileInfo[] files;
				
				foreach(string userDir in foldersList)
				{
					inf = new DirectoryInfo(userDir);
					
					files = inf.GetFiles();

					foreach(FileInfo file in files)
					{
						uidsList.Add(file.Name);
					}
				}
			}
			catch(Exception ex)
			{
				throw this.PrepareFriendlyException(ex, this._resMan.GetString("PROC_CANT_GET_MSG_LIST"));
			}
			return (string[])uidsList.ToArray(typeof(string));
		}

		/// <summary>
		/// Loads the full message for the given UID; the folder argument is not read.
		/// </summary>
		public WebMailMessage LoadMessage(object index, MailBee.ImapMail.Folder fld)
		{
			return LoadMessageArch(index, false);
		}

		/// <summary>
		/// Maps the UID to a file name with GetMessageFileName in the IN directory, joins it to a
		/// mailbox directory and parses that file. It returns from the first mailbox directory in
		/// the list and returns null when the list is empty.
		/// </summary>
		protected WebMailMessage LoadMessageArch(object index, bool headersOnly)
		{
			MailBee.Mime.MailMessage mm = new MailBee.Mime.MailMessage();
			mm.Parser.ParseHeaderOnly = headersOnly;
			
			string[] foldersList = GetMailBoxFolders(maildirPath);

			foreach(string userDir in foldersList)
			{
				string filename = System.IO.Path.Combine(userDir,
					GetMessageFileName(index.ToString(), "IN"));
		
				mm.LoadMessage(filename);
                    
				WebMailMessage wmm= new WebMailMessage(_account);
                wmm.Init(mm, true, new Folder());
				// StrUid here is the UID that was passed in, not the file path as in
				// GetMessageArch.
				wmm.StrUid = index.ToString();
				if(headersOnly)
				{
					FileInfo finf = new FileInfo(filename);
					wmm.Size = finf.Length;
				}
				return wmm;
			}

			return null;
		}
        
		/// <summary>
		/// Resolves the UID to a file name by loading it through FileMessage in the folderName
		/// directory under the archive root.
		/// </summary>
		public string GetMessageFileName(string uid, string folderName)
		{
			string fullDirPath = this._changePath(folderName);
			
			FileMessage fm = new WebMail.FileMessage(fullDirPath);
			fm.Load(uid, true);
			return fm.FileName;
		}
        
		/// <summary>
		/// Appends fullName to the archive root, inserting a backslash unless the root already ends
		/// in one.
		/// </summary>
		public string _changePath(string fullName)
		{
			string path = maildirPath;
			if (path[path.Length-1].ToString() == @"\")
			{
				path += fullName;
			}
			else
			{
				path = path+@"\"+fullName;
			}
			
			return path;
		}
        
		/// <summary>
		/// _msgNumber and _msgsCount are set while the batch loads and reset to zero in finally, so
		/// non-zero values signal a load in progress. Indices load in order, and a failure on any
		/// one discards the batch and is rethrown wrapped.
		/// </summary>
		protected WebMailMessageCollection LoadMessages(object[] messageIndexSet, MailBee.ImapMail.Folder fld, bool headersOnly)
		{
			_msgNumber = 1;
			_msgsCount = messageIndexSet.Length;
			
			WebMailMessageCollection dm = new WebMailMessageCollection();	
			try
			{
				for(int i = 0; i < messageIndexSet.Length; i++)
				{
					WebMailMessage wmm = LoadMessageArch(messageIndexSet[i], headersOnly);
					dm.Add(wmm);
				}
				return dm;

			}
			catch(Exception ex)
			{
				throw this.PrepareFriendlyException(ex, this._resMan.GetString("PROC_CANT_GET_MSG_LIST"));
			}
			finally
			{
				_msgNumber = 0;
				_msgsCount = 0;
			}

		}

		/// <summary>
		/// Loads every file of every mailbox folder under the root, passing each file name to
		/// LoadMessageArch as the UID.
		/// </summary>
		protected WebMailMessageCollection LoadMessages(MailBee.ImapMail.Folder fld, bool headersOnly)
		{
			WebMailMessageCollection dm = new WebMailMessageCollection();       
			try
			{
				string[] foldersList = GetMailBoxFolders(maildirPath);

				foreach(string userDir in foldersList)
				{
					DirectoryInfo inf = new DirectoryInfo(userDir );

					FileInfo[] files = inf.GetFiles();
			
					for(int i = 0; i < files.Length; i++)
					{
						WebMailMessage wmm = LoadMessageArch(files[i].Name, headersOnly);
						dm.Add(wmm);
					}
				}
				return dm;
			}
			catch(Exception ex)
			{
				throw this.PrepareFriendlyException(ex, this._resMan.GetString("PROC_CANT_GET_MSG_LIST"));
			}
		}

		/// <summary>
		/// Starts the tree with an empty prefix and no special folder claimed yet; param[4] is not
		/// read.
		/// </summary>
		public FolderCollection _addLevelToFolderTree(string[] folders)
		{
			string rootPrefix="";
			bool[] param = new bool[5];
			return this._addLevelToFolderTree(folders, rootPrefix, param);
		}

		/// <summary>
		/// Builds one level of a folder tree from a flat list of delimited full names. A name
		/// belongs to this level when it starts with rootPrefix and has no delimiter after it, and
		/// each kept folder recurses with its name plus the delimiter as the new prefix. Example
		/// with delimiter \: from Inbox, Inbox\Work and Inbox\Work\A, the top level keeps Inbox,
		/// the level with prefix Inbox\ keeps Inbox\Work with short name Work, and so on.
		/// </summary>
		public FolderCollection _addLevelToFolderTree(string[] folders, string rootPrefix, bool[] param)
		{
			bool inbox = param[0];
			bool sent = param[1];
			bool drafts = param[2];
			bool trash = param[3];

			FolderCollection list = new FolderCollection();

			int cnt = folders.Length;
			int rootLen = rootPrefix.Length;
			for (int i = 0; i < cnt; i++)
			{
				// folder handling
				string folder = folders[i];

				if (rootPrefix != folder &&
					folder.Length > rootLen && 
					folder.Substring(0, rootLen) == rootPrefix && 
					folder.IndexOf(this._account.Delimiter, rootLen+1) == -1)
				{
					// this is correct subfolder - add it to collection
					int startPos = (rootLen == 0) ? rootLen : rootLen - 1;
					string shortName = folder.Substring(startPos).Trim(new char[]{this._account.Delimiter[0]});
					string[] arr = shortName.Split(new char[]{this._account.Delimiter[0]});				
					Folder fld = new Folder(this._account.ID, - 1, folder, arr[0]);
					// Only at the top level can a folder keep the Inbox, Sent Items, Drafts or
					// Trash type the Folder constructor gave it, and only the first of each kind
					// does; later duplicates and all nested folders become Custom.
					if (rootLen == 0)
					{

						switch(fld.Type)
						{				
							case FolderType.Inbox:
								if (inbox)
									fld.Type = FolderType.Custom;
								else
									inbox = true;
								break;
							case FolderType.SentItems:
								if (sent)
									fld.Type = FolderType.Custom;
								else
									sent = true;
								break;
							case FolderType.Drafts:
								if (drafts)
									fld.Type = FolderType.Custom;
								else
									drafts = true;
								break;
							case FolderType.Trash:
								if (trash)
									fld.Type = FolderType.Custom;
								else
									trash = true;
								break;
						}
					}
					else
						fld.Type = FolderType.Custom;
					list.Add(fld);
					// The claimed special-folder flags are handed down as a new array, so the
					// recursion cannot change this level's flags.
					FolderCollection subLevel = this._addLevelToFolderTree(folders, folder + this._account.Delimiter, new bool[]{inbox, sent, drafts, trash});
					if (subLevel.Count>0)
					{
						foreach(Folder f in subLevel)
							fld.SubFolders.Add(f);
					}
				}
			}
			return list;
		}


		/// <summary>
		/// Returns the text between the first and last double quote; for example, "a b" in quotes
		/// gives a b.
		/// </summary>
		protected string _trimQuotes(string _string)
		{
			int i = _string.IndexOf('"') + 1;
			int l = _string.LastIndexOf('"') - 1;

			_string = _string.Substring(i, l - i + 1);
			return _string;
		}
	}
}

using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization;

namespace WebMailPro
{
	/// <summary>
	/// A search of the archive as it stands: what is looked for, what was found, and the day the
	/// search has reached (MinValue when it is not running). It is kept in an XML file.
	/// </summary>
	[Serializable]
	public class Search
	{
		[NonSerialized]
		private string _fileName;

		public SearchCriteria criteria = new SearchCriteria();
		/// <summary>The messages found, by their file names.</summary>
		public Dictionary<string, SearchResult> results = new Dictionary<string, SearchResult>();
		public DateTime CurrentDate = DateTime.MinValue;

		/// <summary>The search kept in fileName, or a new one that will be kept there.</summary>
		public static Search Create(string fileName)
		{
			Search search = new Search();
			if (File.Exists(fileName))
			{
				using (FileStream stream = File.OpenRead(fileName))
				{
					search = (Search)new DataContractSerializer(typeof(Search)).ReadObject(stream);
				}
			}
			search._fileName = fileName;
			return search;
		}

		public void Save()
		{
			using (FileStream stream = File.Create(_fileName))
			{
				new DataContractSerializer(typeof(Search)).WriteObject(stream, this);
			}
		}

		public void AddResult(string key, SearchResult result)
		{
			results[key] = result;
		}
	}

	/// <summary>What a search looks for: texts contained in the fields, a domain ("All" or null: every one) and the days.</summary>
	[Serializable]
	public class SearchCriteria
	{
		public bool usesearchcriteria;
		public string text;
		public string subject;
		public string from;
		public string to;
		public string domain;
		public DateTime fromDate = DateTime.Today;
		public DateTime toDate = DateTime.Today;
	}

	/// <summary>A message found; id is the path of its file.</summary>
	[Serializable]
	public class SearchResult
	{
		public string id;
		public bool hasAttachment;
		public string from;
		public string to;
		public DateTime date;
		public int size;
		public string subject;

		public SearchResult(string id, bool hasAttachment, string from, string to, DateTime date, int size, string subject)
		{
			this.id = id;
			this.hasAttachment = hasAttachment;
			this.from = from;
			this.to = to;
			this.date = date;
			this.size = size;
			this.subject = subject;
		}
	}

	/// <summary>Orders message files by the time they were written, oldest first.</summary>
	public class FileDateComparerArch : IComparer
	{
		public int Compare(object x, object y)
		{
			return ((FileInfo)x).LastWriteTime.CompareTo(((FileInfo)y).LastWriteTime);
		}
	}
}

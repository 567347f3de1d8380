/*
 * Parses single calendar content lines into a name, a parameter collection and a value, and offers
 * lookups over a list of parsed lines. Parse splits at the first colon, then at the semicolons
 * before it. The lookup helpers compare names and parameter keys without regard to case and return
 * the first match or null. SplitBySemicolonAndUnescapeEachElement handles multi-part values, where
 * an escaped semicolon must not split.
 */
using System;
using System.Collections.Generic;


namespace Calendar_NET
{
	internal class iCalLine
	{
		public string Name = string.Empty;

		/// <summary>
		/// Built with a case-insensitive comparer; Parse never adds a parameter part that has no
		/// '='.
		/// </summary>
		public WebMail.DublicatedKeyDictionary<string, string> Parameters = new WebMail.DublicatedKeyDictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);
		public string Value = string.Empty;
		/// <summary>
		/// Reads and writes Value through iCalendar's unescape and escape helpers, so Value itself
		/// keeps the escaped form.
		/// </summary>
		public string ValueUnescaped
		{
			get { return iCalendar.UnescapeLine(this.Value); }
			set { this.Value = iCalendar.EscapeLine(value); }
		}
		public iCalLine() { }
		/// <summary>
		/// Returns null when there is no colon or the colon is the first character. For
		/// "ATTENDEE;ROLE=CHAIR;RSVP=TRUE:x", Name is ATTENDEE, Parameters hold ROLE and RSVP, and
		/// Value is UnfoldAndSplit applied to "x".
		/// </summary>
		public static iCalLine Parse(string icalData)
		{
			iCalLine line = null;

			int key_split = icalData.IndexOf(':');
			if (key_split > 0)
			{
				line = new iCalLine();

				string paramspart = icalData.Substring(0, key_split);
				int param_split = paramspart.IndexOf(';');
				if (param_split >= 0)
				{
					line.Name = paramspart.Substring(0, param_split);
					int param_start = param_split + 1;
					// Each pass reads the part up to the next semicolon, or to the end once
					// IndexOf returns -1, which also ends the loop.
					while (param_split >= 0)
					{
						param_split = paramspart.IndexOf(';', param_start);
						int param_end = param_split >= 0 ? param_split : paramspart.Length;

						string part = paramspart.Substring(param_start, param_end - param_start);
						int part_split = part.IndexOf('=');
						if (part_split >= 0)
						{
							line.Parameters.Add(part.Substring(0, part_split), part.Substring(part_split + 1));
						}
						param_start = param_split + 1;
					}
				}
				else
				{
					line.Name = paramspart;
				}
				line.Value = iCalendar.UnfoldAndSplit(icalData.Substring(key_split + 1));
			}

			return line;
		}
		/// <summary>
		/// Returns the first line whose name matches case-insensitively, or null.
		/// </summary>
		public static iCalLine GetICalLineForKey(string key, List<iCalLine> lines)
		{
			iCalLine line = lines.Find(
					delegate(iCalLine icalLine)
					{
						return (string.Compare(icalLine.Name, key, StringComparison.InvariantCultureIgnoreCase) == 0);
					}
				);

			return line;
		}
		/// <summary>
		/// Returns all matching lines in list order, or an empty list when none match.
		/// </summary>
		public static List<iCalLine> GetICalLinesForKey(string key, List<iCalLine> lines)
		{
			return lines.FindAll(
				delegate(iCalLine icalLine)
				{
					return (string.Compare(icalLine.Name, key, StringComparison.InvariantCultureIgnoreCase) == 0);
				});
		}
		public static string GetValueForKey(string key, List<iCalLine> lines)
		{
			iCalLine line = iCalLine.GetICalLineForKey(key, lines);
			if (line != null) return line.Value;
			return null;
		}
		/// <summary>
		/// Only the first parameter with that key counts; returns null when the line or the key is
		/// missing.
		/// </summary>
		public static string GetICalLineParameterValue(string paramName, iCalLine line)
		{
			if (line != null)
			{
				foreach (KeyValuePair<string, string> pair in line.Parameters)
				{
					if (String.Compare(paramName, pair.Key, StringComparison.InvariantCultureIgnoreCase) == 0)
					{
						return pair.Value;
					}
				}
			}
			return null;
		}
		/// <summary>
		/// A line matches when, for every wanted pair, a parameter with the same key lists the
		/// wanted value among its comma-separated values; other parameters on the line are allowed.
		/// An empty wanted set matches the first line with the key name.
		/// </summary>
		public static iCalLine GetICalLineFromArrayByParameters(string key, WebMail.DublicatedKeyDictionary<string, string> parameters, List<iCalLine> ICalLines)
		{
			List<string> TemporaryParameterValues = new List<string>();
			foreach (iCalLine icl in ICalLines)
			{
				if (String.Compare(key, icl.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
				{
					int correctParameters = 0;
					foreach (KeyValuePair<string, string> checkParameter in parameters)
					{
						foreach (KeyValuePair<string, string> parameter in icl.Parameters)
						{
							if (String.Compare(checkParameter.Key, parameter.Key, StringComparison.InvariantCultureIgnoreCase) == 0)
							{
								TemporaryParameterValues = new List<string>(parameter.Value.Split(new char[] { ',' }));
								int ind = TemporaryParameterValues.FindIndex(str => String.Compare(checkParameter.Value, str, StringComparison.InvariantCultureIgnoreCase) == 0);

								if (ind >= 0)
								{
									correctParameters++;
								}
							}
						}
					}
					if (correctParameters == parameters.Count)
					{
						return icl;
					}
				}
			}
			return null;
		}
		public static iCalLine GetICalLineFromArrayByParameter(string key, KeyValuePair<string, string> parameter, List<iCalLine> ICalLines)
		{
			List<string> TemporaryParameterValues = new List<string>();
			foreach (iCalLine icl in ICalLines)
			{
				if (String.Compare(key, icl.Name, StringComparison.InvariantCultureIgnoreCase) == 0)
				{
					int correctParameters = 0;
					foreach (KeyValuePair<string, string> pair in icl.Parameters)
					{
						if (String.Compare(parameter.Key, pair.Key, StringComparison.InvariantCultureIgnoreCase) == 0)
						{
							TemporaryParameterValues = new List<string>(pair.Value.Split(new char[] { ',' }));
							int ind = TemporaryParameterValues.FindIndex(str => String.Compare(parameter.Value, str, StringComparison.InvariantCultureIgnoreCase) == 0);

							if (ind >= 0)
							{
								// Adds the number of listed values, so the check below passes only
								// when the line has exactly one parameter holding exactly one
								// value equal to the wanted one.
								correctParameters += TemporaryParameterValues.Count;
							}
						}
					}
					if ((correctParameters == 1) && (icl.Parameters.Count == 1)) // no any additional parameters , only specified
					{
						return icl;
					}
				}
			}
			return null;
		}

		/// <summary>
		/// An escaped semicolon keeps a part together. For "a\;b;c" the first ';' follows '\', so
		/// start stays 0, "a\;b" is cut at the next ';', and then "c" runs to the end. A trailing
		/// ';' yields a final empty element, and a value with no ';' is returned whole and not
		/// unescaped.
		/// </summary>
		public static string[] SplitBySemicolonAndUnescapeEachElement(string value)
		{
			List<string> result = new List<string>();
			int current = 0;
			int start = -1;
			// First find ';' symbol which is not preceded by '\'
			int semi = value.IndexOf(';', current);
			if (semi >= 0)
			{
				int len = value.Length;
				while (current <= len)
				{
					semi = value.IndexOf(';', current);
					if (semi < 0)
					{
						semi = len;
					}
					else if (semi > 0 && value[semi - 1] == '\\')
					{
						start = (start > -1) ? start : current;
						current = semi + 1;
						continue;
					}
					result.Add(iCalendar.UnescapeLine(value.Substring((start > -1) ? start : current, semi - ((start > -1) ? start : current))));
					current = semi + 1;
					start = -1;
				}
			}
			else
			{
				result.Add(value);
			}

			return result.ToArray();
		}
	}
}

/*
 * One line of the mail server's server.tab: a variable ("name"<TAB>"value"), disabled when the row
 * is commented out with #, or any other line (a comment, a blank line), kept as it was read.
 */
using System.Text.RegularExpressions;

public class XMSettingsRow
{
	private static readonly Regex RowPattern = new Regex("^(#?)\\s*\"([^\"]*)\"\\t+\"(.*)\"$");

	private readonly string _text;

	public bool IsComment { get; set; }
	public string Name { get; set; }
	public string Value { get; set; }

	public XMSettingsRow(bool isComment, string name, string value)
	{
		IsComment = isComment;
		Name = name;
		Value = value;
	}

	/// <summary>A line as it was read.</summary>
	internal XMSettingsRow(string text)
	{
		_text = text;
		Match row = RowPattern.Match(text.Trim());
		if (row.Success)
		{
			IsComment = row.Groups[1].Length > 0;
			Name = row.Groups[2].Value;
			Value = row.Groups[3].Value;
		}
	}

	public override string ToString()
	{
		return _text ?? string.Format("{0}\"{1}\"\t\"{2}\"", IsComment ? "#" : "", Name, Value);
	}
}

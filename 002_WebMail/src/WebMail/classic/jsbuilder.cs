using System.Text;

namespace WebMail.classic
{
	/// <summary>The script a page gathers for its markup, which prints it where it writes the builder.</summary>
	public class jsbuilder
	{
		private readonly StringBuilder _text = new StringBuilder();

		public void AddText(string text)
		{
			_text.AppendLine(text);
		}

		public override string ToString()
		{
			return _text.ToString();
		}
	}
}

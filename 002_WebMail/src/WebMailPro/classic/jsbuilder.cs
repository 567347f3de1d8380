namespace WebMailPro.classic
{
	/// <summary>The script builder of the archive viewer's controls, with script that runs once the page has loaded.</summary>
	public class jsbuilder : WebMail.classic.jsbuilder
	{
		public void AddInitText(string text)
		{
			AddText("window.addEventListener(\"load\", function () {" + text + "\n});");
		}
	}
}

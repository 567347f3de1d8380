using System;
using System.IO;

namespace WebMail
{
	/// <summary>
	/// Sends an attachment that an opened message saved into the session's temp folder
	/// (Utils.GetAttachmentDownloadLink: ?temp_filename=..&amp;filename=..) as a file to save. Only the
	/// session that opened the message has that folder.
	/// </summary>
	public class download_attachment : System.Web.UI.Page
	{
		protected void Page_Load(object sender, EventArgs e)
		{
			string path = Path.Combine(Utils.GetTempFolderName(Session), Path.GetFileName(Request["temp_filename"] ?? string.Empty));
			string filename = (Request["filename"] ?? string.Empty).Replace("\"", "");
			Response.Clear();
			if (Session["account"] == null || !File.Exists(path))
			{
				Response.StatusCode = 404;
			}
			else
			{
				Response.ContentType = MimeKit.MimeTypes.GetMimeType(filename);
				Response.AddHeader("Content-Disposition", "attachment; filename=\"" + filename + "\"");
				Response.WriteFile(path);
			}
			Response.End();
		}
	}
}

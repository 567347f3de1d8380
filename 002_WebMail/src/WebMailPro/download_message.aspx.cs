/*
 * Sends an archived message file back to a signed-in session as an .eml download. The file path
 * comes from the id request value, after its "----" separator. The file is served only when it
 * exists and its full path lies inside the archive folder built from the loaded archive settings;
 * otherwise nothing is written here.
 */
using System;
using System.Globalization;
using System.Web;
using System.Web.SessionState;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.HtmlControls;
using System.IO;
using WebMail;
namespace WebMailPro
{
	/// <summary>
	/// Summary description for download_message.
	/// </summary>
	public class download_message : System.Web.UI.Page
	{
		protected System.Web.UI.HtmlControls.HtmlForm Form1;

		protected void Page_Load(object sender, System.EventArgs e)
		{
            // Without the AUTH session value the user is sent to the login page, and passing true
            // ends the response, so nothing below runs.
            if (Session["AUTH"] == null)
            {
                Response.Redirect("../../Login.aspx", true);
            }
            string id = Request["id"];
            if (!string.IsNullOrEmpty(id))//确认是否存在该变量
            {
                // Only the second part is used, as the path: "7----/data/archive/a.eml" gives
                // "/data/archive/a.eml", and any later parts are ignored.
                string[] idParts = id.Split(new[] {"----"}, StringSplitOptions.None);
                if (idParts.Length > 1)
                {//是要下载该邮件
                    string path = idParts[1];
                    // only a file of the archive folder, where the search finds the messages
                    AdminPanelArchiveSettings archiveSettings = new AdminPanelArchiveSettings();
                    archiveSettings.LoadArchiveSettings();
                    // Trailing slashes are trimmed and exactly one is added back, so the
                    // StartsWith test below matches only paths inside the folder and not a sibling
                    // such as "archive2".
                    string archiveFolder = Path.GetFullPath(Path.Combine(Utils.GetDataFolderPath(), archiveSettings.PathToArchive)).TrimEnd('/') + "/";
                    if (File.Exists(path) && Path.GetFullPath(path).StartsWith(archiveFolder, StringComparison.Ordinal))
                    {
                        var messageBytes = File.ReadAllBytes(path);

                        Response.Clear();
                        Response.ContentType = "application/octet-stream";
                        Response.AddHeader("Accept-Ranges", "bytes");
                        Response.AddHeader("Content-Length",
                                           messageBytes.Length.ToString(CultureInfo.InvariantCulture));
                        // The download keeps the file's base name but always ends in .eml, so
                        // "a.msg" is offered as "a.eml".
                        Response.AddHeader("Content-Disposition",
                                           string.Format("attachment; filename=\"{0}.eml\"",
                                                         Path.GetFileNameWithoutExtension(path)));
                        Response.AddHeader("Content-Transfer-Encoding", "binary");
                        Response.BinaryWrite(messageBytes);
                        Response.Flush();
                        // End stops the page here, so its own markup is not appended after the
                        // message bytes.
                        Response.End();
                    }
                }
            }
		}
	}
}

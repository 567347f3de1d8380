/*
 * Writes the raw bytes of a file from the arch_tmp folder under the data folder to the response,
 * for a signed-in session. The file is named by the filename query value. When that value is
 * missing or no such file exists, nothing is written.
 */
using System;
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
	/// Summary description for get_attachment_binary.
	/// </summary>
	public class get_attachment_binary : System.Web.UI.Page
	{
		protected void Page_Load(object sender, System.EventArgs e)
		{
            if (Session["AUTH"] == null)
            {
                Response.Redirect("../../Login.aspx", true);
            }

			string filename = this.Request.QueryString["filename"];

			if(!String.IsNullOrEmpty(filename))
			{
				// Only the last path segment is kept, so "../x/y.pdf" becomes "y.pdf" and the
				// lookup stays within arch_tmp.
				string name = Path.GetFileName(filename);
			
				string myTempFolder = Path.Combine(Utils.GetDataFolderPath(),"arch_tmp");

			    if (myTempFolder != null)
			    {
			        string newPath = Path.Combine(myTempFolder, name);

			        //用文件流读文件
			        if (File.Exists(newPath))
			        {
			            using (var fs = File.OpenRead(newPath))
			            {
			                // The whole file is buffered in memory before it is written, and no
			                // content type is set here.
			                var fb = new byte[fs.Length];
			                fs.Read(fb, 0, fb.Length);

			                Response.BinaryWrite(fb);
			            }
			        }
			    }
			}
		}

		#region Web 窗体设计器生成的代码
		override protected void OnInit(EventArgs e)
		{
			// CODEGEN: 该调用是 ASP.NET Web 窗体设计器所必需的。
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		///		设计器支持所需的方法 - 不要使用代码编辑器修改
		///		此方法的内容。
		/// </summary>
		private void InitializeComponent()
		{    
		}
		#endregion
	}
}

using System;

namespace WebMail.PDA
{
	public class ErrorScreen :System.Web.UI.Page
	{
		#region Controls
		protected System.Web.UI.WebControls.Label lblError;
		#endregion
		
		protected string defaultSkin = string.Empty;

		protected void Page_Load(object sender, System.EventArgs e)
		{
			this.lblError.Text = this.Session["error_text"] != null ? this.Session["error_text"].ToString() : string.Empty;
		}

		override protected void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    

		}
	}
}

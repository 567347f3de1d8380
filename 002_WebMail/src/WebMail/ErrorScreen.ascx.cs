/*
 * Holds only a protected label field, lblError, and nothing else.
 */
namespace WebMail
{
	public class ErrorScreen  
	{
		#region Controls
		protected System.Web.UI.WebControls.Label lblError;
		#endregion
	}
}

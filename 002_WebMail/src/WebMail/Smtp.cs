using System;
using MailBee;
using MailKit.Net.Smtp;
using MailKit.Security;

namespace WebMail
{
	/// <summary>
	/// Sends a message over the outgoing server of its account.
	/// </summary>
	public class Smtp
	{
		public static void SendMail(Account account, WebMailMessage message)
		{
			SendMail(account, message, null);
		}

		/// <summary>
		/// dataFolder (the reminder sender's) changes nothing: the account names its server. Throws
		/// MailBeeException when the server refuses the message or can't be reached.
		/// </summary>
		public static void SendMail(Account account, WebMailMessage message, string dataFolder)
		{
			try
			{
				using (SmtpClient client = new SmtpClient())
				{
					client.ServerCertificateValidationCallback = (s, c, h, e) => true;
					client.Connect(account.MailOutgoingHost, account.MailOutgoingPort, SecureSocketOptions.Auto);
					if (account.MailOutgoingAuthentication)
					{
						client.Authenticate(
							string.IsNullOrEmpty(account.MailOutgoingLogin) ? account.MailIncomingLogin : account.MailOutgoingLogin,
							string.IsNullOrEmpty(account.MailOutgoingPassword) ? account.MailIncomingPassword : account.MailOutgoingPassword);
					}
					client.Send(message.MailBeeMessage.ToMimeMessage());
					client.Disconnect(true);
				}
			}
			catch (Exception ex)
			{
				throw new MailBeeException(ex.Message, ex);
			}
		}
	}
}

/*
 * Sends one email over SMTP by driving a SmtpServer through a fixed sequence: connect and greet,
 * optionally log in, send the envelope, headers and body, then disconnect. Private steps report
 * failure by letting SendCommand throw, catch it, store the exception in Err and return false.
 * SendMail then closes the connection and returns false, so callers check the result and read Err.
 * The shorter overloads use HTML format and port 25; the shortest also passes empty credentials,
 * which skip login.
 */
using System;

namespace SMTPAuthentication
{
	public class Mailer
	{
		public enum MailFormat
		{
			Html,
			Text
		}

		private Exception _err = null;

		public bool SendMail(string from, string to, string subject, string message, string serverName)
		{
			return SendMail(from,to,subject,message,MailFormat.Html,string.Empty,string.Empty,serverName, 25);
		}

		public bool SendMail(string from, string to, string subject, string message, 
						string AUTH_Name, string AUTH_Password, string serverName)
		{
			return SendMail(from,to,subject,message,MailFormat.Html,AUTH_Name,AUTH_Password,serverName, 25);
		}

		SmtpServer Smtp;

		public bool SendMail(string from, string to, string subject, string message, 
								MailFormat format, string AUTH_Name, string AUTH_Password, 
								string serverName, int port )
		{
			// Each call creates a new SmtpServer in this field, and every private step below works
			// through it.
			Smtp = new SmtpServer();
			if(!Connect(serverName,port)){Smtp.DisConnect();return false;}
			// Login runs only when the combined credential length is above zero, so two empty
			// strings skip it.
			if(AUTH_Name.Length + AUTH_Password.Length > 0)
				if(!AuthLogin(AUTH_Name,AUTH_Password)){Smtp.DisConnect();return false;}
			if(!SendMessage(from,to,subject,message,format)){Smtp.DisConnect();return false;}
			if(!Disconnect())return false;
			return true;
		}

		private bool Connect(string server , int port)
		{

			if(Smtp.Connect(server, port ))
			{
				try
				{
					// The server must greet with a 220 reply before HELO; any other first line
					// becomes an exception stored in _err.
					if(!Smtp.ResponseOK("220")) throw new Exception("Error trying to connect to server " + server);
					SendCommand("helo " + server, "250");
					return true;
				}
				catch(Exception e)
				{
					_err = e;
					return false;
				}
			}
			else
			{
				_err = Smtp.Err;
				return false;
			}
		}

		private bool Disconnect()
		{
			if(Smtp.DisConnect()) return true;
			else
			{
				_err = Smtp.Err;
				return false;
			}
		}

		private bool AuthLogin(string usrName, string password)
		{
			try
			{
				// Three-step LOGIN exchange: each reply must start with the given prefix,
				// otherwise SendCommand throws and the catch records the error.
				SendCommand("auth login","334 VXNlcm5hbWU6" );
				SendCommand(ToBase64(usrName),"334 UGFzc3dvcmQ6");
				SendCommand(ToBase64(password),"235");
				return true;
			}
			catch(Exception e)
			{
				_err = e;
				return false;
			}
		}

		private string ToBase64(string data)
		{
			// ASCIIEncoding turns characters outside ASCII into '?' before the Base64 step.
			System.Text.ASCIIEncoding enc = new System.Text.ASCIIEncoding();
			return System.Convert.ToBase64String(enc.GetBytes(data));
		}

		private string StripLineBreaks(string data)
		{
			// Removing CR and LF keeps each header value on one line, e.g. "a\r\nb" becomes "ab".
			if(data == null) return data;
			return data.Replace("\r", string.Empty).Replace("\n", string.Empty);
		}

		private bool SendMessage(string from , string to , string subject, string message, MailFormat format)
		{

			try
			{
				from = StripLineBreaks(from);
				to = StripLineBreaks(to);
				subject = StripLineBreaks(subject);
				// a body line that starts with a dot gets one more, so that the server ends the data only at the final "."
				message = ("\n" + message).Replace("\n.", "\n..").Substring(1);
				SendCommand("MAIL FROM: " + from ,"250");
				SendCommand("RCPT TO: " + to ,"250");
				SendCommand("DATA" ,"354");
				// Header lines go out through SendData without waiting for replies; the empty line
				// written afterwards separates headers from body.
				Smtp.SendData("From: " + from + "\r\n");
				Smtp.SendData("To: " + to + "\r\n");
				Smtp.SendData("Subject: " + subject + "\r\n");

				if(format == MailFormat.Html)
					Smtp.SendData("Content-Type: text/html; charset=\"ISO-8859-1\" \r\n" );

				Smtp.SendData("\r\n");

				if(format == MailFormat.Html)
					Smtp.SendData(HTMLEncode(message) + "\r\n" );
				else
					Smtp.SendData(message + "\r\n" );

				// A line holding only "." ends the DATA section, and the 250 reply confirms the
				// server accepted the message.
				SendCommand("." , "250");
				return true;
			}
			catch(Exception e)
			{
				_err = e;
				return false;
			}
		}

		private void SendCommand(string command , string OK_Response)
		{
			// Turns SmtpServer's false results into throws of its stored exception, so each step
			// needs only one catch.
			if(!Smtp.SendCommand(command))
				throw Smtp.Err;
			if(!Smtp.ResponseOK(OK_Response))
				throw Smtp.Err;
		}

		public Exception Err
		{
			get{return _err;}
		}

		private string HTMLEncode(string data)
		{
			
			// Only these six lowercase accented letters are replaced; all other characters pass
			// through unchanged.
			System.Text.StringBuilder sb = new System.Text.StringBuilder(data);
			sb.Replace("á","&aacute;");
			sb.Replace("é","&eacute;");
			sb.Replace("í","&iacute;");
			sb.Replace("ó","&oacute;");
			sb.Replace("ú","&uacute;");
			sb.Replace("ñ","&ntilde;");
			return sb.ToString();
		}
	
	}
}

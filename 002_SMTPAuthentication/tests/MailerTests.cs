/*
 * Tests Mailer end to end against a local SMTP server. Each test sends with a fresh random
 * subject, then polls bob's mailbox file until a message with that subject arrives, and checks its
 * text or the error Mailer reports. The tests share one mailbox, so the unique subject is what
 * lets each one find its own message.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using Xunit;

namespace SMTPAuthentication.Tests
{
	// Against the postfix on 127.0.0.1:25 that hosts.sh starts; mail to bob@localhost lands in /var/mail/bob.
	public class MailerTests
	{
		// The mail in bob's mailbox whose subject is the given one, once it has arrived.
		static string Delivered(string subject)
		{
			// Polls up to 150 times with a 200 ms sleep after each miss, so it waits about 30
			// seconds before timing out.
			for (int i = 0; i < 150; i++, Thread.Sleep(200))
			{
				// Splitting on "\nFrom " separates mbox messages, each of which starts with a
				// "From " line; a missing file counts as not yet delivered.
				string mail = File.Exists("/var/mail/bob") ? File.ReadAllText("/var/mail/bob").Split("\nFrom ").FirstOrDefault(m => m.Contains("Subject: " + subject)) : null;
				if (mail != null) return mail;
			}
			throw new TimeoutException(subject + " did not arrive");
		}

		/// <summary>
		/// The "N" format gives 32 hex digits with no hyphens.
		/// </summary>
		static string NewSubject() => Guid.NewGuid().ToString("N");

		[Fact]
		public void WithoutLoginSendsHtmlWithAccentsAsEntities()
		{
			string subject = NewSubject();
			Assert.True(new Mailer().SendMail("alice@localhost", "bob@localhost", subject, "<b>Qué día</b>", "127.0.0.1"));
			string mail = Delivered(subject);
			// Non-ASCII letters in an HTML body are expected to arrive as named entities, for
			// example é becomes &eacute;.
			Assert.Contains("<b>Qu&eacute; d&iacute;a</b>", mail);
			Assert.Contains("Content-Type: text/html; charset=\"ISO-8859-1\"", mail);
		}

		[Fact]
		public void AuthLoginSendsWithTheRightPasswordAndReportsTheRefusalOfAWrongOne()
		{
			string subject = NewSubject();
			Assert.True(new Mailer().SendMail("alice@localhost", "bob@localhost", subject, "logged in", "alice", "secret", "127.0.0.1"));
			Assert.Contains("logged in", Delivered(subject));

			var mailer = new Mailer();
			Assert.False(mailer.SendMail("alice@localhost", "bob@localhost", NewSubject(), "refused", "alice", "wrong", "127.0.0.1"));
			Assert.Contains("535", mailer.Err.Message);
		}

		[Fact]
		public void TextFormatSendsTheBodyAsItIsWithoutContentType()
		{
			string subject = NewSubject();
			Assert.True(new Mailer().SendMail("alice@localhost", "bob@localhost", subject, "Qué <b>día</b>\r\n.\r\n..two dots", Mailer.MailFormat.Text, "alice", "secret", "127.0.0.1", 25));
			string mail = Delivered(subject);
			// The body comes back as given, with CRLF stored as LF, and the lone dot and the
			// leading dots survive the SMTP transfer.
			Assert.Contains("Qué <b>día</b>\n.\n..two dots", mail);
			Assert.DoesNotContain("Content-Type", mail);
		}

		[Fact]
		public void APortWithNoListenerIsAConnectError()
		{
			var mailer = new Mailer();
			Assert.False(mailer.SendMail("alice@localhost", "bob@localhost", NewSubject(), "nowhere", Mailer.MailFormat.Html, "", "", "127.0.0.1", 9));
			// Nothing listens on port 9 here, so Mailer fails before any SMTP exchange.
			Assert.Equal("Connect Error", mailer.Err.Message);
		}
	}
}

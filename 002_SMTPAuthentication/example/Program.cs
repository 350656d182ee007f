// Sends one mail with AUTH LOGIN on port 25:
// dotnet run --project 002_SMTPAuthentication/example -- <from> <to> <subject> <message> <user> <password> <server>
using System;
using SMTPAuthentication;

var mailer = new Mailer();
if (mailer.SendMail(args[0], args[1], args[2], args[3], args[4], args[5], args[6]))
	Console.WriteLine("Sent");
else
	Console.WriteLine("Not sent: " + mailer.Err.Message);

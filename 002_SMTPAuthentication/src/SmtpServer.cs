/*
 * Wraps one TCP connection to an SMTP server, with a line reader and two auto-flushing writers
 * over the same network stream. One writer sends line-terminated commands and the other sends raw
 * data. Each method catches its own exceptions, stores a wrapped one in Err and returns false.
 * Connect must succeed before the other methods are used. The TcpClient is created once in the
 * constructor, so an instance serves one connection.
 */
using System;
using System.IO;
using System.Net.Sockets;
using System.Threading;

namespace SMTPAuthentication
{
	internal class SmtpServer
	{

		private Exception _err = null;
		private TcpClient	TheClient;		
		private NetworkStream TheStream;
		private StreamReader TheReader;
		private StreamWriter TheWriter;
		private StreamWriter DataWriter;


		public SmtpServer()
		{
			TheClient = new TcpClient();
		}

		public bool Connect(string ServerName , int Port)
		{
			try
			{
				TheClient.Connect(ServerName,Port);
				TheStream = TheClient.GetStream();
				TheReader = new StreamReader(TheStream);
				TheWriter = new StreamWriter(TheStream);
				DataWriter = new StreamWriter(TheStream);
				// With AutoFlush, each write reaches the network at once, so a command is sent
				// before ResponseOK starts reading the reply.
				TheWriter.AutoFlush = true;
				DataWriter.AutoFlush = true;
				return true;
			}
			catch(Exception e)
			{ 
				_err = new Exception("Connect Error",e); 
				return false;
			}
		}


		public bool SendCommand(string cmd)
		{
			try
			{
				// WriteLine ends the command with the writer's NewLine string.
				TheWriter.WriteLine(cmd);
				return true;
			}
			catch(Exception e)
			{
				_err = new Exception("Send data error",e);
				return false;
			}
		}


		public bool ResponseOK(string resp)
		{		
			try
			{
				string line = null;
				int tries = 0;
				while(line == null)
				{

					// ReadLine returns null at end of stream; the wait before each read grows as
					// 0, 25, 50, 75 and 100 ms, and the fifth try raises the timeout error.
					Thread.Sleep(25 * tries);

					line = TheReader.ReadLine();

					if(tries++ == 4)
						throw new Exception("Timeout reached waiting server response.");
				}
				// Matching is by prefix, so "250 OK" satisfies an expected "250".
				if(!line.StartsWith(resp))
					throw new Exception("Invalid command response:\n" + line );
				return true;
			}
			catch(Exception e)
			{
				_err =  new Exception(e.Message,e);
				return false;
			}
		}


		public bool SendData(string data)
		{
			try
			{
				DataWriter.Write(data);
				return true;
			}
			catch(Exception e)
			{
				_err = new Exception("Send data error",e);
				return false;
			}
		}

		public bool DisConnect()
		{
			try
			{
				// If any Close throws, the later ones are skipped and the error is stored in _err.
				TheReader.Close();
				TheReader = null;
				TheWriter.Close();
				TheWriter = null;
				DataWriter.Close();
				DataWriter = null;
				TheStream.Close();
				TheStream = null;
				TheClient.Close();
				return true;
			}
			catch(Exception e)
			{
				_err = new Exception("Disconnect Error" , e);
				return false;
			}
		}

		public Exception Err
		{
			get{ return _err; }
		}
	}
}

Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Configuration


''' <summary>
''' Windows service that, on each timer tick, logs on to a POP3 mailbox and reads every message. For
''' each recipient in the configured mail domain it sends the message body as an SMS through the
''' SOAP proxy, deletes the message and mails the sender a result notice. It writes a running
''' transcript of the pass to its event log.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Srvc_Mail2SMS
    Inherits System.ServiceProcess.ServiceBase

    'Service1 overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the designer components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Process entry point used by the service control manager; MTAThread lets the timer's
    ''' thread-pool callbacks and the service share one apartment model.
    ''' </summary>
    <System.MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Srvc_Mail2SMS}

        ' Run blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Service1
        '
        Me.ServiceName = "Service1"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Receives one transcript entry per pass from ConvertMail2SMS; its Source and Log are set in
    ''' the constructor before any pass can run.
    ''' </summary>
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    ''' <summary>
    ''' Drives the polling and also serves as the lock object, so a timer pass and the final pass in
    ''' OnStop never run ConvertMail2SMS at the same time.
    ''' </summary>
    Private Timer1 As New System.Timers.Timer
    ''' <summary>
    ''' One proxy instance is shared by all passes; its Url is overwritten for each recipient from
    ''' Settings.xml before SendSms is called.
    ''' </summary>
    Private Webservices4sendingSMS As New WS_SendSms.sendSms
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' The handler is attached before the timer is enabled, so the first tick already reaches
        ' OnElapsedTime.
        AddHandler Timer1.Elapsed, AddressOf OnElapsedTime

        ' RecursiveOnce is read as whole minutes: a setting of 5 gives 60000 * 5 = 300000 ms
        ' between passes. A result of 0 or less is rejected by the timer.
        Timer1.Interval = 60000 * CType(ConfigurationManager.AppSettings("RecursiveOnce"), Integer)

        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Elapsed fires on a thread-pool thread; if a pass outlasts the interval, the next tick waits
    ''' here for the lock instead of overlapping.
    ''' </summary>
    Private Sub OnElapsedTime(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        SyncLock Timer1
            ConvertMail2SMS(2)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Disabling first stops new ticks; the lock then waits for any running pass before one last
    ''' pass drains the mailbox.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Timer1.Enabled = False
        SyncLock Timer1
            ConvertMail2SMS(2)
        End SyncLock
    End Sub

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        If Not System.Diagnostics.EventLog.SourceExists("Email2SMSSource") Then
            ' Creating an event source needs administrative rights, so this only runs when the
            ' source is not yet registered.
            System.Diagnostics.EventLog.CreateEventSource( _
                "Email2SMSSource", "Email2SMSLog")
        End If

        EventLog1.Source = "Email2SMSSource"
        EventLog1.Log = "Email2SMSLog"
        ' An argument of 1 skips the whole body, so constructing the service does not touch the
        ' mailbox.
        ConvertMail2SMS(1)
    End Sub

    ''' <summary>
    ''' Any IterationCount other than 1 runs a full pass: log on, fetch each message, route each
    ''' in-domain recipient to an SMS, then log off. Every step is appended to one transcript, which
    ''' is written to the event log once at the end.
    ''' </summary>
    Protected Sub ConvertMail2SMS(ByVal IterationCount As Integer)

        If IterationCount <> 1 Then

            Dim retVal As Boolean = False
            Dim FromName As String
            Dim Len As String
            Dim MobileNumber As String
            Dim ToNumber As String
            Dim prefix As String
            Dim transcript As String

            transcript = "Transaction Summary : " & vbCrLf
            transcript = transcript & "Process Initiated " & vbCrLf & " "

            ' The pop3 constructor connects and reads the greeting; a failed connect leaves it
            ' unconnected, so logon below returns False.
            Dim p3 As pop3 = New pop3(ConfigurationManager.AppSettings("POP3_Host"))

            retVal = p3.logon(ConfigurationManager.AppSettings("POP3_UserName"), ConfigurationManager.AppSettings("POP3_Password"))


            If retVal = True Then

                transcript = transcript & "Login successfull " & vbCrLf & " "
                ' The array is sized MessageCount + 1 so indexes 1..MessageCount line up with POP3
                ' message numbers; element 0 stays unused.
                Dim msgs(p3.MessageCount) As pop3.MailMessage

                Dim i As Integer
                transcript = transcript & p3.MessageCount & " messages detected " & vbCrLf & " "

                For i = 1 To p3.MessageCount

                    transcript = transcript & "Screening Message " & i & " " & vbCrLf & " "
                    msgs(i) = New pop3.MailMessage
                    msgs(i).ID = i


                    p3.getMail(msgs(i))

                    ' setHeader stores an empty string when a header is absent, so these checks
                    ' see Nothing only if getMail did not fill the message.
                    If Not msgs(i).To Is Nothing And Not msgs(i).From Is Nothing Then
                        FromName = GetFromName(msgs(i).From.Trim)
                        FromName = FromName.Replace("""", "")
                        transcript = transcript & "From Name " & FromName & " " & vbCrLf & " "
                        ToNumber = msgs(i).To.Trim
                        ' Commas become semicolons so recipient lists using either separator split
                        ' the same way.
                        ToNumber = ToNumber.Replace(",", ";")

                        Dim strTo() As String = ToNumber.Split(";"c)
                        Dim ToNo As Integer = 0
                        Dim str As String
                        For ToNo = 0 To strTo.Length - 1
                            str = strTo(ToNo)
                            ToNumber = getMailFormat(str)
                            transcript = transcript & "To  " & ToNumber & " " & vbCrLf

                            ' Only the domain after the first "@" is compared, exactly and
                            ' case-sensitively, with MailDomain2Process.
                            If ToNumber.Contains("@") AndAlso ToNumber.Split("@"c)(1).Trim = _
                            ConfigurationManager.AppSettings("MailDomain2Process") Then
                                transcript = transcript & "To number contain  " & ConfigurationManager.AppSettings("MailDomain2Process") & " " & vbCrLf & " "
                                MobileNumber = ToNumber.Split("@"c)(0).Trim
                                Len = Strings.Len(MobileNumber)
                                ' The local part is treated as the mobile number. For
                                ' 447700900123, Len is "12" and prefix is "4477", and both are the
                                ' keys ParseXML uses to find a matching Settings.xml element.
                                prefix = Strings.Left(MobileNumber, 4)
                                transcript = transcript & "Mobile length " & Len & " " & vbCrLf & " "
                                transcript = transcript & "Prefix " & prefix & " " & vbCrLf & " "

                                Dim wsFail As Boolean = False

                                Try
                                    ' Typ 2 returns the Website attribute. Any exception here, for
                                    ' example a missing Settings.xml or a prefix that is not
                                    ' numeric, sets wsFail and skips sending to this recipient.
                                    Webservices4sendingSMS.Url = "http://" & ParseXML(Len, prefix, 2) & "/sendsms.asmx"

                                    transcript = transcript & "Web Service triggered " & ParseXML(Len, prefix, 2) & "/sendsms.asmx" & vbCrLf
                                Catch Ex As Exception
                                    wsFail = True
                                    transcript = transcript & "No URL found for " & MobileNumber & _
                                    "(Length : " & Len & ") " & _
                                    "Exception : " & Ex.Message & " " & vbCrLf

                                End Try
                                Try
                                    If wsFail = False Then
                                        ' The mail body becomes the SMS text, and Typ 1 supplies
                                        ' the Locale attribute of the same Settings.xml element.
                                        Webservices4sendingSMS.SendSms(FromName, _
                                                                            ConfigurationManager.AppSettings("DefaultFromNumber"), _
                                                                            MobileNumber, _
                                                                            msgs(i).Body, _
                                                                            ParseXML(Len, prefix, 1))
                                        transcript = transcript & "From : " & msgs(i).From & " To :   " & msgs(i).To & " Subject : " & msgs(i).Subject & " Locale : " & ParseXML(Len, prefix, 1)
                                        transcript = transcript & "Successfully sent message to " & MobileNumber & " " & vbCrLf & " "

                                        ' DELE only marks the message; the POP3 server removes it
                                        ' when QUIT is sent in logoff.
                                        p3.DeleteMessage(msgs(i))
                                        Try
                                            ' The notice goes from the SMTP account to the
                                            ' sender's bare address; a failure here is only logged
                                            ' and does not undo the SMS.
                                            SendMail(ConfigurationManager.AppSettings("SMTP_UserName"), _
                                                    GetMailAddress(msgs(i).From.Trim), _
                                                    "Message sent", _
                                                    "Successfully sent message to " & MobileNumber)
                                        Catch Ex As Exception
                                            transcript = transcript & "Error sending mail notification Exception : " & Ex.Message & " " & vbCrLf
                                        End Try
                                        p3.DeleteMessage(msgs(i))
                                    End If
                                Catch Ex As Exception
                                    transcript = transcript & " Error sending Message- " & Ex.Message & " " & vbCrLf & " "
                                    SendMail(ConfigurationManager.AppSettings("SMTP_UserName"), GetMailAddress(msgs(i).From.Trim), _
                                                        "Message sending failed", _
                                                        " Error sending Message- " & Ex.Message)
                                End Try
                            Else

                                ' This recipient is only logged. The message stays in the mailbox
                                ' unless another of its recipients was sent.
                                transcript = transcript & "To number doesnt contain  " & ConfigurationManager.AppSettings("MailDomain2Process") & " " & vbCrLf & " "

                            End If
                        Next
                    End If
                Next


            Else
                transcript = transcript & "Login Failed. Please check the server name,username,password and Incoming port. " & vbCrLf

            End If

            ' logoff sends QUIT when connected, which commits the deletions, and closes the socket
            ' in every case.
            p3.logoff()
            Me.EventLog1.WriteEntry(transcript & "Process completed")


        End If

    End Sub

    ''' <summary>
    ''' If "&gt;" appears after the first character, the method returns the text between the first
    ''' "&lt;" and the next "&gt;". Otherwise it returns the string unchanged.
    ''' </summary>
    Private Function getMailFormat(ByVal str As String) As String

        If str.IndexOf(">") > 0 Then
            Return Strings.Left(str.Split("<"c)(1), _
            str.Split("<"c)(1).IndexOf(">"))
        Else
            Return str
        End If

    End Function

    Public Function GetFromName(ByVal FromAddress As String) As String

        If FromAddress.Contains("<") Then
            Return FromAddress.Substring(0, FromAddress.IndexOf("<"))
        Else
            Return FromAddress
        End If

    End Function

    Public Function GetMailAddress(ByVal FromAddress As String) As String

        If FromAddress.Contains("<") Then
            FromAddress = FromAddress.Replace(FromAddress.Substring(0, FromAddress.IndexOf("<")), "")
            Return FromAddress.Replace(">", "").Replace("<", "")
        Else
            Return FromAddress
        End If

    End Function

    ''' <summary>
    ''' Builds a high-priority, UTF-8, HTML-flagged message and sends it with the SMTP host and
    ''' credentials from app settings. Both the message and the client are disposed only after a
    ''' successful Send.
    ''' </summary>
    Public Sub SendMail(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strMessage As String)

        Dim message As New System.Net.Mail.MailMessage( _
        New MailAddress(strFrom.Trim), _
        New MailAddress(strTo))

        message.BodyEncoding = System.Text.Encoding.UTF8
        message.Subject = strSubject.Trim
        message.Body = strMessage.Trim & vbCrLf
        message.Priority = System.Net.Mail.MailPriority.High
        message.IsBodyHtml = True
        ' The polite thing is to dispose the message
        'If you can't i.e. it will be used more than once, then don't.

        Dim smtpClient As SmtpClient = New SmtpClient(ConfigurationManager.AppSettings("SMTP_Host"))
        smtpClient.Credentials = New System.Net.NetworkCredential(ConfigurationManager.AppSettings("SMTP_UserName"), ConfigurationManager.AppSettings("SMTP_Password"))
        ' The port setting is a string converted implicitly to Integer; a non-numeric value throws
        ' here.
        smtpClient.Port = ConfigurationManager.AppSettings("SMTP_MailOutgoingPort")
        smtpClient.Send(message)
        message.Dispose()
        smtpClient.Dispose()

    End Sub

    ''' <summary>
    ''' Reloads Settings.xml, relative to the process's current directory, on every call and checks
    ''' every element. The last element whose MobileLength and Prefix attributes equal len and tono
    ''' wins. Typ 1 returns its Locale, any other Typ returns its Website, and Nothing is returned
    ''' when no element matches.
    ''' </summary>
    Private Function ParseXML(ByVal len As Integer, ByVal tono As String, ByVal Typ As Integer) As String

        Dim Country As String = Nothing
        Dim website As String = Nothing
        Dim doc As New System.Xml.XmlDocument
        ' With no resolver, external DTDs and entities referenced by the file are not fetched.
        doc.XmlResolver = Nothing
        doc.Load("Settings.xml")
        Dim xnr As Xml.XmlNodeReader = New Xml.XmlNodeReader(doc)

        Do While (xnr.Read())
            Select Case xnr.NodeType

                Case Xml.XmlNodeType.Element
                    ' And evaluates both sides, so tono is converted to Integer for every element;
                    ' a non-numeric tono throws here.
                    If len = (CType(xnr.GetAttribute("MobileLength"), Integer)) And _
                        CType(tono, Integer) = CType(xnr.GetAttribute("Prefix"), Integer) Then
                        Country = xnr.GetAttribute("Locale")
                        website = xnr.GetAttribute("Website")
                    End If
                Case Xml.XmlNodeType.Comment
                    ' These branches only echo the document to the console and do not affect the
                    ' returned value.
                    Console.WriteLine("<!--" + xnr.Value + "-->")
                Case Xml.XmlNodeType.Text
                    Console.WriteLine(xnr.Value)
                Case Xml.XmlNodeType.XmlDeclaration
                    Console.WriteLine("<?" + xnr.Name + " " + xnr.Value + "?>")
                Case Xml.XmlNodeType.EndElement
                    Console.WriteLine("</" + xnr.Name + ">")
            End Select
        Loop

        If Typ = 1 Then
            Return Country
        Else
            Return website
        End If
    End Function

    ''' <summary>
    ''' Minimal POP3 client over a raw TcpClient. The constructor connects and checks the greeting,
    ''' logon sends USER and PASS, and the other methods each send one command through SendCmd.
    ''' logoff sends QUIT and closes the connection. Replies are judged only by a leading "+OK".
    ''' </summary>
    Public Class pop3

        ''' <summary>
        ''' Adds the POP3 message number (ID) and size; -1 means the value has not been set.
        ''' </summary>
        Public Class MailMessage
            Inherits System.Web.Mail.MailMessage
            'adds ID,Size

            Private _ID As Integer = -1
            Private _Size As Integer = -1
            Public Property ID() As Integer
                Get
                    Return _ID
                End Get
                Set(ByVal value As Integer)
                    _ID = value
                End Set
            End Property
            Public Property Size() As Integer
                Get
                    Return _Size
                End Get
                Set(ByVal value As Integer)
                    _Size = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' -1 means not fetched yet; the first read issues STAT, and the value is then cached for
        ''' the rest of the session.
        ''' </summary>
        Private _MessageCount As Integer = -1
        Public ReadOnly Property MessageCount() As Integer
            Get
                If _MessageCount = -1 Then GetStats()
                Return _MessageCount
            End Get


        End Property

        Private _MailBoxSize As Integer = -1

        Public ReadOnly Property MailBoxSize() As Integer
            Get
                If _MailBoxSize = -1 Then GetStats()
                Return _MailBoxSize
            End Get

        End Property

        ''' <summary>
        ''' A STAT reply of "+OK 3 4096" gives a message count of 3 and a mailbox size of 4096
        ''' octets.
        ''' </summary>
        Private Sub GetStats()

            Dim ser As String = SendCmd("stat")
            Dim dat() As String = ser.Split(" ")

            _MessageCount = dat(1)
            _MailBoxSize = dat(2)

        End Sub


        Private s As Net.Sockets.NetworkStream
        Private t As Net.Sockets.TcpClient
        Private Cnct As Boolean '=t.Connected

        ''' <summary>
        ''' Reads until no more bytes are waiting after a 250 ms pause, so a multi-line reply
        ''' arriving in several chunks is joined into one string.
        ''' </summary>
        Private Function getData() As String

            Dim chr(t.ReceiveBufferSize) As Byte
            Dim data As String = ""

            Do
                data = data & System.Text.Encoding.ASCII.GetString(chr, 0, s.Read(chr, 0, chr.Length))
                Array.Clear(chr, 0, chr.Length)

                System.Threading.Thread.Sleep(250)


            Loop While s.DataAvailable
            Return data

        End Function

        Public Function getHeader(ByRef m As MailMessage) As Boolean
            ' TOP with 0 lines asks the server for the headers only.
            Dim ser As String = SendCmd("top " & m.ID.ToString & " 0")
            If ser.Substring(0, 3) = "+OK" Then
                setHeader(m, ser)
                Return True
            Else
                Return False
            End If

        End Function

        Public Function getMail(ByRef m As MailMessage) As Boolean

            Dim ser As String = SendCmd("retr " & m.ID.ToString)
            If ser.Substring(0, 3) = "+OK" Then

                ' The first blank line separates headers from body; the status line stays at the
                ' start of the header text. If there is no blank line, idx is 0, the header text
                ' is empty and the body starts at the fifth character.
                Dim idx As Integer = ser.IndexOf(vbCrLf & vbCrLf)
                If idx < 0 Then idx = 0

                setHeader(m, ser.Substring(0, idx))
                m.Body = ser.Substring(idx + 4)

                Return True
            Else
                Return False
            End If

        End Function

        Private Sub setHeader(ByRef m As MailMessage, ByVal h As String)

            ' Each header must follow a newline, and its value runs to the next newline, so it
            ' keeps the leading space and a trailing carriage return. That is why callers Trim. A
            ' missing header yields an empty string, and folded continuation lines are not
            ' captured.
            m.To = System.Text.RegularExpressions.Regex.Match(h, "\n" & "To:(?<to>[^\n]+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups("to").Value
            m.From = System.Text.RegularExpressions.Regex.Match(h, "\n" & "From:(?<from>[^\n]+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups("from").Value
            m.Cc = System.Text.RegularExpressions.Regex.Match(h, "\n" & "CC:(?<cc>[^\n]+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups("cc").Value
            m.Subject = System.Text.RegularExpressions.Regex.Match(h, "\n" & "Subject:(?<subject>[^\n]+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups("subject").Value

            ' Existing headers are replaced by exactly these three, each empty when absent from
            ' the message.
            m.Headers.Clear()
            m.Headers.Add("Reply-To", System.Text.RegularExpressions.Regex.Match(h, "\n" & "Reply-To:(?<ReplyTo>[^\n]+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups("ReplyTo").Value)
            m.Headers.Add("Message-ID", System.Text.RegularExpressions.Regex.Match(h, "\n" & "Message-ID:(?<MessageID>[^\n]+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups("MessageID").Value)
            m.Headers.Add("Date", System.Text.RegularExpressions.Regex.Match(h, "\n" & "Date:(?<Date>[^\n]+)\n", System.Text.RegularExpressions.RegexOptions.IgnoreCase).Groups("Date").Value)

        End Sub

        ''' <summary>
        ''' A LIST reply of "+OK 2 512" sets Size to 512. Any other reply resets ID to -1 and Size
        ''' to 0.
        ''' </summary>
        Public Function getSize(ByVal m As MailMessage) As Boolean

            Dim ser As String = SendCmd("list " & m.ID.ToString)
            Dim dat() As String = ser.Split(" ")
            If dat(0) = "+OK" Then
                m.Size = dat(2)
                Return True
            Else
                m.ID = -1
                m.Size = 0
                Return False
            End If

        End Function
        ''' <summary>
        ''' The server's reply to DELE is not checked.
        ''' </summary>
        Public Function DeleteMessage(ByVal m As MailMessage) As Boolean
            SendCmd("DELE " & m.ID.ToString)
        End Function


        Public Sub New(ByVal Server As String)


            t = New Net.Sockets.TcpClient

            Cnct = False

            Try
                ' The port comes from POP3_MailIncomingPort; a connection is counted only if the
                ' greeting starts with "+OK".
                t.Connect(Server, ConfigurationManager.AppSettings("POP3_MailIncomingPort"))
                s = t.GetStream()

                If getData().Substring(0, 3) = "+OK" Then Cnct = True
            Catch
                'do nothing here
            End Try

        End Sub

        ''' <summary>
        ''' PASS is sent only after USER is accepted, and both must answer "+OK" for logon to return
        ''' True.
        ''' </summary>
        Public Function logon(ByVal User As String, ByVal passwd As String) As Boolean
            Dim OK As Boolean = False
            Dim ser As String
            If Cnct = True Then
                ser = SendCmd("user " & User)
                If ser.Substring(0, 3) = "+OK" Then
                    ser = SendCmd("pass " & passwd)
                    If ser.Substring(0, 3) = "+OK" Then OK = True
                End If
            End If

            Return OK
        End Function

        ''' <summary>
        ''' Returns the QUIT reply when connected, otherwise Nothing; Finally closes the TcpClient
        ''' either way.
        ''' </summary>
        Public Function logoff() As String
            Try
                If Cnct Then
                    Return SendCmd("QUIT")
                End If
            Finally
                t.Close()
            End Try
        End Function

        ''' <summary>
        ''' Appends CRLF, writes the command as ASCII and returns whatever getData gathers as the
        ''' reply.
        ''' </summary>
        Private Function SendCmd(ByVal Cmd As String) As String

            Dim snd() As Byte = System.Text.Encoding.ASCII.GetBytes(Cmd & vbCrLf)
            s.Write(snd, 0, snd.Length)
            Return getData()


        End Function



    End Class

End Class

' A console utility that fetches the machine's external IP address from a web service, e-mails it
' through a configured SMTP server, and then re-checks on a timer, mailing again whenever the
' address changes. Main loads or creates the XML settings, asks for the mail password, then calls
' Start, which takes the check interval, runs a first GetIP, and starts the shared timer. Each
' timer tick runs GetIP then CompareIP, which share ReceivedIP, OldIP and Checked. Every step
' appends a timestamped line to a log file.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Net
Imports Microsoft.VisualBasic
Imports System.Threading
Imports System.Timers
Imports System.Web
Imports System.Web.Mail
Imports System.Web.HttpUtility

Public Module Module1

    ''' <summary>
    ''' Raw response body from the latest successful fetch; a failed fetch leaves the previous value
    ''' in place.
    ''' </summary>
    Private ReceivedIP As String
    ''' <summary>
    ''' Address last reported by mail, which CompareIP tests ReceivedIP against.
    ''' </summary>
    Private OldIP As String
    ''' <summary>
    ''' False until the first successful fetch, which sets OldIP and sends the first mail.
    ''' </summary>
    Private Checked As Boolean = False
    ''' <summary>
    ''' Read once at startup and kept only in memory; it is never written to the XML file.
    ''' </summary>
    Private Password As String
    ''' <summary>
    ''' Held in milliseconds after Start multiplies the minutes the user typed.
    ''' </summary>
    Private Interval As Integer

    ''' <summary>
    ''' XmlSerializer writes each public field as a child element and reads it back by the same
    ''' name.
    ''' </summary>
    Public Class Config
        Public Eaddress As String
        Public SMTPserver As String
        Public Username As String
        Public Portnum As String
    End Class

    ''' <summary>
    ''' LoadXML replaces this instance wholesale with the deserialized object.
    ''' </summary>
    Private Config1 As New Config

    Public Class ConsoleProp
        Public Const STD_OUTPUT_HANDLE = -11

        Declare Sub SetConsoleTitle Lib "kernel32" Alias "SetConsoleTitle" (ByVal lpTitleStr As String)
        Declare Function SetConsoleTextAttribute Lib "kernel32" (ByVal hConsoleOutput As IntPtr, ByVal wAttributes As Int32) As Int32
        Declare Function GetStdHandle Lib "kernel32" (ByVal nStdHandle As Int32) As IntPtr
    End Class

    ''' <summary>
    ''' Start must run only once, since each call attaches another Elapsed handler.
    ''' </summary>
    Public Class Ticker
        Public Shared aTimer As New System.Timers.Timer()

        Public Shared Sub Start()
            AddHandler aTimer.Elapsed, AddressOf OnTimedEvent
            aTimer.Enabled = True
        End Sub

        ''' <summary>
        ''' Elapsed fires on a thread-pool thread, not the main thread.
        ''' </summary>
        Private Shared Sub OnTimedEvent(ByVal source As Object, ByVal e As ElapsedEventArgs)
            ' A check that outlasts the interval makes the next tick wait for it.
            SyncLock aTimer
                ' GetIP must run first because CompareIP reads the ReceivedIP it stores.
                GetIP()
                CompareIP()
                Console.WriteLine("Waiting " & Interval / 60000 & " minute(s) until next check.")
            End SyncLock
        End Sub
    End Class

    Private Ticker1 As New Ticker

    Public Sub CheckXML()
        If File.Exists("dip-n_config.xml") Then
            Log("dip-n_config.xml found")
            LoadXML()
        Else
            Log("dip-n_config.xml not found")
            Console.WriteLine("dip-n_config.xml is missing!")
            Console.WriteLine()
            NewXML()
        End If
    End Sub
    ''' <summary>
    ''' Any read or parse failure falls through to NewXML, which overwrites the file and ends the
    ''' program.
    ''' </summary>
    Public Sub LoadXML()
        Dim myFileStream As FileStream = Nothing
        Try
            Dim mySerializer As New XmlSerializer(GetType(Config))
            myFileStream = New FileStream("dip-n_config.xml", FileMode.Open)
            Config1 = mySerializer.Deserialize(myFileStream)
            myFileStream.Close()
            Console.WriteLine("Saved settings successfully loaded.")
            Console.WriteLine()
            Log("dip-n_config.xml read and settings loaded successfully")
        Catch ex As Exception
            ' The stream is closed here so that NewXML can reopen the same file for writing.
            If myFileStream IsNot Nothing Then myFileStream.Close()
            Console.WriteLine("Error: Cannot read dip-n_config.xml at this time.")
            Console.WriteLine(ex.Message)
            Console.WriteLine()
            Log("error reading dip-n_config.xml and loading settings")
            Console.WriteLine("dip-n_config.xml has been corrupted.")
            NewXML()
        End Try
    End Sub
    ''' <summary>
    ''' NewXML never returns to its caller, because End terminates the process after the file is
    ''' saved.
    ''' </summary>
    Public Sub NewXML()
        Console.Write("SMTP Server: ")
        Config1.SMTPserver = Console.ReadLine
        Console.Write("Port Number (usually 25): ")
        Config1.Portnum = Console.ReadLine
        Console.Write("E-mail Address: ")
        Config1.Eaddress = Console.ReadLine
        Console.Write("Username: ")
        Config1.Username = Console.ReadLine
        Console.WriteLine()
        Dim myWriter As New StreamWriter("dip-n_config.xml")
        Dim mySerializer As New XmlSerializer(GetType(Config))
        mySerializer.Serialize(myWriter, Config1)
        myWriter.Close()

        Log("new dip-n_config.xml created")
        Console.WriteLine("A new dip-n_config.xml file has been made.  dip-n must restart to apply changes.")
        Console.Write("PRESS ENTER TO CLOSE")
        Console.Read()
        End
    End Sub

    ''' <summary>
    ''' File number 1 is shared with LogLine. WriteLine from the VisualBasic file functions writes
    ''' the text wrapped in quotes.
    ''' </summary>
    Public Sub Log(ByVal Input As String)
        FileOpen(1, "dip-n_log.txt", OpenMode.Append) : WriteLine(1, "<" & Date.Now & ">" & " " & Input) : FileClose(1)
    End Sub
    ''' <summary>
    ''' The blank line separates runs. It is skipped when no log exists yet, so a new log does not
    ''' start with an empty line.
    ''' </summary>
    Public Sub LogLine()
        If File.Exists("dip-n_log.txt") Then
            FileOpen(1, "dip-n_log.txt", OpenMode.Append) : WriteLine(1) : FileClose(1)
        End If
    End Sub

    ''' <summary>
    ''' The whole response body is taken as the address without trimming, so any extra text the
    ''' service returns becomes part of the compared and mailed value.
    ''' </summary>
    Public Sub GetIP()
        Dim wc As WebClient
        wc = New WebClient()
        Dim sr As StreamReader

        Try
            sr = New StreamReader(wc.OpenRead("http://www.whatismyip.org/"))
            ReceivedIP = sr.ReadToEnd
            sr.Close()

            If Checked = False Then
                OldIP = ReceivedIP
                Checked = True
                Log("IP address detected first as " & ReceivedIP)
                Console.WriteLine("Your IP address is " & ReceivedIP)
                SendMail()
            Else
                Log("IP address detected")
            End If
        Catch ex As Exception
            Console.WriteLine("Error: Cannot detect external IP at this time.")
            Console.WriteLine(ex.Message)
            Log("error detecting IP address")
        End Try

    End Sub
    ''' <summary>
    ''' Equality is a plain string comparison. If a fetch fails, ReceivedIP keeps its old value and
    ''' this reports no change.
    ''' </summary>
    Public Sub CompareIP()
        If ReceivedIP = OldIP Then
            Console.Write("IP address has been checked.  ")
            Log("IP address checked")
        Else
            Console.WriteLine()
            Console.WriteLine("IP address has changed to " & ReceivedIP)
            Log("IP address changed to " & ReceivedIP)
            ' OldIP is updated before sending, so a failed send is not retried on later ticks.
            OldIP = ReceivedIP

            SendMail()
        End If
    End Sub
    ''' <summary>
    ''' The same configured address is used as both sender and recipient. The extra fields pass the
    ''' port, username and password to the CDO-based mailer.
    ''' </summary>
    Public Sub SendMail()
        Dim myMail As New System.Web.Mail.MailMessage
        myMail.To = Config1.Eaddress
        myMail.From = Chr(34) & "dip-n v0.2" & Chr(34) & " <" & Config1.Eaddress & ">"
        myMail.Body = "External IP: " & ReceivedIP & "<br>Thank you for using dip-n v0.2 Copyright 2005 Sam Porter"
        myMail.Subject = "Your IP as of " & Date.Now
        myMail.BodyFormat = MailFormat.Html
        myMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "2")
        myMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpserverport", Config1.Portnum)
        myMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", Config1.Username)
        myMail.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", Password)
        Try
            SmtpMail.SmtpServer = Config1.SMTPserver
            SmtpMail.Send(myMail)
            Console.WriteLine("E-mail has been sent to " & Config1.Eaddress)
            Log("email sent to " & Config1.Eaddress)
        Catch ex As Exception
            Console.WriteLine()
            Console.WriteLine("Error: Cannot send e-mail at this time.")
            Console.WriteLine(ex.InnerException)
            Log("error sending email to " & Config1.Eaddress)
        End Try
    End Sub
    ''' <summary>
    ''' Bad input restarts the prompt through recursion. This covers non-numeric text, zero or
    ''' negative values (the timer rejects an interval of zero or less), and overflow: 40000 minutes
    ''' times 60000 gives 2,400,000,000, which exceeds the Integer range.
    ''' </summary>
    Public Sub Start()
        Try
            Console.WriteLine("Please enter the minute interval between IP checks.")
            Console.Write("Interval: ")
            Interval = CInt(Console.ReadLine)
            Console.WriteLine()
            Interval = Interval * 60000
            Ticker.aTimer.AutoReset = True
            Ticker.aTimer.Interval = Interval
            ' The first GetIP sets OldIP itself, so no CompareIP is needed before the timer
            ' starts.
            GetIP()
            Console.WriteLine("Waiting " & Interval / 60000 & " minute(s) until next check.")
            Ticker.Start()
        Catch ex As Exception
            Console.WriteLine()
            Console.WriteLine("Invalid interval entered.")
            Start()
        End Try
    End Sub
    Sub Main()
        ConsoleProp.SetConsoleTitle("dip-n v0.2")
        Console.WriteLine("dip-n v0.2 Copyright 2005 Sam Porter")
        Console.WriteLine()

        LogLine()
        Log("dip-n v0.2 loaded successfully")
        CheckXML()
        ' This line is only reached after a successful load, because NewXML ends the process.
        Console.WriteLine("Please enter the password for " & Config1.Eaddress)
        Console.Write("Password: ")
        ' Attribute 0 draws text black on black so the typed password stays invisible, and 7
        ' restores light grey on black.
        ConsoleProp.SetConsoleTextAttribute(ConsoleProp.GetStdHandle(ConsoleProp.STD_OUTPUT_HANDLE), 0)
        Password = Console.ReadLine
        Console.WriteLine()
        ConsoleProp.SetConsoleTextAttribute(ConsoleProp.GetStdHandle(ConsoleProp.STD_OUTPUT_HANDLE), 7)

        Start()
        ' The loop keeps Main from returning. Timer callbacks run on background pool threads that
        ' do not keep the process alive.
        Do While(1 = 1)

        Loop
    End Sub

End Module

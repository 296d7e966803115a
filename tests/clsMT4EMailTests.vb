' The tests share the daily log file, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class clsMT4EMailTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own freshly started
    ''' server, read back through Server.Configuration.Port and stopped in Dispose.
    ''' </summary>
    Private Server As netDumbster.smtp.SimpleSmtpServer = netDumbster.smtp.SimpleSmtpServer.Start()

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

    ' Reads the daily log the way WriteToEventLog builds its path.
    Private Shared Function LogText() As String
        ' The file name carries today's date, so a test running across midnight would look in a
        ' new file; a missing file gives an empty string so that Contains checks fail instead of
        ' throwing.
        Dim logFile As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & _
                                "\MT4-Email\MT4-Email." & Format(Now, "yyyyMMdd") & ".tsv"
        Return If(IO.File.Exists(logFile), IO.File.ReadAllText(logFile), "")
    End Function

    ' Waits up to ten seconds for what SendMail's worker thread does.
    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        ' Polls every 100 ms and returns at the deadline even if the condition never held, leaving
        ' the following Assert to report the failure.
        Dim Deadline As Date = Now.AddSeconds(10)
        Do Until Condition() OrElse Now > Deadline
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    ' Takes one message over SMTP and returns its data. netDumbster drops messages with attachments
    ' under Mono, so those are sent here.
    Private Shared Function ReceiveOne(ByVal Listener As Net.Sockets.TcpListener) As String
        ' A minimal SMTP exchange: 220 on connect, 354 after DATA, 250 for every other command and
        ' for the end of data, and 221 on QUIT, which ends the loop.
        Using Client As Net.Sockets.TcpClient = Listener.AcceptTcpClient(), Reader As New IO.StreamReader(Client.GetStream()), _
              Writer As New IO.StreamWriter(Client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim Data As New Text.StringBuilder, Line As String, InData As Boolean = False
            Writer.WriteLine("220 ready")
            Do
                Line = Reader.ReadLine()
                If InData Then
                    ' A line holding only "." closes the data and is not stored.
                    InData = (Line <> ".")
                    If InData Then Data.AppendLine(Line) Else Writer.WriteLine("250 OK")
                ElseIf Line.StartsWith("DATA") Then
                    InData = True : Writer.WriteLine("354 go on")
                Else
                    Writer.WriteLine(If(Line.StartsWith("QUIT"), "221 bye", "250 OK"))
                End If
            Loop Until Line.StartsWith("QUIT")
            Return Data.ToString()
        End Using
    End Function

    Private Function Message(ByVal Subject As String) As clsMT4EMail.EmailDef
        ' The GUID makes each subject unique, so checks on the shared log match only this test's
        ' entries.
        Return New clsMT4EMail.EmailDef With {.SMTPServer = "127.0.0.1", .SMTPPort = Server.Configuration.Port, _
            .EmailFromAddress = "me@example.test", .EmailToAddress = "ann@example.test", _
            .Subject = Subject & " " & Guid.NewGuid().ToString(), .Body = "Hello"}
    End Function

    <Fact>
    Public Sub WindowSendsWhatItsBoxesHold()
        Using Window As New Form1
            Window.Show()
            Dim Values() As String = {"127.0.0.1", CStr(Server.Configuration.Port), "", "", "0", "me@example.test", "Me", _
                                      "ann@example.test", "Ann", "", "", "Window test", "Hello", "0", "", "0"}
            ' OfType keeps the order in which Form1_Load added the controls, so Boxes(i) lines up
            ' with Values(i).
            Dim Boxes() As TextBox = Window.Controls.OfType(Of TextBox)().ToArray()
            Assert.Equal(Values.Length, Boxes.Length)
            For i As Integer = 0 To Values.Length - 1
                Boxes(i).Text = Values(i)
            Next
            Window.Controls.OfType(Of Button)().Single().PerformClick()
            WaitFor(Function() Server.ReceivedEmailCount = 1)
            Assert.Equal("Window test", Server.ReceivedEmail.Single().Subject)
            ' The title ending in " 1" shows that SendMail returned 1.
            Assert.EndsWith(" 1", Window.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendMailReturns1AndLogsTheFailureWhenNoServerAnswers()
        ' With nothing listening, SendMail still returns 1, and the failure shows up only later in
        ' the log.
        Server.Stop()
        Dim Mail As clsMT4EMail.EmailDef = Message("Absent")
        Assert.Equal(1, New clsMT4EMail().SendMail("127.0.0.1", Mail.SMTPPort, "", "", 0, "me@example.test", "", "ann@example.test", _
                                                   "", "", "", Mail.Subject, "Hello", 0, "", 0))
        Dim Expected As String = "Message with subject '" & Mail.Subject & "' failed with the following error"
        WaitFor(Function() LogText().Contains(Expected))
        Assert.Contains(Expected, LogText())
    End Sub

    <Fact>
    Public Sub SendMail2SendsAFullMessage()
        Dim Mail As clsMT4EMail.EmailDef = Message("Full")
        ' Only the first address of a semicolon list takes EmailToName, as the To header checked
        ' below shows.
        Mail.EmailToAddress = "ann@example.test;bob@example.test"
        Mail.EmailToName = "Ann"
        Mail.CCRecipient = "carl@example.test"
        Mail.BCCRecipient = "dora@example.test"
        Mail.IsHTMLMessage = True
        Mail.Body = "<b>Hello</b>"
        Assert.Equal(1, clsMT4EMail.SendMail2(Mail))
        Dim Got As netDumbster.smtp.SmtpMessage = Server.ReceivedEmail.Single()
        ' BCC goes only to the SMTP envelope, so "dora" must not appear anywhere in the message
        ' data.
        Assert.Equal({"dora@example.test"}, Got.BccAddresses.Select(Function(a) a.Address))
        Assert.Equal("""Ann"" <ann@example.test>, bob@example.test", Got.Headers("To"))
        Assert.Equal("carl@example.test", Got.Headers("Cc"))
        Assert.DoesNotContain("dora", Got.Data)
        Assert.Contains("content-type: text/html", Got.Data.ToLower())
        Assert.Contains("<b>Hello</b>", Got.Data)
        ' SendMail2 writes its success entry before returning, so no WaitFor is needed here.
        Assert.Contains("Message with subject '" & Mail.Subject & "' was accepted for delivery", LogText())

        ' Attachment paths are trimmed, and an empty one after a trailing separator is skipped.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        ' ReceiveOne runs on another thread because SendMail2 does not return until the exchange
        ' is over.
        Dim Received As Task(Of String) = Task.Run(Function() ReceiveOne(Listener))
        Dim FileA As String = IO.Path.GetTempFileName(), FileB As String = IO.Path.GetTempFileName()
        Mail = Message("Attachments")
        Mail.SMTPPort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Mail.AttachmentFile = FileA & "; " & FileB & ";"
        Assert.Equal(1, clsMT4EMail.SendMail2(Mail))
        ' Received.Result blocks until ReceiveOne has handled QUIT and returned the collected
        ' data.
        Listener.Stop()
        Assert.Contains("filename=" & IO.Path.GetFileName(FileA), Received.Result)
        Assert.Contains("filename=" & IO.Path.GetFileName(FileB), Received.Result)
    End Sub

    <Fact>
    Public Sub SendMail2ErrorAndFlagPaths()
        Dim Mail As clsMT4EMail.EmailDef = Message("Bad address")
        Mail.EmailToAddress = "not an address"
        ' An unparseable recipient makes SendMail2 return 0 and log the failure.
        Assert.Equal(0, clsMT4EMail.SendMail2(Mail))
        Assert.Contains("Message with subject '" & Mail.Subject & "' failed with the following error", LogText())

        Mail = Message("Missing attachment")
        Mail.AttachmentFile = "/no/such/file.txt"
        ' An attachment path that does not exist also gives 0.
        Assert.Equal(0, clsMT4EMail.SendMail2(Mail))

        Mail = Message("Quiet")
        ' Flags = 1 still sends, but no log entry is written; the count is 1 because neither
        ' failed attempt above reached the server.
        Mail.Flags = 1
        Assert.Equal(1, clsMT4EMail.SendMail2(Mail))
        Assert.Equal(1, Server.ReceivedEmailCount)
        Assert.DoesNotContain("'" & Mail.Subject & "'", LogText())

        Mail = Message("SSL")
        Mail.UseSSL = True
        ' The test server offers no TLS, so asking for SSL fails and gives 0.
        Assert.Equal(0, clsMT4EMail.SendMail2(Mail))
    End Sub

    <Fact>
    Public Sub SplitListRules()
        ' A semicolon takes precedence over a comma; a semicolon only at the start does not count,
        ' so the comma splits and the semicolon is kept; empty input gives one empty item.
        Assert.Equal({"a@x", "b@y,c@z"}, clsMT4EMail.SplitList("a@x;b@y,c@z"))
        Assert.Equal({";a@x", "b@y"}, clsMT4EMail.SplitList(";a@x,b@y"))
        Assert.Equal({""}, clsMT4EMail.SplitList(""))
    End Sub

    <Fact>
    Public Sub WriteToEventLogAppendsTimeTabEntry()
        Dim Entry As String = "Entry " & Guid.NewGuid().ToString()
        Assert.True(clsMT4EMail.WriteToEventLog(Entry))
        ' The newest line splits at its tab into the time (part 0) and the entry (part 1).
        Dim Parts() As String = LogText().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Last().Split(vbTab(0))
        Assert.Equal(Entry, Parts(1))
        ' The logged time must fall within the last minute.
        Assert.InRange(CDate(Parts(0)), Now.AddMinutes(-1), Now)
    End Sub
End Class

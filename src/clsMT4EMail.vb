' Sends email for a caller that passes every setting as a plain string or integer, without making
' that caller wait. SendMail copies the arguments into an EmailDef, turning integer switches into
' Booleans, and starts a new thread that runs SendMail2 to build the message and send it over
' SMTP. Address and attachment arguments may hold several entries, which SplitList breaks apart.
' Whether a send worked is recorded only in a daily log file written by WriteToEventLog, whose
' shared lock stops concurrent send threads from mixing their writes.
Imports System.Net.Mail
Imports System.Threading
Imports System.IO
Public Class clsMT4EMail
    ''' <summary>
    ''' Carries one message's settings from the calling thread to the send thread; the To, name, CC,
    ''' BCC and attachment fields may hold several entries separated by semicolons or commas.
    ''' </summary>
    Structure EmailDef
        Public SMTPServer As String
        Public SMTPPort As Integer
        Public SMTPUsername As String
        Public SMTPPassword As String
        Public UseSSL As Boolean

        Public EmailFromName As String
        Public EmailFromAddress As String
        Public EmailToName As String
        Public EmailToAddress As String
        Public CCRecipient As String
        Public BCCRecipient As String
        Public Subject As String
        Public Body As String
        Public IsHTMLMessage As Boolean
        Public AttachmentFile As String
        ''' <summary>
        ''' A value of 1 stops the success line from being logged; failures are logged whatever the
        ''' value.
        ''' </summary>
        Public Flags As Integer
    End Structure
    Public Function SendMail(ByVal SMTPServer As String, _
                            ByVal SMTPPort As Integer, _
                            ByVal SMTPUsername As String, _
                            ByVal SMTPPassword As String, _
                            ByVal UseSSL As Integer, _
                            ByVal EmailFromAddress As String, _
                            ByVal EmailFromName As String, _
                            ByVal EmailToAddress As String, _
                            ByVal EmailToName As String, _
                            ByVal CCRecipient As String, _
                            ByVal BCCRecipient As String, _
                            ByVal Subject As String, _
                            ByVal Body As String, _
                            ByVal IsHTMLMessage As Integer, _
                            ByVal AttachmentFile As String, _
                            ByVal Flags As Integer) As Integer
        Try
            Dim iEmail As New EmailDef
            iEmail.SMTPServer = SMTPServer
            iEmail.SMTPPort = SMTPPort
            iEmail.SMTPUsername = SMTPUsername
            iEmail.SMTPPassword = SMTPPassword
            ' Any nonzero integer counts as true, so both 1 and -1 enable SSL; the same holds for
            ' IsHTMLMessage below.
            iEmail.UseSSL = (UseSSL <> 0)

            iEmail.EmailFromName = EmailFromName
            iEmail.EmailFromAddress = EmailFromAddress
            iEmail.EmailToName = EmailToName
            iEmail.EmailToAddress = EmailToAddress
            iEmail.CCRecipient = CCRecipient
            iEmail.BCCRecipient = BCCRecipient
            iEmail.Subject = Subject
            iEmail.Body = Body
            iEmail.IsHTMLMessage = (IsHTMLMessage <> 0)
            iEmail.AttachmentFile = AttachmentFile
            iEmail.Flags = Flags

            ' The SMTP exchange runs on this separate thread, so a slow or unreachable server does
            ' not hold up the caller.
            Dim MailThread As New Thread(AddressOf SendMailThread)
            MailThread.Start(iEmail)

            ' 1 only means the thread was started, not that the mail was delivered; the real
            ' outcome appears only in the log, and 0 comes back if building the settings or
            ' starting the thread throws.
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Thread entry point; SendMail2's 1 or 0 result is dropped here, so its only visible trace is
    ''' the log entry.
    ''' </summary>
    Private Function SendMailThread(ByVal Email As EmailDef) As Object
        SendMail2(Email)
        Return 0
    End Function
    ''' <summary>
    ''' Can also be called directly to send on the current thread. A bad address, a missing
    ''' attachment file or a send error lands in the single catch below, so one bad entry stops the
    ''' whole message.
    ''' </summary>
    Public Shared Function SendMail2(ByVal Email As EmailDef) As Object
        'Returns 1 if success or 0 on failure
        Try
            Using Mail As New System.Net.Mail.MailMessage
            With Mail
                .From = New System.Net.Mail.MailAddress(Email.EmailFromAddress, Email.EmailFromName)
                Dim ToAddresses() As String = SplitList(Email.EmailToAddress)
                Dim ToNames() As String = SplitList(Email.EmailToName)
                Dim i As Integer
                For i = 0 To ToAddresses.Length - 1
                    If Trim(ToAddresses(i)) <> "" Then
                        If i < ToNames.Length Then
                            .To.Add(New System.Net.Mail.MailAddress(Trim(ToAddresses(i)), Trim(ToNames(i))))
                        Else
                            .To.Add(New System.Net.Mail.MailAddress(Trim(ToAddresses(i))))
                        End If
                    End If
                Next
                Dim cc() As String = SplitList(Email.CCRecipient)
                For Each address As String In cc
                    If Trim(address) <> "" Then
                        .CC.Add(Trim(address))
                    End If
                Next
                Dim bcc() As String = SplitList(Email.BCCRecipient)
                For Each address As String In bcc
                    If Trim(address) <> "" Then
                        .Bcc.Add(Trim(address))
                    End If
                Next
                .Subject = Email.Subject
                .IsBodyHtml = Email.IsHTMLMessage
                .Body = Email.Body
                ' Checked before splitting because SplitList turns an empty string into one blank
                ' entry.
                If Email.AttachmentFile <> "" Then
                    Dim AttachmentFiles() As String = SplitList(Email.AttachmentFile)
                    Dim AttIndex As Integer
                    For AttIndex = 0 To AttachmentFiles.Length - 1
                        If Trim(AttachmentFiles(AttIndex)) <> "" Then
                            .Attachments.Add(New Attachment(Trim(AttachmentFiles(AttIndex))))
                        End If
                    Next
                End If

                Using Smtp As New System.Net.Mail.SmtpClient(Email.SMTPServer, Email.SMTPPort)
                ' Credentials are set only when a username is given; otherwise this code sets
                ' none.
                If Email.SMTPUsername <> "" Then
                    Smtp.Credentials = New System.Net.NetworkCredential(Email.SMTPUsername, Email.SMTPPassword, "")
                End If
                Smtp.EnableSsl = Email.UseSSL
                Smtp.Send(Mail)
                End Using

                Try
                    ' Disposing releases the attachment files; any error here is ignored, so a
                    ' message that was already sent is still reported as a success.
                    For Each item As Attachment In .Attachments
                        item.Dispose()
                    Next
                Catch ex As Exception
                End Try
            End With
            End Using
            If Email.Flags <> 1 Then WriteToEventLog("Message with subject '" & Email.Subject & "' was accepted for delivery")
            Return 1
        Catch ex As Exception
            WriteToEventLog("Message with subject '" & Email.Subject & "' failed with the following error:" & vbCrLf & vbCrLf & ex.Message, EventType:=EventLogEntryType.Error)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A semicolon takes priority over a comma: "a;b,c" gives "a" and "b,c". A separator counts
    ''' only if it is not the first character. Empty input gives one blank element, which callers
    ''' drop with their Trim checks.
    ''' </summary>
    Public Shared Function SplitList(ByVal TextList As String) As String()
        'Returns a string array
        If TextList = "" Then
            Dim SingleStringArray(0) As String
            SingleStringArray(0) = ""
            Return SingleStringArray
        End If
        If TextList.IndexOf(";") > 0 Then
            Return TextList.Split(";"c)
        ElseIf TextList.IndexOf(",") > 0 Then
            Return TextList.Split(","c)
        Else
            Dim SingleStringArray(0) As String
            SingleStringArray(0) = TextList
            Return SingleStringArray
        End If
    End Function

    ' Lets one thread at a time append to the daily log.
    Private Shared LogLock As New Object
    Public Shared Function WriteToEventLog(ByVal Entry As String, _
                            Optional ByVal AppName As String = "MT4Emailer", _
                            Optional ByVal EventType As  _
                            EventLogEntryType = EventLogEntryType.Information, _
                            Optional ByVal LogName As String = "Application") As Boolean

        'Write log to a daily file
        Try
            ' Logs go under the user's local application data folder, one file per calendar day
            ' taken from Now, with each line holding a timestamp, a tab and the entry.
            Dim logFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

            logFolder &= "\MT4-Email"
            If Not Directory.Exists(logFolder) Then Directory.CreateDirectory(logFolder)
            Dim logFile As String = logFolder & "\MT4-Email." & Format(Now, "yyyyMMdd") & ".tsv"
            ' Opening, appending and closing all stay inside the lock because several send threads
            ' can log to the same day's file at once.
            SyncLock LogLock
            Using sw As StreamWriter = New StreamWriter(logFile, True)
                sw.WriteLine(Now.ToString & vbTab & Entry)
            End Using
            End SyncLock
            Return True
        Catch ex As Exception
            ' Logging failures are absorbed here, so they never change the result SendMail2
            ' returns.
            Return False
        End Try
    End Function

End Class

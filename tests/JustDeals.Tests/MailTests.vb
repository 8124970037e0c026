Imports JustDeals.SYVOLIO

''' <summary>
''' E-mail and text-message notices against a local SMTP listener, and the password cipher.
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' Points the program's mail settings at the listener; an empty DisplayName is expected to
    ''' leave the bare address in the From header.
    ''' </summary>
    Private Shared Sub PointMailAt(ByVal Mail As SmtpListener, ByVal DisplayName As String)
        Settings("DisplayName") = DisplayName
        Settings("EmailAddress") = "me@example.com"
        Settings("MailServer") = "127.0.0.1"
        Settings("MailServerPort") = Mail.Port.ToString()
    End Sub

    <Fact>
    Public Sub SendMailSendsHtmlFromTheBareAddressAndReportsAMissingServer()
        Fresh()
        Dim Mail As New SmtpListener
        Run(Sub()
                PointMailAt(Mail, "")
                ' SendMail returns an empty string when it sends and some error text when no mail
                ' server is set.
                Assert.Equal("", SendMail("friend@example.com", "Deal", "<b>cheap</b>"))
                Settings("MailServer") = ""
                Assert.NotEqual("", SendMail("friend@example.com", "Deal", "body"))
            End Sub)
        ' Checked after Run, and through WaitFor, because the listener records the message on its
        ' own thread.
        Assert.True(Mail.WaitFor(1))
        Assert.Contains("From: me@example.com", Mail.Messages(0))
        Assert.Contains("text/html", Mail.Messages(0))
        Assert.Equal({"friend@example.com"}, Mail.Recipients.ToArray())
    End Sub

    <Fact>
    Public Sub TextMessagesGoToTheProviderGatewayOrTheGivenOne()
        Fresh()
        Dim Mail As New SmtpListener
        Run(Sub()
                PointMailAt(Mail, "Deal Watcher")
                Dim Sms As New cSMS
                ' Three cases: a known provider with no gateway given uses its own gateway; an
                ' unknown provider uses the gateway given; an unknown provider with none sends
                ' nothing and returns False.
                Assert.True(Sms.SendSMS("Verizon", "1 (212) 555-0100", "", "found"))
                Assert.True(Sms.SendSMS("Unknown Mobile", "212-555-0101", "sms.example.net", "found"))
                Assert.False(Sms.SendSMS("Unknown Mobile", "212-555-0102", "", "found"))
            End Sub)
        Assert.True(Mail.WaitFor(2))
        ' The short wait gives any further recipient time to arrive before the list is compared,
        ' so it must hold exactly the two gateway addresses.
        Threading.Thread.Sleep(200)
        Assert.Equal({"2125550100@vtext.com", "2125550101@sms.example.net"}, Mail.Recipients.ToArray())
    End Sub

    <Fact>
    Public Sub SmtpClassSendsCopiesAndAttachmentsAndDropsRefusedRecipients()
        Dim Mail As New SmtpListener
        ' The listener answers 550 for this address; Send is still expected to succeed, raise one
        ' ErrorRecipientNotFound and drop the address, leaving two To recipients.
        Mail.Refused.Add("gone@example.com")
        Dim Attachment As String = Path.GetTempFileName()
        ' 300 bytes running 0 to 255 and then 0 to 43, so the attachment is binary; the first 60
        ' characters of its base64 must appear once line breaks are taken out of the message.
        File.WriteAllBytes(Attachment, Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray())
        Dim Errors As New List(Of SMTP.SMTPErrors)
        Run(Sub()
                Dim Sender As New SMTP With {.Server = "127.0.0.1", .Port = Mail.Port, .From = "me@example.com", .Subject = "Report",
                    .MessageText = "See the file: total=3D 5" & vbCrLf & "." & vbCrLf & ".hidden line"}
                AddHandler Sender.OnError, Sub(Text, Kind) Errors.Add(Kind)
                Sender.AddRecipient("friend@example.com", "Friend")
                Sender.AddRecipient("gone@example.com", "Gone")
                Sender.AddRecipient("pal@example.com", "")
                Sender.AddCCRecipient("copy@example.com", "Copy")
                Sender.AddAttachment(Attachment)
                Assert.Equal(SMTP.SMTPErrors.NoError, Sender.Send())
                Assert.Equal(2, Sender.ToRecipients.Cast(Of Recipient).Count())
            End Sub)
        Assert.Equal({SMTP.SMTPErrors.ErrorRecipientNotFound}, Errors.ToArray())
        Assert.Equal({"friend@example.com", "pal@example.com", "copy@example.com"}, Mail.Recipients.ToArray())
        Dim Message As String = Mail.Messages.Single()
        Dim NL As String = Environment.NewLine
        ' A recipient with a name is written as Name<address>, one without as the bare address; CC
        ' comes on its own line after TO.
        Assert.Contains("TO: Friend<friend@example.com>, pal@example.com" & NL & "CC: Copy<copy@example.com>", Message)
        Assert.Contains("Content-Transfer-Encoding: 7bit" & NL & NL & "See the file: total=3D 5" & NL & "." & NL & ".hidden line" & NL, Message)
        Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(Attachment)).Substring(0, 60), Message.Replace(vbCrLf, ""))

        ' A released port with nothing listening: Send is expected to return ErrorConnect and
        ' raise it exactly once.
        Dim Closed As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Closed.Start()
        Dim ClosedPort As Integer = CType(Closed.LocalEndpoint, Net.IPEndPoint).Port
        Closed.Stop()
        Errors.Clear()
        Run(Sub()
                Dim Sender As New SMTP With {.Server = "127.0.0.1", .Port = ClosedPort, .From = "me@example.com"}
                AddHandler Sender.OnError, Sub(Text, Kind) Errors.Add(Kind)
                Sender.AddRecipient("friend@example.com", "Friend")
                Assert.Equal(SMTP.SMTPErrors.ErrorConnect, Sender.Send())
            End Sub)
        Assert.Equal({SMTP.SMTPErrors.ErrorConnect}, Errors.ToArray())
    End Sub

    <Fact>
    Public Sub CipherGivesTheTextBack()
        ' Encrypt then Decrypt must give back each text, the empty one included, and the encrypted
        ' form must differ from the plain one.
        Dim Cipher As New cSecurity
        For Each Text As String In {"wonderland", "P@ss word 1", ""}
            Assert.Equal(Text, Cipher.Decrypt(Cipher.Encrypt(Text)))
        Next
        Assert.NotEqual("wonderland", Cipher.Encrypt("wonderland"))
    End Sub

End Class

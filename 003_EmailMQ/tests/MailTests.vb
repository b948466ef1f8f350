Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports EmailMQ
Imports MimeKit
Imports netDumbster.smtp
Imports Xunit

Public Class MailTests

    ''' <summary>
    ''' Five recipients in all: two To and two BCC addresses, each pair split by a semicolon, and
    ''' one CC.
    ''' </summary>
    Private Shared Function Mail() As Email
        Dim email As New Email()
        email.ToAddr = "one@example.org;two@example.org"
        email.CC = "three@example.org"
        email.BCC = "four@example.org;five@example.org"
        email.Subj = "Report"
        email.Msg = "See below."
        email.P = "2"
        email.IsHtml = True
        Return email
    End Function

    ' Takes one mail on the listener's port, as an SMTP server does, and reads it: netDumbster
    ' fails on the attachments that Mono's SmtpClient sends.
    Private Shared Function ReceiveMail(listener As TcpListener) As Task(Of MimeMessage)
        ' Accepts one connection and greets with 220. It answers 250 to each command and collects
        ' the lines after DATA up to the lone ".", then acknowledges them with the same 250. On
        ' QUIT it parses what it collected with MimeKit.
        Return Task.Run(
            Function()
                Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(stream, Encoding.ASCII)
                    Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Dim data As New StringBuilder()
                    writer.WriteLine("220 localhost")
                    Do
                        Dim line As String = reader.ReadLine()
                        If line.StartsWith("DATA") Then
                            writer.WriteLine("354 go on")
                            line = reader.ReadLine()
                            While line <> "."
                                data.Append(line).Append(vbCrLf)
                                line = reader.ReadLine()
                            End While
                        ElseIf line.StartsWith("QUIT") Then
                            writer.WriteLine("221 bye")
                            Return MimeMessage.Load(New MemoryStream(Encoding.ASCII.GetBytes(data.ToString())))
                        End If
                        writer.WriteLine("250 ok")
                    Loop
                End Using
            End Function)
    End Function

    Private Shared Function Recipients(message As SmtpMessage) As String()
        ' Merges To, Cc and Bcc and sorts them, so the assertions do not depend on the order in
        ' which the recipients were sent.
        Return message.ToAddresses.Concat(message.CcAddresses).Concat(message.BccAddresses).Select(Function(address) address.Address).OrderBy(Function(address) address).ToArray()
    End Function

    <Fact>
    Public Sub SendTestMailDeliversToEveryAddressWithSubjectBodyAndPriority()
        Using server As SimpleSmtpServer = SimpleSmtpServer.Start()
            ' The four settings after host and port are the same as InitMailServer's ssl, user,
            ' password and domain; here they are 0 and three empty strings.
            Dim answer As String = New SendEmailToQ().SendTestMail("localhost", CStr(server.Configuration.Port), "0", "", "", "", "from@example.org", Mail())

            Assert.Equal("Email sent successfully", answer)
            Dim message As SmtpMessage = server.ReceivedEmail.Single()
            Assert.Equal({"five@example.org", "four@example.org", "one@example.org", "three@example.org", "two@example.org"}, Recipients(message))
            Assert.Equal("Report", message.Subject)
            Assert.Equal("See below.", message.MessageParts(0).BodyData)
            ' P "2", the numeric value of MailPriority.High, reaches the server as X-Priority 1.
            Assert.Equal("1", message.XPriority)
        End Using
    End Sub

    <Fact>
    Public Sub SendMailUsesTheSettingsGivenToInitMailServer()
        Using server As SimpleSmtpServer = SimpleSmtpServer.Start()
            Dim sender As New SendEmailToQ()
            sender.InitMailServer("localhost", CStr(server.Configuration.Port), "0", "", "", "")

            Assert.Equal("Email sent successfully", sender.SendMail("from@example.org", Mail()))
            Dim message As SmtpMessage = server.ReceivedEmail.Single()
            Assert.Equal(5, Recipients(message).Length)
            Assert.Equal("See below.", message.MessageParts(0).BodyData)
            ' IsHtml True gives the body a text/html content type.
            Assert.Contains("Content-Type: text/html", message.Data)
            Assert.Equal("1", message.XPriority)
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AttchGoesAsTheAttachmentThatFileNames(test As Boolean)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint.
        Dim port As String = CStr(CType(listener.LocalEndpoint, IPEndPoint).Port)
        Dim received As Task(Of MimeMessage) = ReceiveMail(listener)
        Dim email As Email = Mail()
        ' "QUJD" is the base64 of "ABC", the content that the attachment must decode to below.
        email.Attch = "QUJD"
        email.file = "report.txt"
        Dim sender As New SendEmailToQ()
        sender.InitMailServer("localhost", port, "0", "", "", "")

        ' The theory runs this once through SendMail and once through SendTestMail; both must send
        ' the attachment in the same way.
        Assert.Equal("Email sent successfully", If(test, sender.SendTestMail("localhost", port, "0", "", "", "", "from@example.org", email), sender.SendMail("from@example.org", email)))
        Dim message As MimeMessage = received.Result
        listener.Stop()
        ' TrimEnd removes the line ending that the collected DATA lines carry.
        Assert.Equal("See below.", message.HtmlBody.TrimEnd())
        Dim attachment As MimePart = CType(message.Attachments.Single(), MimePart)
        Assert.Equal("report.txt", attachment.FileName)
        Using content As New MemoryStream()
            attachment.Content.DecodeTo(content)
            Assert.Equal("ABC", Encoding.ASCII.GetString(content.ToArray()))
        End Using
    End Sub

    <Fact>
    Public Sub SendMailWithNoServerListeningAnswersEmailFailure()
        ' The listener is started and then stopped, which leaves a known port where nothing
        ' listens.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim sender As New SendEmailToQ()
        sender.InitMailServer("localhost", CStr(port), "0", "", "", "")

        ' The connection failure comes back as text beginning "Email failure-", not as an
        ' exception.
        Assert.StartsWith("Email failure-", sender.SendMail("from@example.org", Mail()))
    End Sub

    <Fact>
    Public Sub StartALNERIXMailServiceRestartsTheServiceWithTheSixSettings()
        ' A separate SERVICES_DIR with ALNERIXMailService installed and already marked Running.
        Dim servicesDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim service As String = Path.Combine(servicesDir, "ALNERIXMailService")
        Directory.CreateDirectory(service)
        File.WriteAllText(Path.Combine(service, "status"), "Running")
        Environment.SetEnvironmentVariable("SERVICES_DIR", servicesDir)
        Dim sender As New SendEmailToQ()
        sender.InitMailServer("mail.example.org", "587", "4", "user", "secret", "example")

        Assert.Equal("started", sender.StartALNERIXMailService(True, 5))
        ' The six InitMailServer settings become the start arguments in the same order, one per
        ' line.
        Assert.Equal({"mail.example.org", "587", "4", "user", "secret", "example"}, File.ReadAllLines(Path.Combine(service, "args")))
        Assert.Equal("Running", File.ReadAllText(Path.Combine(service, "status")))
    End Sub

End Class

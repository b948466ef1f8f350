Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports EmailMQ
Imports netDumbster.smtp
Imports Xunit

Public Class MailTests

    Private Shared Function Mail() As Email
        Dim email As New Email()
        email.ToAddr = "one@example.org;two@example.org"
        email.CC = "three@example.org"
        email.BCC = "four@example.org;five@example.org"
        email.Subj = "Report"
        email.Msg = "See below."
        email.Attch = "QUJD"
        email.P = "2"
        Return email
    End Function

    Private Shared Function Recipients(message As SmtpMessage) As String()
        Return message.ToAddresses.Concat(message.CcAddresses).Concat(message.BccAddresses).Select(Function(address) address.Address).OrderBy(Function(address) address).ToArray()
    End Function

    <Fact>
    Public Sub SendTestMailDeliversToEveryAddressWithSubjectBodyAndPriority()
        Using server As SimpleSmtpServer = SimpleSmtpServer.Start()
            Dim answer As String = New SendEmailToQ().SendTestMail("localhost", CStr(server.Configuration.Port), "0", "", "", "", "from@example.org", Mail())

            Assert.Equal("Email sent successfully", answer)
            Dim message As SmtpMessage = server.ReceivedEmail.Single()
            Assert.Equal({"five@example.org", "four@example.org", "one@example.org", "three@example.org", "two@example.org"}, Recipients(message))
            Assert.Equal("Report", message.Subject)
            ' Msg & CRLF & Attch; the server gives each line break back as LF.
            Assert.Equal("See below." & vbLf & "QUJD", message.MessageParts(0).BodyData)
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
            Assert.Equal("See below." & vbLf & "QUJD", message.MessageParts(0).BodyData)
        End Using
    End Sub

    <Fact>
    Public Sub SendMailWithNoServerListeningAnswersEmailFailure()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim sender As New SendEmailToQ()
        sender.InitMailServer("localhost", CStr(port), "0", "", "", "")

        Assert.StartsWith("Email failure-", sender.SendMail("from@example.org", Mail()))
    End Sub

    <Fact>
    Public Sub StartALNERIXMailServiceRestartsTheServiceWithTheSixSettings()
        Dim servicesDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim service As String = Path.Combine(servicesDir, "ALNERIXMailService")
        Directory.CreateDirectory(service)
        File.WriteAllText(Path.Combine(service, "status"), "Running")
        Environment.SetEnvironmentVariable("SERVICES_DIR", servicesDir)
        Dim sender As New SendEmailToQ()
        sender.InitMailServer("mail.example.org", "587", "4", "user", "secret", "example")

        Assert.Equal("started", sender.StartALNERIXMailService(True, 5))
        Assert.Equal({"mail.example.org", "587", "4", "user", "secret", "example"}, File.ReadAllLines(Path.Combine(service, "args")))
        Assert.Equal("Running", File.ReadAllText(Path.Combine(service, "status")))
    End Sub

End Class

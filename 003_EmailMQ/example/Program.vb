' Does the calling program's part: fills an Email from the arguments and, by the first one, puts
' it on the mail queue, sends it over SMTP, or starts the mail service; it prints each answer.
Imports System.IO
Imports EmailMQ

Module Program

    Private Const Usage As String =
        "usage: queue <label> <to> <subject> <message> [file]" & vbLf &
        "       binary <label> <to> <subject> <message> <file>" & vbLf &
        "       test|send <host> <port> <from> <to> <subject> <message>" & vbLf &
        "       start <host> <port> <ssl> <user> <password> <domain>"

    Sub Main(args As String())
        Dim sender As New SendEmailToQ()
        Select Case If(args.Length > 0, args(0), "")
            Case "queue"
                If args.Length > 5 Then
                    Console.WriteLine(sender.SendToQ(args(1), Fill(args(2), args(3), args(4)), File.ReadAllBytes(args(5))))
                Else
                    Console.WriteLine(sender.SendToQ(args(1), Fill(args(2), args(3), args(4))))
                End If
            Case "binary"
                Console.WriteLine(sender.SendAttchInBinary(args(1), Fill(args(2), args(3), args(4)), File.ReadAllBytes(args(5))))
            Case "test"
                Console.WriteLine(sender.SendTestMail(args(1), args(2), "0", "", "", "", args(3), Fill(args(4), args(5), args(6))))
            Case "send"
                sender.InitMailServer(args(1), args(2), "0", "", "", "")
                Console.WriteLine(sender.SendMail(args(3), Fill(args(4), args(5), args(6))))
            Case "start"
                sender.InitMailServer(args(1), args(2), args(3), args(4), args(5), args(6))
                Console.WriteLine(sender.StartALNERIXMailService(True, 10))
            Case Else
                Console.WriteLine(Usage)
        End Select
        ' Mono keeps the queue's RabbitMQ connection open on threads that would keep the program
        ' running.
        Environment.Exit(0)
    End Sub

    Private Function Fill(toAddr As String, subj As String, msg As String) As Email
        Dim email As New Email()
        email.ToAddr = toAddr
        email.Subj = subj
        email.Msg = msg
        Return email
    End Function

End Module

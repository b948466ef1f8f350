Imports System.ServiceProcess
Imports System.Messaging
Imports System.Net.Mail
Imports System.IO
''' <summary>
''' Holds one outgoing message. SendEmailToQ puts instances on the queue, and SendMail and
''' SendTestMail read them back. Every field is text except the HTML flag, so the priority and the
''' attachment travel as strings and are converted only when the mail is built.
''' </summary>
Public Class Email
    'CC, Attach, P, BCC, and IsHTML are optional properties.
    Dim m_toAddr As String
    Dim m_ccAddr As String
    Dim m_bccAddr As String
    Dim m_subj As String
    Dim m_msg As String
    ''' <summary>
    ''' Holds the attachment as Base64 text. The byte-array overloads below fill it, and it is
    ''' decoded back to bytes when the mail is built.
    ''' </summary>
    Dim m_attach As String
    ''' <summary>
    ''' Read through P and converted with CInt into the mail priority when the mail is built. Text
    ''' that is not a number makes that conversion throw, and the send methods turn that into their
    ''' failure string.
    ''' </summary>
    Dim m_priority As String
    ''' <summary>
    ''' Used only as the attachment's name, and only when Attch is not empty.
    ''' </summary>
    Dim m_filename As String
    Dim m_IsHtml As Boolean

    Public Property IsHtml() As Boolean
        Get
            Return m_IsHtml
        End Get
        Set(ByVal value As Boolean)
            m_IsHtml = value
        End Set
    End Property
    Public Property P() As String
        Get
            Return m_priority
        End Get
        Set(ByVal value As String)
            m_priority = value
        End Set
    End Property
    Public Property Subj() As String
        Get
            Return m_subj
        End Get
        Set(ByVal value As String)
            m_subj = value
        End Set
    End Property
    ''' <summary>
    ''' Can hold several recipients separated by ';', as CC and BCC can.
    ''' </summary>
    Public Property ToAddr() As String
        Get
            Return m_toAddr
        End Get
        Set(ByVal value As String)
            m_toAddr = value
        End Set
    End Property

    Public Property CC() As String
        Get
            Return m_ccAddr
        End Get
        Set(ByVal value As String)
            m_ccAddr = value
        End Set
    End Property

    Public Property BCC() As String
        Get
            Return m_bccAddr
        End Get
        Set(ByVal value As String)
            m_bccAddr = value
        End Set
    End Property
    Public Property Msg() As String
        Get
            Return m_msg
        End Get
        Set(ByVal value As String)
            m_msg = value
        End Set
    End Property
    Public Property Attch() As String
        Get
            Return m_attach
        End Get
        Set(ByVal value As String)
            m_attach = value
        End Set
    End Property

    Public Property file() As String
        Get
            Return m_filename
        End Get
        Set(ByVal value As String)
            m_filename = value
        End Set
    End Property
End Class

'this is the main class to be called to send email 
Public Class SendEmailToQ

    ''' <summary>
    ''' Path of a private queue on the local machine; every queueing method in this class writes to
    ''' this one queue.
    ''' </summary>
    Dim m_qname As String = ".\private$\alnerix_emailq"
    Dim m_host As String
    Dim m_port As String
    Dim m_user As String
    Dim m_password As String
    ''' <summary>
    ''' Kept as a text code. "0" turns SSL off, "1" to "6" also pick the process-wide protocol, and
    ''' any other value turns SSL on without changing the protocol.
    ''' </summary>
    Dim m_enableSsl As String
    Dim m_domain As String

    ''' <summary>
    ''' Only stores the settings. StartALNERIXMailService and SendMail read them later, so this must
    ''' run first or they see Nothing.
    ''' </summary>
    Public Sub InitMailServer(ByVal host As String, ByVal port As String, ByVal enableSsl As String,
                              ByVal user As String, ByVal password As String, ByVal domain As String)
        m_host = host
        m_port = port
        m_enableSsl = enableSsl
        m_user = user
        m_password = password
        m_domain = domain
    End Sub
    Public Function StartALNERIXMailService(wait As Boolean, delay As Integer) As String

        Dim service As ServiceController = Nothing

        Try
            ' The service receives its arguments in this fixed order: host, port, SSL code, user,
            ' password, domain.
            Dim args(5) As String
            args(0) = m_host
            args(1) = m_port
            args(2) = m_enableSsl
            args(3) = m_user
            args(4) = m_password
            args(5) = m_domain
            service = New ServiceController("ALNERIXMailService")

            ' A running service is stopped first so that it restarts with the new arguments. If it
            ' has not stopped within 10 seconds, WaitForStatus throws and the method returns the
            ' exception text without starting.
            If service.Status = ServiceControllerStatus.Running Then
                service.Stop()
                service.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 10)) 'wait 10 seconds
            End If
            service.Start(args)
            ' With wait false, the call returns as soon as the start request is sent. With a delay
            ' of 30, the wait is capped at 30 seconds and throws on timeout; zero or less waits
            ' with no limit.
            If wait Then
                If delay > 0 Then
                    service.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, delay))
                Else
                    service.WaitForStatus(ServiceControllerStatus.Running)
                End If
            End If
            Return "started"
        Catch ex As Exception
            ' Callers detect failure by any result other than "started".
            Return ex.ToString
        Finally
            If service IsNot Nothing Then
                service.Dispose()
                service = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Sends the Email as the message body with msglbl as its label, using the queue's default
    ''' formatter. Any exception is caught and reported only as False, and the queue handle is
    ''' closed either way.
    ''' </summary>
    Public Function SendToQ(ByVal msglbl As String, ByVal email_data As Email) As Boolean

        Dim q As MessageQueue = Nothing
        Try
            q = New MessageQueue(m_qname)
            q.Send(email_data, msglbl)
            Return True
        Catch
        Finally
            If q IsNot Nothing Then q.Close()
        End Try
        Return False

    End Function

    Public Function SendToQ(ByVal msglbl As String, ByVal email_data As Email, ByRef attachfile() As Byte) As Boolean
        Dim q As MessageQueue = Nothing
        Try
            ' Files of 4,000,000 bytes or more, or Nothing, are skipped without error, and the
            ' mail is still queued with whatever Attch already held. A 3,000,000-byte file becomes
            ' a 4,000,000-character Base64 string, since each 3 bytes take 4 characters.
            If attachfile IsNot Nothing Then
                If attachfile.Length < 4000000 Then
                    email_data.Attch = Convert.ToBase64String(attachfile)
                End If
            End If
            q = New MessageQueue(m_qname)
            q.Send(email_data, msglbl)
            Return True
        Catch
        Finally
            If q IsNot Nothing Then q.Close()
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Takes the same steps and gives the same result as the SendToQ overload that takes bytes.
    ''' </summary>
    Public Function SendAttchInBinary(ByVal msglbl As String, ByVal email_data As Email, ByRef attachfile() As Byte) As Boolean
        Dim q As MessageQueue = Nothing
        Try
            If attachfile IsNot Nothing Then
                If attachfile.Length < 4000000 Then
                    email_data.Attch = Convert.ToBase64String(attachfile)
                End If
            End If
            q = New MessageQueue(m_qname)
            q.Send(email_data, msglbl)
            Return True
        Catch
        Finally
            If q IsNot Nothing Then q.Close()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Overwrites the stored server settings with its arguments before sending, so a later SendMail
    ''' reuses them.
    ''' </summary>
    Public Function SendTestMail(ByVal host As String, ByVal port As String, ByVal enableSsl As String,
                          ByVal user As String, ByVal password As String, ByVal domain As String,
                          ByVal senderaddress As String, ByVal email As Email) As String

        Dim smtp As New SmtpClient
        Dim emessage As New MailMessage
        Try

            m_host = host
            m_port = port
            m_enableSsl = enableSsl
            m_user = user
            m_password = password
            m_domain = domain

            ' An empty user leaves the client's default credential behaviour; the domain is passed
            ' only when one is given.
            If Len(m_user) > 0 Then
                smtp.UseDefaultCredentials = False
                If Len(m_domain) > 0 Then
                    smtp.Credentials = New System.Net.NetworkCredential(m_user, m_password, m_domain)
                Else
                    smtp.Credentials = New System.Net.NetworkCredential(m_user, m_password)
                End If
            End If
            ' ServicePointManager.SecurityProtocol is shared by the whole process, so the choice
            ' made here also holds for later connections, including other sends.
            If m_enableSsl = "1" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11
            ElseIf m_enableSsl = "2" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Ssl3
            ElseIf m_enableSsl = "3" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls
            ElseIf m_enableSsl = "4" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ElseIf m_enableSsl = "5" Then
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls13
            ElseIf m_enableSsl = "6" Then
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault
            End If

            ' The port text is converted implicitly here, so a non-numeric port throws into the
            ' failure path.
            smtp.Port = m_port
            smtp.EnableSsl = IIf(m_enableSsl = "0", False, True)
            smtp.Host = m_host
            ' 45,000 milliseconds, so a send taking longer than 45 seconds fails. SendMail sets no
            ' timeout and keeps the client's default.
            smtp.Timeout = 45000

            emessage = New MailMessage
            emessage.From = New MailAddress(senderaddress)
            Dim arr_email() As String
            'allow multiple TO email separated by ';'
            arr_email = email.ToAddr.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer
            For i = 0 To UBound(arr_email)
                emessage.To.Add(arr_email(i))
            Next
            ' Len of Nothing is 0, so CC and BCC may be left unset.
            If Len(email.BCC) > 0 Then
                arr_email = email.BCC.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To UBound(arr_email)
                    emessage.Bcc.Add(arr_email(i))
                Next
            End If
            If Len(email.CC) > 0 Then
                arr_email = email.CC.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To UBound(arr_email)
                    emessage.CC.Add(arr_email(i))
                Next
            End If

            emessage.Subject = email.Subj
            emessage.Body = email.Msg
            ' The Base64 text is decoded into memory and attached under the name in file. Text
            ' that is not valid Base64 throws.
            If Len(email.Attch) > 0 Then
                emessage.Attachments.Add(New Attachment(New MemoryStream(Convert.FromBase64String(email.Attch)), email.file))
            End If
            ' Converted into MailPriority, where 0 is Normal, 1 is Low and 2 is High.
            emessage.Priority = CInt(email.P)
            emessage.IsBodyHtml = email.IsHtml
            smtp.Send(emessage)
            ' The result is a message string, not a flag. Any exception comes back as "Email
            ' failure-" followed by its full text.
            Return "Email sent successfully"
        Catch ex As Exception
            Return "Email failure-" & ex.ToString
        Finally
            smtp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds and sends the mail the same way SendTestMail does, but uses the settings stored by
    ''' InitMailServer or by the last SendTestMail call.
    ''' </summary>
    Public Function SendMail(ByVal senderaddress As String, ByVal email As Email) As String

        Dim smtp As New SmtpClient
        Dim emessage As New MailMessage
        Try

            If Len(m_user) > 0 Then
                smtp.UseDefaultCredentials = False
                If Len(m_domain) > 0 Then
                    smtp.Credentials = New System.Net.NetworkCredential(m_user, m_password, m_domain)
                Else
                    smtp.Credentials = New System.Net.NetworkCredential(m_user, m_password)
                End If
            End If
            If m_enableSsl = "1" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11
            ElseIf m_enableSsl = "2" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Ssl3
            ElseIf m_enableSsl = "3" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls
            ElseIf m_enableSsl = "4" Then
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            ElseIf m_enableSsl = "5" Then
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls13
            ElseIf m_enableSsl = "6" Then
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.SystemDefault
            End If


            smtp.Port = m_port
            smtp.EnableSsl = IIf(m_enableSsl = "0", False, True)
            smtp.Host = m_host

            emessage = New MailMessage
            emessage.From = New MailAddress(senderaddress)
            Dim arr_email() As String
            'allow multiple TO email separated by ';'
            arr_email = email.ToAddr.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim i As Integer
            For i = 0 To UBound(arr_email)
                emessage.To.Add(arr_email(i))
            Next
            If Len(email.BCC) > 0 Then
                arr_email = email.BCC.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To UBound(arr_email)
                    emessage.Bcc.Add(arr_email(i))
                Next
            End If
            If Len(email.CC) > 0 Then
                arr_email = email.CC.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                For i = 0 To UBound(arr_email)
                    emessage.CC.Add(arr_email(i))
                Next
            End If

            emessage.Subject = email.Subj
            emessage.Body = email.Msg
            If Len(email.Attch) > 0 Then
                emessage.Attachments.Add(New Attachment(New MemoryStream(Convert.FromBase64String(email.Attch)), email.file))
            End If
            emessage.Priority = CInt(email.P)
            emessage.IsBodyHtml = email.IsHtml
            ' Blocks the caller until the server accepts the message or an error is thrown.
            smtp.Send(emessage)
            Return "Email sent successfully"
        Catch ex As Exception
            Return "Email failure-" & ex.ToString
        Finally
            smtp.Dispose()
        End Try
    End Function

End Class

Imports System.Messaging
Imports EmailMQ
Imports Xunit

''' <summary>
''' Each test starts with the mail queue empty, on the RabbitMQ server of this machine.
''' </summary>
Public Class QueueTests

    Private Const QueueName As String = ".\private$\alnerix_emailq"

    Private ReadOnly m_sender As New SendEmailToQ()

    Public Sub New()
        ' Receiving declares the queue on a fresh RabbitMQ server, where Purge would not find it.
        ' With no wait, Receive misses the messages that earlier runs left there.
        Using queue As New MessageQueue(QueueName)
            Try
                Do
                    queue.Receive(TimeSpan.FromMilliseconds(200))
                Loop
            Catch ex As MessageQueueException
            End Try
        End Using
    End Sub

    Private Function Receive() As Message
        Using queue As New MessageQueue(QueueName)
            queue.Formatter = New XmlMessageFormatter({GetType(Email)})
            Return queue.Receive(TimeSpan.FromSeconds(10))
        End Using
    End Function

    <Fact>
    Public Sub SendToQPutsTheEmailOnTheQueueWithItsLabel()
        Dim email As New Email()
        email.ToAddr = "to@example.org"
        email.CC = "cc@example.org"
        email.Subj = "Report"
        email.Msg = "Attached."
        email.P = "2"

        Assert.True(m_sender.SendToQ("report", email))

        Dim message As Message = Receive()
        Dim received As Email = CType(message.Body, Email)
        Assert.Equal("report", message.Label)
        Assert.Equal({"to@example.org", "cc@example.org", "Report", "Attached.", "2"},
                     {received.ToAddr, received.CC, received.Subj, received.Msg, received.P})
        Assert.Null(received.Attch)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AttachmentsUnder4000000BytesGoIntoAttchAsBase64(inBinary As Boolean)
        Dim send = Function(attachment As Byte()) If(inBinary,
            m_sender.SendAttchInBinary("attached", New Email(), attachment),
            m_sender.SendToQ("attached", New Email(), attachment))

        Assert.True(send({1, 2, 3}))
        Assert.Equal("AQID", CType(Receive().Body, Email).Attch)
        Assert.True(send(New Byte(3999999) {}))
        Assert.Null(CType(Receive().Body, Email).Attch)
    End Sub

End Class

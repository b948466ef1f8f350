' Does the calling program's part: one Repository call a run, and its answer printed.
Module Program

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("usage: start [wait] [delay] [mode] | sync [wait] [delay] | cmd <code> [wait] [delay] | stop [wait] [delay]")
            Return
        End If
        Dim repository As New RepositoryWrapper.Repository()
        ' cmd takes its code first; wait and delay follow the command word or the code.
        Dim rest As String() = args.Skip(If(args(0) = "cmd", 2, 1)).ToArray()
        Dim wait As Boolean = rest.Length > 0 AndAlso CBool(rest(0))
        Dim delay As Integer = If(rest.Length > 1, CInt(rest(1)), 0)
        Select Case args(0)
            Case "start"
                If rest.Length > 2 Then
                    Console.WriteLine(repository.StartCMAXRepositoryService(wait, delay, CInt(rest(2))))
                Else
                    Console.WriteLine(repository.StartCMAXRepositoryService(wait, delay))
                End If
            Case "sync"
                Console.WriteLine(repository.SyncCMAXRepositoryService(wait, delay))
            Case "cmd"
                Console.WriteLine(repository.SendCmdCMAXRepositoryService(wait, delay, CInt(args(1))))
            Case "stop"
                Console.WriteLine(repository.StopCMAXRepositoryService(wait, delay))
        End Select
    End Sub

End Module

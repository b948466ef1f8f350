' Does the calling program's part: creates clsEventLog as its COM client did, then, by the first
' argument, prints each CMAXEventLog event, writes an entry to CMAX as the programs that log there
' do, copies the log into the database, or clears it.
Imports EventLogWrapper

Module Program

    Private WithEvents m_log As clsEventLog

    Sub Main(args As String())
        m_log = New clsEventLog()
        Select Case If(args.Length > 0, args(0), "")
            Case "watch"
                Console.WriteLine("Watching CMAX; press Enter to stop.")
                Console.ReadLine()
            Case "write"
                EventLog.WriteEntry("Console", args(2), EventLogEntryType.Information, 1, CShort(args(1)))
            Case "log"
                Console.WriteLine(m_log.LogEvents())
            Case "clear"
                Console.WriteLine(m_log.ClearLog())
            Case Else
                Console.WriteLine("usage: watch | write <category> <message> | log | clear")
        End Select
    End Sub

    Private Sub m_log_CMAXEventLog(evt_src As String, evt_id As Integer, evt_name As String, evt_time As String, evt_categoryid As Integer) Handles m_log.CMAXEventLog
        Console.WriteLine(evt_time & " " & evt_src & " id " & evt_id & " category " & evt_categoryid & ": " & evt_name)
    End Sub

End Module

' Wraps the "CMAX" Windows event log for COM clients. It forwards each newly written entry as an
' event, and copies the stored entries into a SQL Server log table before clearing them. The
' constructor makes sure the log exists and subscribes to new entries. It also prepares a
' connection, which LogEvents opens and closes itself on each call. LogEvents builds parameterised
' multi-row INSERTs in batches of fifty inside one transaction, and empties the event log only
' after that transaction commits, while ClearLog discards entries without storing them.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None)>
<ComSourceInterfaces(GetType(clsEventLogEvents))>
Public Class clsEventLog
    Implements clsEventLogMethods

    Private m_sqlCnn As SqlConnection

    ''' <summary>
    ''' WithEvents is what lets the Handles clause below receive EntryWritten from this log.
    ''' </summary>
    Private WithEvents m_EventLog As System.Diagnostics.EventLog

    ''' <summary>
    ''' COM clients receive this through clsEventLogEvents, so its signature must match that
    ''' interface's member.
    ''' </summary>
    Public Event CMAXEventLog(evt_src As String, evt_id As Integer, evt_name As String, evt_time As String, evt_categoryid As Integer)

    Public Sub New()
        ' When the log is missing, registering the source "Console" for it creates the log.
        If EventLog.Exists("CMAX") = False Then EventLog.CreateEventSource("Console", "CMAX")
        m_EventLog = New System.Diagnostics.EventLog("CMAX")
        ' Without this, EntryWritten never fires and CMAXEventLog is never raised.
        m_EventLog.EnableRaisingEvents = True
        m_sqlCnn = New SqlConnection
        m_sqlCnn.ConnectionString = "Data Source=.\ELDERIX;Integrated Security=SSPI;Initial Catalog=Axidlog"
    End Sub

    ''' <summary>
    ''' Runs for each entry added to the log, and passes the time on as text in the current
    ''' culture's format.
    ''' </summary>
    Private Sub m_EventLog_EntryWritten(sender As Object, e As System.Diagnostics.EntryWrittenEventArgs) Handles m_EventLog.EntryWritten
        ' InstanceId is a Long holding 32 bits. They are passed on as they stand, so an id with the
        ' high severity bits set comes out negative instead of overflowing CInt.
        RaiseEvent CMAXEventLog(e.Entry.Source, CInt(e.Entry.InstanceId << 32 >> 32), e.Entry.Message, e.Entry.TimeGenerated.ToString, e.Entry.CategoryNumber)
    End Sub

    Public Function LogEvents() As Boolean Implements clsEventLogMethods.LogEvents

        Dim strSql As String = ""
        Dim strVals As String = ""
        Dim rcdcnt As Integer = 0
        Dim rcdtotal As Integer = 0
        Dim sqlTrans As SqlTransaction = Nothing
        Dim strEvent As String = ""
        Dim strTimeE As String = ""
        Dim sqlParams As New List(Of SqlParameter)

        Try

            ' With no entries, no connection is opened and sqlTrans stays Nothing, so the commit
            ' below is skipped.
            If m_EventLog.Entries.Count > 0 Then
                m_sqlCnn.Open()
                ' Every batch is kept or none: a failed one leaves no rows to insert again.
                sqlTrans = m_sqlCnn.BeginTransaction()
                strSql = "INSERT INTO log ([time],[object],action,[type],location,msgNo) VALUES "
                strVals = ""
                For Each evt As System.Diagnostics.EventLogEntry In m_EventLog.Entries
                    strTimeE = Format(evt.TimeGenerated, "yyyy-M-d H:mm:ss")
                    ' Maps known category numbers to a type label; for example, 205 becomes
                    ' "Transaction" and any unlisted number becomes "System".
                    Select Case evt.CategoryNumber
                        Case 204
                            strEvent = "DB Maintenance"
                        Case 205
                            strEvent = "Transaction"
                        Case 223
                            strEvent = "DB Modified"
                        Case Else
                            strEvent = "System"
                    End Select
                    ' Each row gets its own numbered placeholders, so row 3 uses @t3 through @m3
                    ' and names stay unique within one command.
                    strVals = strVals & "(@t" & rcdcnt & ",@o" & rcdcnt & ",@a" & rcdcnt & ",@y" & rcdcnt & ",@l" & rcdcnt & ",@m" & rcdcnt & "),"
                    sqlParams.Add(New SqlParameter("@t" & rcdcnt, strTimeE))
                    sqlParams.Add(New SqlParameter("@o" & rcdcnt, If(evt.Source, "")))
                    sqlParams.Add(New SqlParameter("@a" & rcdcnt, If(evt.Message, "")))
                    sqlParams.Add(New SqlParameter("@y" & rcdcnt, strEvent))
                    sqlParams.Add(New SqlParameter("@l" & rcdcnt, System.Environment.MachineName))
                    ' Stores the full Long InstanceId, not the truncated Integer that the event
                    ' passes on.
                    sqlParams.Add(New SqlParameter("@m" & rcdcnt, evt.InstanceId))
                    rcdcnt += 1
                    rcdtotal += 1
                    ' Fifty rows of six values make 300 parameters per command. With 120 entries,
                    ' two full batches run here and the last 20 go through the block below.
                    If rcdcnt >= 50 Then
                        ' Drops the trailing comma after the last row tuple.
                        strVals = Left(strVals, Len(strVals) - 1)
                        Dim sqlCmd As New SqlCommand(strSql & strVals, m_sqlCnn, sqlTrans)
                        sqlCmd.Parameters.AddRange(sqlParams.ToArray())
                        sqlCmd.ExecuteNonQuery()
                        sqlCmd.Dispose()
                        rcdcnt = 0
                        strVals = ""
                        sqlParams.Clear()
                    End If
                Next
                If rcdcnt > 0 Then
                    strVals = Left(strVals, Len(strVals) - 1)
                    Dim sqlCmd As New SqlCommand(strSql & strVals, m_sqlCnn, sqlTrans)
                    sqlCmd.Parameters.AddRange(sqlParams.ToArray())
                    sqlCmd.ExecuteNonQuery()
                    sqlCmd.Dispose()
                    rcdcnt = 0
                    strVals = ""
                    sqlParams.Clear()
                End If
            End If
            ' This is reached only if every insert succeeded. An empty log is cleared too. Any
            ' exception skips it, keeps the log and returns False. So does an entry written
            ' since the log was read: the rows are not committed, and the next call stores them
            ' with it.
            If m_EventLog.Entries.Count > rcdtotal Then Return False
            If sqlTrans IsNot Nothing Then sqlTrans.Commit()
            m_EventLog.Clear()
            Return True
        Catch
        Finally
            ' Runs on every exit path, including the early Return False, so the connection is not
            ' left open.
            If m_sqlCnn.State = ConnectionState.Open Then m_sqlCnn.Close()
            SqlConnection.ClearAllPools()
        End Try
        ' Reached only when an exception was caught above.
        Return False
    End Function


    ''' <summary>
    ''' Empties the log without storing its entries and returns True whether or not anything was
    ''' removed.
    ''' </summary>
    Public Function ClearLog() As Boolean Implements clsEventLogMethods.ClearLog
        If m_EventLog.Entries.Count > 0 Then
            m_EventLog.Clear()
        End If
        Return True
    End Function

End Class

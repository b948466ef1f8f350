Imports System.IO
Imports System.Threading
Imports EventLogWrapper
Imports Mono.Data.Sqlite
Imports Xunit

''' <summary>
''' Each test has its own folder, holding Mono's file event log and the Axidlog database.
''' </summary>
Public Class EventLogTests

    ''' <summary>
    ''' Each xUnit test runs on a new instance, so each test gets a new random temporary folder, and
    ''' its CMAX log and database start empty.
    ''' </summary>
    Private ReadOnly m_dir As String

    Public Sub New()
        m_dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(m_dir)
        ' Mono's "local:" event log type keeps the logs as files under m_dir, so the CMAX entries
        ' that these tests write and count stay inside this test's folder.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & m_dir)
        Environment.SetEnvironmentVariable("MONO_MANAGED_WATCHER", "1")
        ' SqlConnection opens <Initial Catalog>.db in the folder that SQL_DATA_DIR names, so the
        ' database that LogEvents writes is the Axidlog.db that Query reads.
        Environment.SetEnvironmentVariable("SQL_DATA_DIR", m_dir)
    End Sub

    ''' <summary>
    ''' Runs any SQL on a new connection and returns every result row as an object array; a
    ''' statement that yields no rows returns an empty list, so the same helper creates the table
    ''' and the trigger.
    ''' </summary>
    Private Function Query(sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(m_dir, "Axidlog.db"))
            connection.Open()
            Using command As New SqliteCommand(sql, connection), reader As SqliteDataReader = command.ExecuteReader()
                While reader.Read()
                    ' VB array bounds are inclusive, so an upper bound of FieldCount - 1 gives one
                    ' slot for each column.
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Sub CreateLogTable()
        ' Reads log.sql from the test assembly's folder, so the test output must include that
        ' file.
        Query(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log.sql")))
    End Sub

    Private Function EntryCount() As Integer
        Return New EventLog("CMAX").Entries.Count
    End Function

    ' Called by a trigger on table log: the first time, it writes an entry to CMAX, as another
    ' program may while LogEvents is inserting.
    <SqliteFunction(Name:="write_cmax", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class WriteCMAX
        Inherits SqliteFunction

        ''' <summary>
        ''' Shared, so only the first call of write_cmax writes an entry, however many rows the
        ''' trigger fires for.
        ''' </summary>
        Public Shared Written As Boolean

        Public Overrides Function Invoke(args As Object()) As Object
            If Not Written Then
                Written = True
                EventLog.WriteEntry("Console", "meanwhile", EventLogEntryType.Information, 2, 205)
            End If
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub LogEventsMovesTheEntriesIntoTheLogTableWithTheirCategoryNames()
        CreateLogTable()
        Dim log As New clsEventLog()
        EventLog.WriteEntry("Console", "maintained", EventLogEntryType.Information, 11, 204)
        EventLog.WriteEntry("Console", "posted", EventLogEntryType.Information, 12, 205)
        EventLog.WriteEntry("Console", "modified", EventLogEntryType.Information, 13, 223)
        EventLog.WriteEntry("Console", "started", EventLogEntryType.Information, 14, 7)
        ' The first entry's time in the yyyy-M-d H:mm:ss form, which is what the first row's time
        ' column must read as text.
        Dim time As String = New EventLog("CMAX").Entries(0).TimeGenerated.ToString("yyyy-M-d H:mm:ss")

        Assert.True(log.LogEvents())

        Dim rows As List(Of Object()) = Query("SELECT CAST([time] AS TEXT), [object], action, [type], location, msgNo FROM log ORDER BY rowid")
        Assert.Equal({"DB Maintenance", "Transaction", "DB Modified", "System"}, rows.Select(Function(r) r(3)))
        Assert.Equal({"maintained", "posted", "modified", "started"}, rows.Select(Function(r) r(2)))
        ' The first entry (id 11, category 204) becomes the row (time, "Console", "maintained",
        ' "DB Maintenance", machine name, 11); SQLite returns the integer as a Long, hence 11L.
        Assert.Equal({time, "Console", "maintained", "DB Maintenance", Environment.MachineName, 11L}, rows(0))
        Assert.Equal(0, EntryCount())
    End Sub

    <Fact>
    Public Sub LogEventsMovesMoreThanOneCommandOfEntries()
        CreateLogTable()
        Dim log As New clsEventLog()
        ' 120 entries with ids 0 to 119 must arrive as msgNo in the same order, with none lost.
        For id As Integer = 0 To 119
            EventLog.WriteEntry("Console", "entry " & id, EventLogEntryType.Information, id, 205)
        Next

        Assert.True(log.LogEvents())

        Dim ids As IEnumerable(Of Long) = Query("SELECT msgNo FROM log ORDER BY rowid").Select(Function(r) CLng(r(0)))
        Assert.Equal(Enumerable.Range(0, 120).Select(Function(id) CLng(id)), ids)
        Assert.Equal(0, EntryCount())
    End Sub

    <Fact>
    Public Sub LogEventsKeepsTheLogWhenAnEntryIsWrittenWhileItInserts()
        CreateLogTable()
        SqliteFunction.RegisterFunction(GetType(WriteCMAX))
        ' After each insert into log, the trigger calls write_cmax, so a second CMAX entry appears
        ' while LogEvents is still running.
        Query("CREATE TRIGGER meanwhile AFTER INSERT ON log BEGIN SELECT write_cmax(); END")
        Dim log As New clsEventLog()
        EventLog.WriteEntry("Console", "first", EventLogEntryType.Information, 1, 204)

        ' The first run answers False, and both entries stay in CMAX while log stays empty. The
        ' second run finds Written already True, moves the two entries in order and clears CMAX.
        Assert.False(log.LogEvents())
        Assert.Equal(2, EntryCount())
        Assert.Empty(Query("SELECT * FROM log"))
        Assert.True(log.LogEvents())
        Assert.Equal({"first", "meanwhile"}, Query("SELECT action FROM log ORDER BY rowid").Select(Function(r) r(0)))
        Assert.Equal(0, EntryCount())
    End Sub

    <Fact>
    Public Sub LogEventsWithNoLogTableAnswersFalseAndKeepsTheEntries()
        ' CreateLogTable is not called, so log does not exist.
        Dim log As New clsEventLog()
        EventLog.WriteEntry("Console", "kept", EventLogEntryType.Information, 1, 204)

        Assert.False(log.LogEvents())
        Assert.Equal(1, EntryCount())
    End Sub

    <Fact>
    Public Sub ClearLogEmptiesTheLog()
        Dim log As New clsEventLog()
        EventLog.WriteEntry("Console", "cleared", EventLogEntryType.Information, 1, 204)

        Assert.True(log.ClearLog())
        Assert.Equal(0, EntryCount())
    End Sub

    <Fact>
    Public Sub CMAXEventLogFiresWithTheWrittenEntry()
        Dim log As New clsEventLog()
        ' The event can be raised on another thread, so the test waits on this signal for up to 10
        ' seconds before reading fields.
        Dim fired As New ManualResetEventSlim()
        Dim fields As Object() = Nothing
        AddHandler log.CMAXEventLog,
            Sub(evt_src, evt_id, evt_name, evt_time, evt_categoryid)
                fields = {evt_src, evt_id, evt_name, evt_time, evt_categoryid}
                fired.Set()
            End Sub

        EventLog.WriteEntry("Console", "watched", EventLogEntryType.Warning, 42, 223)

        Assert.True(fired.Wait(TimeSpan.FromSeconds(10)))
        Dim entry As EventLogEntry = New EventLog("CMAX").Entries(0)
        ' evt_time is compared with TimeGenerated.ToString() in the current culture's default
        ' format.
        Assert.Equal({"Console", 42, "watched", entry.TimeGenerated.ToString(), 223}, fields)

        ' An id with the high severity bits set comes as the same 32 bits.
        fired.Reset()
        ' The instance id 0xC0000001 has the high severity bits set. The Integer literal
        ' &HC0000001 equals -1073741823, so evt_id carries the low 32 bits as a signed value.
        EventLog.WriteEvent("Console", New EventInstance(&HC0000001L, 223), "severe")
        Assert.True(fired.Wait(TimeSpan.FromSeconds(10)))
        Assert.Equal({"Console", &HC0000001, "severe"}, fields.Take(3))
    End Sub

End Class

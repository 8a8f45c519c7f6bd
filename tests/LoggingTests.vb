Imports System.Collections.Concurrent

Public Class LoggingTests
    Implements IDisposable

    ''' <summary>
    ''' A ConcurrentQueue is used because Received may be called off the test thread while the
    ''' assertions read from it.
    ''' </summary>
    Private ReadOnly lstReceived As New ConcurrentQueue(Of LogEntry)

    Private Sub Received(ByVal lst As List(Of LogEntry))
        For Each le In lst
            lstReceived.Enqueue(le)
        Next
    End Sub

    ''' <summary>
    ''' xUnit builds and disposes a fresh instance for each test. Clearing the handler stops the
    ''' process-wide log queue from writing into this test's database or calling back into a
    ''' finished test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Logging.LogQueueHandler.SetLogProcessedHandler(Nothing, Nothing, "")
    End Sub

    <Fact>
    Public Sub QueuedEntriesAreWrittenToServerLogsAndHandedOnWithTheirIds()
        Dim db As New TestDb()
        Dim sTag = Guid.NewGuid().ToString("N")
        ' These entries are queued before any handler is set and are processed once it is. The
        ' guid tag separates this test's entries from anything else still in the queue.
        Logging.AddToDatabaseLog("error " & sTag, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Logging.AddToDatabaseLog("warning " & sTag, LOG_TYPE.WARNING, LOG_SOURCE.RFID)
        Logging.AddToDatabaseLog("info " & sTag, LOG_TYPE.INFO, LOG_SOURCE.DATA_MANAGER)
        Logging.LogQueueHandler.SetLogProcessedHandler(AddressOf Received, New Database(db.sConnString, "System.Data.SQLite"), db.sDir)

        Assert.True(TestDb.WaitFor(Function() lstReceived.Where(Function(le) le.sMsg.EndsWith(sTag)).Count() = 3))
        Dim dt = db.Query("SELECT id, source, type, data, acknowledged FROM server_logs WHERE data LIKE @p0 ORDER BY id", "%" & sTag)
        ' ERROR is stored with acknowledged False, while WARNING and INFO are stored as True. The
        ' source and type columns hold the numeric codes listed.
        Assert.Equal({"1 1 False error", "3 2 True warning", "4 4 True info"},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) r("source") & " " & r("type") & " " & r("acknowledged") & " " & r("data").ToString().Split(" "c)(0)))
        For Each le In lstReceived.Where(Function(e) e.sMsg.EndsWith(sTag))
            ' Each entry handed on carries in iID the id its row received, so the handler sees the
            ' ids that the insert assigned.
            Assert.Equal(CLng(le.iID), dt.Select("data = '" & le.sMsg & "'")(0)("id"))
        Next
    End Sub

    <Fact>
    Public Sub AnEntryThatCannotBeStoredHoldsBackNoOtherEntry()
        Dim db As New TestDb(False)
        ' The schema is edited so data over 60 characters is rejected. "before " plus the
        ' 32-character tag is 39 characters, and "after " plus the tag is 38. The middle entry is
        ' 9 + 32 + 30 = 71, so it is the only one that fails.
        db.Exec(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")).Replace("    data TEXT,", "    data TEXT CHECK (length(data) <= 60),"))
        Dim sTag = Guid.NewGuid().ToString("N")
        Logging.AddToDatabaseLog("before " & sTag, LOG_TYPE.INFO, LOG_SOURCE.SERVICE)
        Logging.AddToDatabaseLog("too long " & sTag & New String("x"c, 30), LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Logging.AddToDatabaseLog("after " & sTag, LOG_TYPE.INFO, LOG_SOURCE.SERVICE)
        Logging.LogQueueHandler.SetLogProcessedHandler(AddressOf Received, New Database(db.sConnString, "System.Data.SQLite"), db.sDir)

        ' Waiting for the last entry shows that the queue went on past the one that failed.
        Assert.True(TestDb.WaitFor(Function() lstReceived.Any(Function(le) le.sMsg = "after " & sTag)))
        ' The rejected entry is neither handed on nor stored, and the other two keep their order.
        Assert.Equal({"before " & sTag, "after " & sTag}, lstReceived.Where(Function(le) le.sMsg.Contains(sTag)).Select(Function(le) le.sMsg))
        Assert.Equal({"before " & sTag, "after " & sTag}, db.Query("SELECT data FROM server_logs ORDER BY id").Rows.Cast(Of DataRow).Select(Function(r) r("data").ToString()))
    End Sub

    <Fact>
    Public Sub AFailedInsertGoesToTheFileLogAndTheEntryIsWrittenOnceTheTableIsThere()
        ' Here no schema is applied, so server_logs does not exist and the insert fails.
        Dim db As New TestDb(False)
        Dim sTag = Guid.NewGuid().ToString("N")
        Logging.AddToDatabaseLog("kept " & sTag, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
        Logging.LogQueueHandler.SetLogProcessedHandler(AddressOf Received, New Database(db.sConnString, "System.Data.SQLite"), db.sDir)

        ' The failure is written to a daily file under log/yyyy_MM_dd in the folder given to
        ' SetLogProcessedHandler.
        Dim sLogFile = IO.Path.Combine(db.sDir, "log", Format(Now, "yyyy_MM_dd"), "LOG-" & Format(Now, "yyyy-MM-dd") & ".txt")
        Assert.True(TestDb.WaitFor(Function() IO.File.Exists(sLogFile) AndAlso IO.File.ReadAllText(sLogFile).Contains(sTag)))
        Assert.Contains("no such table: server_logs", IO.File.ReadAllText(sLogFile))
        ' Nothing is handed on while the insert keeps failing.
        Assert.Empty(lstReceived)

        ' Once the table exists, the held entry is retried without being queued again, and it is
        ' stored exactly once.
        db.Exec(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        Assert.True(TestDb.WaitFor(Function() lstReceived.Any(Function(le) le.sMsg = "kept " & sTag)))
        Assert.Equal(1, db.Query("SELECT id FROM server_logs WHERE data = @p0", "kept " & sTag).Rows.Count)
    End Sub
End Class

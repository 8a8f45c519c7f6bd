Imports System.Data.Common
Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' This code is, and must remain, identical in both Xpress and Xpress Server.
'''
''' It handles the actual queuing and storage of log files in a database
''' and passing them off to the logging subsystem in a compart.
''' 
''' Objective - rather than taking the overhead of a log message essentially being 
''' an atomic operation on Xpress elements, this encapsulation makes it an asynchronous event in a thread better suited
''' for such.
''' </summary>
Public Module Logging
    ''' <summary>
    ''' Returns as soon as the entry is queued. The database write happens later on the timer
    ''' thread.
    ''' </summary>
    Public Sub AddToDatabaseLog(ByVal sMsg As String, ByVal iType As LOG_TYPE, ByVal iSource As LOG_SOURCE)
        LogQueueHandler.AddToDatabaseLog(sMsg, iType, iSource)
    End Sub

    ''' <summary>
    ''' The timer callback is the only code that dequeues. bProcessing keeps at most one
    ''' callback inside a batch at a time, and the peek-then-dequeue sequence depends on that.
    ''' </summary>
    Public Class LogQueueHandler
        Public Delegate Sub LogProcessedDelegate(ByVal lst As List(Of LogEntry))

        Public Shared LogProcessedHandler As LogProcessedDelegate = Nothing
        Private Shared m_db As Database = Nothing
        Private Shared m_sDataPathForLogFiles As String = ""
        Private Shared logQueue As New ConcurrentQueue(Of LogEntry)
        Private Shared tmr_logQueue As System.Threading.Timer = Nothing
        Private Shared cmd_ServerLogInsert As DbCommand = Nothing

        ''' <summary>
        ''' Read and written only under SyncLock tmr_logQueue. Every exit from
        ''' ProcessNextLogQueueIfPossible after it is set must clear it, or no later batch ever
        ''' runs.
        ''' </summary>
        Private Shared bProcessing As Boolean = False

        Public Shared Sub AddToDatabaseLog(ByVal sMsg As String, ByVal iType As LOG_TYPE,
                                 ByVal iSource As LOG_SOURCE)

            'Add to queue
            logQueue.Enqueue(New LogEntry(iType, sMsg, iSource))

        End Sub

        ''' <summary>
        ''' Initializes the static class and hte log processing subsystems.
        ''' </summary>
        Shared Sub New()
            'Add log file timer
            If tmr_logQueue Is Nothing Then
                ' Fires every 100 ms on a thread-pool thread, starting 100 ms after the class
                ' is first used, and keeps running for the life of the process.
                tmr_logQueue = New System.Threading.Timer(AddressOf ProcessNextLogQueueIfPossible, Nothing, 100, 100)
            End If
        End Sub

        ' Module level variables to save the delegate and the object 
        ' The log file is processed - generally the database is updated - and the Presenter is informed
        ' so that it can make appropriate updates to the UI and possibly obtain the corresponding database info (e..g if there were
        ' log messages added about a particular workstation, it can inform such workstation subsystem that new messages have been logged and inform the UI)
        Public Shared Sub SetLogProcessedHandler(ByVal lp As LogProcessedDelegate, ByVal db As Database, ByVal sDataPathForLogFiles As String)
            ' Until a non-null db is supplied here, each tick exits early and entries pile up
            ' in the queue. They are written on the first tick afterwards.
            m_sDataPathForLogFiles = sDataPathForLogFiles
            m_db = db
            LogProcessedHandler = lp
        End Sub

        'Get next log file and save to db, then raise event
        Private Shared Sub ProcessNextLogQueueIfPossible(ByVal oret As Object)
            ' A tick that arrives while the previous batch is still running exits at once
            ' instead of waiting.
            SyncLock tmr_logQueue
                If bProcessing = True Then Exit Sub
                bProcessing = True
            End SyncLock

            If m_db Is Nothing Then
                SyncLock tmr_logQueue
                    bProcessing = False
                End SyncLock
                Exit Sub
            End If

            Dim bCommit As Boolean = True
            Dim conn As DbConnection = Nothing
            Dim trans As DbTransaction = Nothing
            Dim lst As New List(Of LogEntry)
            'Queue the log messages to be processed for a maximum of this many messages.
            'This is to help avoid the scenario this runs faster than messages are added 
            'to the queue resulting in just a max of one message processed, rather than building
            'up a batch and processing a batch. This way we should always be able to realistically
            'empty the queue after processing no matter how fast messages are added to the queue.
            ' This snapshot of the count bounds the batch, so entries queued during this run
            ' wait for the next tick.
            Dim iCount = logQueue.Count

            If iCount = 0 Then
                SyncLock tmr_logQueue
                    bProcessing = False
                End SyncLock
                Exit Sub
            End If
            Try
                conn = m_db.CreateDbConnection("")
                conn.Open()
                trans = conn.BeginTransaction()

                Dim i = 0
                ' The batch stops at the first failed insert. That entry moves to the back of
                ' the queue, and the entries stored before it are committed.
                While i < iCount AndAlso bCommit
                    Dim le As LogEntry = Nothing
                    If Not logQueue.TryPeek(le) Then
                        'No more to process
                        System.Threading.Thread.Sleep(100)
                        Continue While
                    Else
                        bCommit = ProcessLogQueueMessage(le, conn, trans)
                        If bCommit Then
                            ' The entry is only peeked before the insert, so a failed file log
                            ' write leaves it queued. The spin below removes that same entry,
                            ' because nothing else dequeues.
                            lst.Add(le)
                        End If
                        While Not logQueue.TryDequeue(le)
                            'Do nothing intentionally
                        End While
                        'A failed insert is already in the file log; it is tried again after the later entries
                        If Not bCommit Then logQueue.Enqueue(le)
                    End If

                    i += 1
                End While
            Catch ex As Exception
                bCommit = False
            Finally
                ' Errors from Commit or Rollback are caught so that the connection is still
                ' closed and bProcessing is still cleared. A failed commit stored nothing, so its
                ' entries are queued again and not handed on.
                If Not trans Is Nothing Then
                    Try
                        If lst.Count > 0 Then
                            trans.Commit()
                        Else
                            trans.Rollback()
                        End If
                        trans.Dispose()
                        trans = Nothing
                    Catch ex As Exception
                        lst.ForEach(AddressOf logQueue.Enqueue)
                        lst.Clear()
                    End Try
                End If
                If conn IsNot Nothing Then
                    If conn.State = ConnectionState.Open Then
                        conn.Close()
                    End If
                    conn.Dispose()
                End If
            End Try

            ' The handler runs on the timer's thread-pool thread after the connection is
            ' closed, so UI code it reaches must marshal to its own thread.
            If lst.Count > 0 Then
                If Not LogProcessedHandler Is Nothing Then
                    LogProcessedHandler.Invoke(lst)
                End If
            End If
            SyncLock tmr_logQueue
                bProcessing = False
            End SyncLock
        End Sub

        Private Shared Function ProcessLogQueueMessage(ByRef le As LogEntry, ByVal conn As DbConnection, ByVal trans As DbTransaction) As Boolean
            Dim bRet As Boolean = False
            Try
                ' Built once and reused by every later batch. Connection and Transaction are
                ' reassigned on each call because every batch opens a new connection.
                If cmd_ServerLogInsert Is Nothing Then
                    cmd_ServerLogInsert = m_db.NewDbCommand("INSERT INTO server_logs (source,type,data,acknowledged,updated_at,created_at) VALUES(@source,@type,@data,@acknowledged,@updated_at,@created_at)", conn)
                    cmd_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("source", DbType.Int32, Nothing))
                    cmd_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("type", DbType.Int32, Nothing))
                    cmd_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("data", DbType.String, Nothing))
                    cmd_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("acknowledged", DbType.Boolean, Nothing))
                    cmd_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("updated_at", DbType.DateTime, Nothing))
                    cmd_ServerLogInsert.Parameters.Add(m_db.NewDbParameter("created_at", DbType.DateTime, Nothing))

                End If
                cmd_ServerLogInsert.Connection = conn
                cmd_ServerLogInsert.Transaction = trans
                cmd_ServerLogInsert.Parameters("source").Value = le.iSource
                cmd_ServerLogInsert.Parameters("type").Value = le.iType
                cmd_ServerLogInsert.Parameters("data").Value = le.sMsg
                ' Errors are stored unacknowledged; warnings and info are stored already
                ' acknowledged.
                If le.iType = LOG_TYPE.ERROR Then
                    cmd_ServerLogInsert.Parameters("acknowledged").Value = False
                Else
                    cmd_ServerLogInsert.Parameters("acknowledged").Value = True
                End If
                cmd_ServerLogInsert.Parameters("updated_at").Value = le.updated_at
                cmd_ServerLogInsert.Parameters("created_at").Value = le.created_at

                cmd_ServerLogInsert.ExecuteNonQuery()
                ' Runs on the same connection and transaction as the insert just made.
                le.iID = m_db.ExecuteScalarQuery(m_db.SQL_LAST_INSERTED_IDENTITY(), "", conn, trans, "")
                bRet = True
            Catch ex As Exception
                Dim sMsg As String = "Error adding to log file:" + ex.Message.ToString + vbCrLf + LogEntry.GetLogSourceName(le.iSource) + " " + LogEntry.GetLogTypeName(le.iType) + vbCrLf + le.sMsg
                ' AddToFileLog rethrows its own failures. A failed file write therefore
                ' escapes this Catch and reaches the caller's Catch, which ends the batch
                ' with the entry still at the head of the queue.
                AddToFileLog(sMsg)
                bRet = False
            End Try
            Return bRet
        End Function

        ''' <summary>
        ''' Appends one timestamped line to sDir + sFile. An empty sDir or sFile is replaced by
        ''' a default and handed back through the ByRef argument. On failure, sErr gets the
        ''' message and the exception is rethrown.
        ''' </summary>
        Private Shared Function AddToFileLog(ByVal sMsg As String, Optional ByRef sFile As String = "",
                             Optional ByRef sDir As String = "", Optional ByRef sErr As String = "",
                              Optional ByRef boolDebugPrint As Boolean = True, Optional ByRef bAddDirDepth As Boolean = True,
                              Optional ByRef sDateFormat As String = "yyyy_MM_dd") As Boolean
            'Adds a message sMsg to the file sFile in directory sDir
            'If file and directory are not specified, uses a "log" sub directory of the data path (with a date sub directory)
            'and a default LOG-yyyy-MM-dd.txt file name
            Try

                'If no directory is given, use the log directory under the data path
                If sDir = "" Then
                    Dim sDateSubDir As String = ""
                    If bAddDirDepth Then
                        sDateSubDir = Format(Now(), sDateFormat) + "\"
                    End If
                    ' Example: data path "C:\Data\" gives "C:\Data\log\" plus the date
                    ' directory. Dashes in the date directory become path separators, so a
                    ' format of "yyyy-MM-dd" nests year\month\day, while the default
                    ' "yyyy_MM_dd" stays one level deep.
                    sDir = (m_sDataPathForLogFiles + "\log\").Replace("\\", "\") + sDateSubDir.Replace("-", "\")
                End If

                If Not System.IO.Directory.Exists(sDir) Then System.IO.Directory.CreateDirectory(sDir)
                ' The default file name always uses dashes, whatever sDateFormat is.
                If sFile = "" Then sFile = "LOG" + "-" + Format(Now(), "yyyy-MM-dd") + ".txt"

                ' True opens the file for appending and creates it if it does not exist.
                Using sLogFile As System.IO.StreamWriter = New System.IO.StreamWriter(sDir + sFile, True)

                    sLogFile.WriteLine((Format(Now(), "yyyy-MM-dd.HH:mm:ss") + ": " + sMsg))
                    sLogFile.Close()
                End Using
                AddToFileLog = True
            Catch ex As Exception
                sErr = ex.Message
                Throw ex
            End Try

        End Function
    End Class
End Module

Imports System.Data.Common

''' <summary>
''' The README example: Example.exe folder host
''' </summary>
Module Program
    ''' <summary>
    ''' Counts the entries PrintLogEntries has printed. It is raised with Interlocked because the
    ''' handler may run off the main thread, and Main polls it in step 7.
    ''' </summary>
    Private iEntriesPrinted As Integer = 0

    ''' <summary>
    ''' This is the handler given to the log queue in step 3. It gets batches of entries the queue
    ''' has stored and prints each one with its row id and readable type and source names.
    ''' </summary>
    Private Sub PrintLogEntries(ByVal lst As List(Of LogEntry))
        For Each le In lst
            Console.WriteLine("log entry {0} stored in server_logs: {1} from {2}: {3}", le.iID, LogEntry.GetLogTypeName(le.iType), LogEntry.GetLogSourceName(le.iSource), le.sMsg)
            Threading.Interlocked.Increment(iEntriesPrinted)
        Next
    End Sub

    ''' <summary>
    ''' Each statement gets a connection of its own, and the connection is disposed together with
    ''' the command. Parameter names must match the @ placeholders in sSQL, because the parameters
    ''' are attached exactly as given.
    ''' </summary>
    Private Sub Exec(ByVal db As cDb, ByVal sSQL As String, ParamArray oParams() As DbParameter)
        Using conn As DbConnection = db.CreateDbConnection("")
            conn.Open()
            Using cmd As DbCommand = db.NewDbCommand(sSQL, conn)
                cmd.Parameters.AddRange(oParams)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Validate refuses a login by throwing, so a normal return means acceptance. Only then is
    ''' GetLoginInfo asked for the role. Any exception at all is printed as a refusal.
    ''' </summary>
    Private Sub TryLogin(ByVal auth As cXPEUserAuthentication, ByVal sLogin As String, ByVal sPassword As String)
        Try
            auth.Validate(sLogin, sPassword)
            Dim role = auth.GetLoginInfo(sLogin)
            Console.WriteLine("login {0}/{1}: accepted as {2} (user id {3}, admin {4}, can edit {5})", sLogin, sPassword, role.GetName(), role.UserID(), role.IsAdmin(), role.CanEdit())
        Catch ex As Exception
            Console.WriteLine("login {0}/{1}: refused ({2}: {3})", sLogin, sPassword, ex.GetType().Name, ex.Message)
        End Try
    End Sub

    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: Example.exe <data folder> <service host>")
            Return 1
        End If
        ' A full path keeps the database file and the folder given to the log queue in one
        ' absolute place, whatever the working directory is.
        Dim sDir = IO.Path.GetFullPath(args(0))
        Dim sDbFile = IO.Path.Combine(sDir, "xpressentry.db")
        IO.Directory.CreateDirectory(sDir)
        ' Starting with no file lets schema.sql create every table anew. It also gives the Guard
        ' role id 1, which the user insert below hardcodes as role_id.
        If IO.File.Exists(sDbFile) Then IO.File.Delete(sDbFile)
        Dim sConnString = "Data Source=" & sDbFile

        ' 1. The database, from the shipped schema.
        Dim db As New cDbXPressEntry(sConnString, cDb.GetDbConnNameType("SQLite"))
        ' schema.sql is read from beside the executable, not from the data folder, and the whole
        ' script is run as a single command.
        Exec(db, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        Console.WriteLine("1. created {0} from schema.sql", sDbFile)

        ' 2. A role that may log in, and a user with a salted password.
        Exec(db, "INSERT INTO roles (name, is_admin, can_edit_records, can_enter_exit_users, can_login, can_login_guard_app) VALUES ('Guard', 0, 0, 1, 1, 1)")
        ' The salt comes from the login. CreateSaltedPass combines it with the plain password, and
        ' the stored pair is what lets Validate accept "s3cret" in step 4.
        Dim sSalt = cDbXPressEntry.CreateSalt("jdoe")
        Exec(db, "INSERT INTO users (login, salt, crypted_password, first_name, last_name, mi, role_id) VALUES (@login, @salt, @crypted_password, 'John', 'Doe', 'Q', 1)",
             db.NewDbParameter("login", DbType.String, "jdoe"), db.NewDbParameter("salt", DbType.String, sSalt),
             db.NewDbParameter("crypted_password", DbType.String, cDbXPressEntry.CreateSaltedPass(sSalt, "s3cret")))
        Console.WriteLine("2. added role Guard and user jdoe, salt {0}", sSalt)

        ' 3. The log queue writes to this database and prints what it stored.
        Logging.LogQueueHandler.SetLogProcessedHandler(AddressOf PrintLogEntries, db, sDir)
        Logging.AddToDatabaseLog("README example started", LOG_TYPE.INFO, LOG_SOURCE.SERVICE)
        Console.WriteLine("3. log queue handed the database; an INFO entry queued")

        ' 4. The service's login check, as the service host calls it.
        Dim auth As New cXPEUserAuthentication(TimeSpan.FromMinutes(5), AddressOf Logging.AddToDatabaseLog, sConnString, "SQLite")
        Console.Write("4. ")
        TryLogin(auth, "jdoe", "s3cret")
        Console.Write("4. ")
        ' The wrong password is refused, and that refusal produces the second log entry.
        TryLogin(auth, "jdoe", "wrong")

        ' 5. The user back as a record.
        Dim sErr = ""
        ' sErr receives any error text. Rows(0) below assumes the jdoe row exists, which step 2
        ' guarantees.
        Dim dt = db.GetDataTableBySQL("SELECT * FROM users WHERE login = @login", New List(Of DbParameter) From {db.NewDbParameter("login", DbType.String, "jdoe")}, Nothing, Nothing, sErr)
        Console.WriteLine("5. UserData.full_name: {0}", New UserData(dt.Rows(0)).full_name())

        ' 6. The SDK client.
        Dim client As New XPressEntrySDKServiceInterface.XPressEntrySDKServiceInterface(args(1), "jdoe", "s3cret", "README example")
        Try
            Dim lst = client.FindDataObjects(XPEDataTypes.UserData, "", 10, 0, "", sErr)
            Console.WriteLine("6. FindDataObjects on {0}: {1} records, error '{2}'", args(1), lst.Count, sErr)
        Catch ex As Exception
            Console.WriteLine("6. FindDataObjects on {0}: {1}: {2}", args(1), ex.GetType().FullName, ex.Message)
        End Try

        ' 7. The INFO entry and the refused login's ERROR entry.
        Dim sw = Stopwatch.StartNew()
        ' Waits at most ten seconds for both entries (INFO and ERROR). If fewer arrive, the count
        ' printed shows how many did, and Main still returns 0.
        While iEntriesPrinted < 2 AndAlso sw.ElapsedMilliseconds < 10000
            Threading.Thread.Sleep(50)
        End While
        Console.WriteLine("7. {0} log entries printed; done", iEntriesPrinted)
        Return 0
    End Function
End Module

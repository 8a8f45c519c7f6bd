Imports System.Data.Common

''' <summary>
''' The validator's caches of good and failed logins are shared by every instance, so each case
''' logs in under its own user name.
''' </summary>
Public Class LoginTests
    ''' <summary>
    ''' xUnit constructs this class anew for every test, so each test gets an empty database of its
    ''' own.
    ''' </summary>
    Private ReadOnly db As New TestDb()
    Private ReadOnly lstLogged As New List(Of String)

    Public Sub New()
        ' The role ids are explicit so that AddUser can refer to them. Viewer is the only role
        ' without guard app, edit or admin rights.
        db.Exec("INSERT INTO roles (id, name, is_admin, can_edit_records, can_enter_exit_users, can_login, can_login_guard_app) VALUES (1, 'Guard', 0, 0, 1, 1, 1), (2, 'Viewer', 0, 0, 0, 1, 0), (3, 'Admin', 1, 1, 1, 1, 1)")
    End Sub

    ''' <summary>
    ''' The value db.Exec returns is used as the new user's id. A sDeletedAt of Nothing is stored as
    ''' NULL, which leaves the user usable; any value marks the user deleted.
    ''' </summary>
    Private Function AddUser(ByVal sLogin As String, ByVal sPassword As String, ByVal iRoleID As Integer, Optional ByVal sDeletedAt As Object = Nothing) As Long
        Dim sSalt = cDbXPressEntry.CreateSalt(sLogin)
        Return db.Exec("INSERT INTO users (login, salt, crypted_password, first_name, last_name, mi, role_id, deleted_at) VALUES (@p0, @p1, @p2, 'John', 'Doe', 'Q', @p3, @p4)",
                       sLogin, sSalt, cDbXPressEntry.CreateSaltedPass(sSalt, sPassword), iRoleID, If(sDeletedAt, DBNull.Value))
    End Function

    ''' <summary>
    ''' An Optional TimeSpan can only default to Nothing, which is TimeSpan.Zero. That value is
    ''' turned into five minutes here, so a zero cache time cannot be requested.
    ''' </summary>
    Private Function NewValidator(Optional ByVal tsCache As TimeSpan = Nothing) As cXPEUserAuthentication
        If tsCache = TimeSpan.Zero Then tsCache = TimeSpan.FromMinutes(5)
        ' The log callback records "TYPE: message" strings in lstLogged, so tests can check what
        ' the validator reported.
        Return New cXPEUserAuthentication(tsCache, Sub(sMsg, iType, iSource) lstLogged.Add(iType.ToString() & ": " & sMsg), db.sConnString, "SQLite")
    End Function

    ''' <summary>
    ''' A refusal is the 401 WebFaultException. Mono 6.8 has no such type and throws a
    ''' TypeLoadException that names it instead, so the type is checked by name only.
    ''' </summary>
    Private Shared Sub AssertRefused(ByVal validate As Action)
        ' ThrowsAny also accepts derived types, so the exact type is checked by name afterwards.
        Dim ex = Assert.ThrowsAny(Of Exception)(validate)
        If TypeOf ex Is TypeLoadException Then
            Assert.Contains("System.ServiceModel.Web.WebFaultException", ex.Message)
        Else
            Assert.Equal("System.ServiceModel.Web.WebFaultException", ex.GetType().FullName)
            ' ex is typed as Exception here, so the status code is read from Exception.Data under
            ' the key HttpStatusCode.
            Assert.Equal(Net.HttpStatusCode.Unauthorized, ex.Data("HttpStatusCode"))
        End If
    End Sub

    <Fact>
    Public Sub TheRightPasswordLogsInAndGivesTheRoleData()
        Dim iUserID = AddUser("guard1", "s3cret", 1)
        Dim auth = NewValidator()

        auth.Validate("guard1", "s3cret")

        Dim role = auth.GetLoginInfo("guard1")
        ' GetName formats the name as last name, first name, then middle initial.
        Assert.Equal("Doe, John Q", role.GetName())
        ' UserID is an Integer, while Exec returned a Long.
        Assert.Equal(CInt(iUserID), role.UserID())
        ' These are the flags of role 1, the Guard role that the user was given.
        Assert.Equal({False, False, True, True, True}, {role.is_admin, role.can_edit_records, role.can_enter_exit_users, role.can_login, role.can_login_guard_app})
    End Sub

    <Fact>
    Public Sub RefusedLoginsAndTheOtherWaysIn()
        AddUser("guard2", "s3cret", 1)
        Dim iNtUser = AddUser("guard3", "s3cret", 1)
        db.Exec("INSERT INTO users_ntids (user_id, ntid, sid) VALUES (@p0, 'CORP\guard3', 'S-1-5-21-42')", iNtUser)
        AddUser("viewer1", "s3cret", 2)
        AddUser("gone1", "s3cret", 1, "2026-01-01 00:00:00")
        Dim auth = NewValidator()

        AssertRefused(Sub() auth.Validate("guard2", "wrong"))
        ' The refusal is logged as an ERROR with the login name followed by a trailing space.
        Assert.Contains("ERROR: Error Logging in User: guard2 ", lstLogged)
        ' A refused login leaves no login info behind.
        Assert.Null(auth.GetLoginInfo("guard2"))
        ' A role without guard app, edit or admin rights may not log in to the service.
        AssertRefused(Sub() auth.Validate("viewer1", "s3cret"))
        ' A set deleted_at refuses the login even with the right password.
        AssertRefused(Sub() auth.Validate("gone1", "s3cret"))
        ' The NT id with the SID as password.
        auth.Validate("CORP\guard3", "S-1-5-21-42")
        Assert.Equal("Doe, John Q", auth.GetLoginInfo("CORP\guard3").GetName())
        ' Without a connection string no login can be checked, so none passes.
        Dim authNoDb As New cXPEUserAuthentication(TimeSpan.FromMinutes(5), Sub(sMsg, iType, iSource) lstLogged.Add(sMsg), "", "SQLite")
        AssertRefused(Sub() authNoDb.Validate("nobody", "anything"))
    End Sub

    <Fact>
    Public Sub AGoodLoginIsCachedUntilItsTimeIsOverOrItIsRemoved()
        AddUser("cached1", "s3cret", 1)
        AddUser("cached2", "s3cret", 1)
        ' The 700 ms cache time is shorter than the 800 ms sleep below.
        Dim auth = NewValidator(TimeSpan.FromMilliseconds(700))
        auth.Validate("cached1", "s3cret")
        auth.Validate("cached2", "s3cret")

        ' From here the database has no users, so only the cache lets a login pass.
        auth.UpdateDBInfo(New TestDb().sConnString, "SQLite")
        ' This login passes on the cache alone. The next line shows that the cache compares the
        ' password too.
        auth.Validate("cached1", "s3cret")
        AssertRefused(Sub() auth.Validate("cached1", "other"))
        ' Removing a cached login forces a database check, which now fails.
        auth.RemoveAuthenticatedUser("cached2")
        AssertRefused(Sub() auth.Validate("cached2", "s3cret"))
        ' 800 ms is past the 700 ms cache time, so cached1's entry has expired.
        Threading.Thread.Sleep(800)
        AssertRefused(Sub() auth.Validate("cached1", "s3cret"))
    End Sub

    <Fact>
    Public Sub MoreThanTwentyFailedAttemptsRefuseTheRightPasswordUntilTheirTimeIsOver()
        AddUser("tries1", "s3cret", 1)
        AddUser("tries2", "s3cret", 1)
        ' The three-second window governs both the cached logins and the count of failed attempts.
        Dim auth = NewValidator(TimeSpan.FromSeconds(3))
        auth.Validate("tries2", "s3cret")
        ' 21 wrong tries for each login is one more than the 20 allowed.
        For i = 1 To 21
            AssertRefused(Sub() auth.Validate("tries1", "wrong"))
            AssertRefused(Sub() auth.Validate("tries2", "wrong"))
        Next

        AssertRefused(Sub() auth.Validate("tries1", "s3cret"))
        Assert.Contains("ERROR: Auth Failed more than 20 times:tries1", lstLogged)
        ' A login still cached with the right password clears the failed attempts.
        auth.Validate("tries2", "s3cret")
        ' tries1 was never cached, so it stays blocked.
        AssertRefused(Sub() auth.Validate("tries1", "s3cret"))
        ' 3100 ms is past the 3 s window, so tries1's failures have expired and the right password
        ' passes from the database.
        Threading.Thread.Sleep(3100)
        auth.Validate("tries1", "s3cret")
    End Sub

    <Fact>
    Public Sub TheLoggedInUserComesFromTheFirstAdminOrTheSID()
        AddUser("guard4", "s3cret", 1)
        Dim iAdmin = AddUser("admin1", "s3cret", 3)
        Dim iSidUser = AddUser("guard5", "s3cret", 1)
        db.Exec("INSERT INTO users_ntids (user_id, ntid, sid) VALUES (@p0, 'CORP\guard5', 'S-1-5-21-7')", iSidUser)
        Dim dbXPE As New cDbXPressEntry(db.sConnString, cDb.GetDbConnNameType("SQLite"))

        ' LoggedInUser is shared state, so each SetLoggedIn replaces the previous login.
        LoggedInUser.SetLoggedIn(dbXPE.GetDataTableBySQL(SQL_USERS_LOGIN_FIRST_ADMIN(), Nothing, Nothing, Nothing, "").Rows(0))
        Assert.Equal({"Doe, John Q", CStr(iAdmin), "True True True True"},
                     {LoggedInUser.GetName(), CStr(LoggedInUser.UserID()), LoggedInUser.IsAdmin() & " " & LoggedInUser.CanView() & " " & LoggedInUser.CanEdit() & " " & LoggedInUser.CanEnterExit()})

        Dim lstParams As New List(Of DbParameter) From {dbXPE.NewDbParameter("sid", DbType.String, "S-1-5-21-7")}
        ' The parameter name sid must match the placeholder in the SID query.
        LoggedInUser.SetLoggedIn(dbXPE.GetDataTableBySQL(SQL_USERS_LOGIN_FROM_SID(), lstParams, Nothing, Nothing, "").Rows(0))
        ' A Guard reached through the SID may view and enter/exit, but is neither admin nor
        ' allowed to edit.
        Assert.Equal({CStr(iSidUser), "False True False True"},
                     {CStr(LoggedInUser.UserID()), LoggedInUser.IsAdmin() & " " & LoggedInUser.CanView() & " " & LoggedInUser.CanEdit() & " " & LoggedInUser.CanEnterExit()})

        LoggedInUser.ClearLogin()
        Assert.Equal("Not Logged In", LoggedInUser.GetName())
    End Sub

    <Fact>
    Public Sub Sha1HashesAndSaltedPasswords()
        Dim sha As New clsSHA1
        ' Even empty input is padded to one full block before it is hashed.
        Assert.Equal("da39a3ee5e6b4b0d3255bfef95601890afd80709", sha.CalcHashSHA1(""))
        Assert.Equal("a9993e364706816aba3e25717850c26c9cd0d89d", sha.CalcHashSHA1("abc"))
        ' Two blocks: 56 characters no longer leave room for the length in the first.
        Assert.Equal("84983e441c3bd26ebaae4aa1f95129e5e54670f1", sha.CalcHashSHA1("abcdbcdecdefdefgefghfghighijhijkijkljklmklmnlmnomnopnopq"))

        Dim sSalt = cDbXPressEntry.CreateSalt("someone")
        Dim sCrypted = cDbXPressEntry.CreateSaltedPass(sSalt, "pass")
        ' A salted password is the lowercase hex SHA-1 of "--", the salt, "--", the password and
        ' "--".
        Assert.Equal(sha.CalcHashSHA1("--" & sSalt & "--pass--"), sCrypted)
        Assert.True(cDbXPressEntry.VerifyPass("pass", sSalt, sCrypted))
        ' VerifyPass recomputes the hash, so the check is case-sensitive.
        Assert.False(cDbXPressEntry.VerifyPass("Pass", sSalt, sCrypted))
    End Sub
End Class

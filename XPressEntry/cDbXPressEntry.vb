Imports Ralvaria.Logging

''' <summary>
''' Checks WCF user name and password credentials against the XPressEntry users table. It remembers
''' recent successes in memory so repeat calls can skip the database, and counts recent failures so
''' that past 20 the database is no longer consulted.
''' </summary>
Public Class cXPEUserAuthentication
    Inherits System.IdentityModel.Selectors.UserNamePasswordValidator

    ''' <summary>
    ''' Both dictionaries are Shared, so every validator instance sees the same cache. Keys are user
    ''' names compared case-sensitively.
    ''' </summary>
    Private Shared lstGoodAuths As New Concurrent.ConcurrentDictionary(Of String, AuthenticatedUser)
    Private Shared lstFailedAuths As New Concurrent.ConcurrentDictionary(Of String, AuthenticatedUser)
    ''' <summary>
    ''' How long an entry stays valid after its last access. Failure records refresh this time on
    ''' every try, so a blocked name stays blocked until it goes unused for this long.
    ''' </summary>
    Private m_tsTimeForLoginsToBeCached As TimeSpan
    Private logIt As WriteLogDelegate = Nothing
    Private m_db As cDbXPressEntry = Nothing

    ''' <summary>
    ''' Returns the role cached at the last successful database check, or Nothing if the user has no
    ''' cached login. Expiry is not checked here.
    ''' </summary>
    Public Function GetLoginInfo(ByVal sName As String) As LoggedInUserRoleData
        If lstGoodAuths.ContainsKey(sName) Then
            Return lstGoodAuths(sName).GetRole()
        End If
        Return Nothing
    End Function

    Public Sub RemoveAuthenticatedUser(ByVal sName As String)
        If lstGoodAuths.ContainsKey(sName) Then
            Dim au As AuthenticatedUser = Nothing
            lstGoodAuths.TryRemove(sName, au)
        End If
    End Sub


    Public Sub New(ByVal tsLoginTime As TimeSpan, ByVal loggingMethod As WriteLogDelegate, ByVal sConnString As String, ByVal sConnType As String)
        m_tsTimeForLoginsToBeCached = tsLoginTime
        logIt = loggingMethod
        m_db = New cDbXPressEntry(sConnString, cDb.GetDbConnNameType(sConnType)) 'set our data
    End Sub

    ''' <summary>
    ''' Swaps the database used for new checks. Cached good and failed entries are kept.
    ''' </summary>
    Public Sub UpdateDBInfo(ByVal sConnString As String, ByVal sConnType As String)
        m_db = New cDbXPressEntry(sConnString, cDb.GetDbConnNameType(sConnType)) 'set our data
    End Sub

    ''' <summary>
    ''' Returns normally to accept the credentials and throws an HTTP 401 fault to reject them.
    ''' </summary>
    Public Overrides Sub Validate(userName As String, password As String)
        If Nothing Is m_db OrElse String.IsNullOrEmpty(m_db.ConnectionString()) Then
            Throw UnauthorizedFault() 'no database to check the login against
        End If

        Dim bGoodPass As Boolean = True
        Dim bKnowPassAlready As Boolean = False
        Dim bTooManyAttempts As Boolean = False
        Try
            ' A cached login short-cuts the database only when it is unexpired and the same
            ' password is given. An expired entry is dropped and the database decides.
            If lstGoodAuths.ContainsKey(userName) Then
                Dim au As AuthenticatedUser = lstGoodAuths(userName)
                If Not au.StillValid() Then 'are we still a valid authenticated ? nope, were done
                    Dim ae As AuthenticatedUser = Nothing
                    lstGoodAuths.TryRemove(userName, ae)
                Else
                    bKnowPassAlready = au.CheckPass(password)
                    If bKnowPassAlready Then
                        au.iAuthAttempts += 1
                    End If
                End If
            End If

            Dim UserRole As LoggedInUserRoleData
            ' Expired failure records are discarded first, so counting starts over.
            If lstFailedAuths.ContainsKey(userName) AndAlso Not lstFailedAuths(userName).StillValid() Then
                Dim fau As AuthenticatedUser = Nothing 'the failed attempts are old, start counting again
                lstFailedAuths.TryRemove(userName, fau)
            End If
            If lstFailedAuths.ContainsKey(userName) Then
                Dim fau As AuthenticatedUser = lstFailedAuths(userName)
                ' Example: the first failure stores a record at 0 and each later attempt adds 1,
                ' so the 22nd attempt in a row reaches 21 and skips the database.
                fau.iAuthAttempts += 1 'inc our failed attempts
                fau.UpdateAccessTime()
                If fau.iAuthAttempts > 20 Then 'more than 20 failed attempts at accessing? we have a problem
                    logIt.Invoke("Auth Failed more than 20 times:" & userName, LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
                    bTooManyAttempts = True
                End If
            End If
            'were not defined, and we need to define them
            If (bKnowPassAlready AndAlso bTooManyAttempts) Then
                If lstFailedAuths.ContainsKey(userName) Then
                    Dim fau As AuthenticatedUser
                    lstFailedAuths.TryRemove(userName, fau)
                End If
            ElseIf Not bKnowPassAlready AndAlso Not bTooManyAttempts Then
                UserRole = m_db.GetXpressEntryLoginInfo(userName, password)
                ' A user found with a matching password still fails unless the role allows guard
                ' app login, record editing or admin.
                If (UserRole Is Nothing OrElse (Not UserRole.can_login_guard_app AndAlso
                                                 Not UserRole.can_edit_records AndAlso
                                                 Not UserRole.is_admin)) Then
                    bGoodPass = False 'were failing auth
                    If Not lstFailedAuths.ContainsKey(userName) Then 'new failed authicated user
                        ' Stored with no role; the record exists only to count attempts.
                        lstFailedAuths(userName) = New AuthenticatedUser(userName, password, Nothing, m_tsTimeForLoginsToBeCached)
                    End If
                Else
                    ' A database success clears any failure history.
                    If lstFailedAuths.ContainsKey(userName) Then
                        Dim ae As AuthenticatedUser
                        lstFailedAuths.TryRemove(userName, ae)
                    End If

                    If Not lstGoodAuths.ContainsKey(userName) Then 'see if this is a new login.
                        'if not add them in
                        lstGoodAuths(userName) = New AuthenticatedUser(userName, password, UserRole, m_tsTimeForLoginsToBeCached)
                    Else
                        'otherwise let them refresh their tokens
                        lstGoodAuths(userName).UpdateAccessTime()
                    End If
                End If
            ElseIf Not bKnowPassAlready And bTooManyAttempts Then
                ' Blocked with no cached match, the login is rejected without a database call. The
                ' failure record already exists, so the add below does nothing.
                bGoodPass = False 'were failing auth
                If Not lstFailedAuths.ContainsKey(userName) Then 'new failed authicated user
                    lstFailedAuths(userName) = New AuthenticatedUser(userName, password, Nothing, m_tsTimeForLoginsToBeCached)
                End If
            End If
        Catch ex As Exception
            ' Any exception, including a database error, ends as a rejection.
            bGoodPass = False
        End Try

        If Not bGoodPass Then
            logIt.Invoke("Error Logging in User: " & userName & " ", LOG_TYPE.ERROR, LOG_SOURCE.SERVICE)
            Throw UnauthorizedFault()
        End If
    End Sub

    ''' <summary>
    ''' Kept out of Validate so that Validate still compiles where the runtime lacks
    ''' WebFaultException (Mono 6.8): there, only a refused login fails, with a TypeLoadException.
    ''' </summary>
    Private Shared Function UnauthorizedFault() As Exception
        ' The status code is also copied into Data, so handlers reading the exception's Data
        ' dictionary can find it.
        Dim ex As New System.ServiceModel.Web.WebFaultException(Net.HttpStatusCode.Unauthorized)
        ex.Data.Add("HttpStatusCode", ex.StatusCode)
        Return ex
    End Function

    ''' <summary>
    ''' One cached login or failure record. The password is held only as a salted hash.
    ''' </summary>
    Private Class AuthenticatedUser
        Public ReadOnly Username As String
        Public iAuthAttempts As Integer = 0
        Private CryptedPass As String
        Private Salt As String
        Private AccessTime As Date 'last time we validated against this authentication token.
        Private m_Role As LoggedInUserRoleData
        Private m_tsTimeLoginsCached As TimeSpan

        Sub New(ByVal sUsername As String, ByVal sPass As String, ByVal role As LoggedInUserRoleData, ByVal tsLoginTime As TimeSpan)
            Username = sUsername
            ' Each record makes a fresh time-based salt, so its hash serves only CheckPass on this
            ' record.
            Salt = cDbXPressEntry.CreateSalt(sUsername)
            CryptedPass = cDbXPressEntry.CreateSaltedPass(Salt, sPass)
            AccessTime = Now
            m_tsTimeLoginsCached = tsLoginTime
            m_Role = role
        End Sub

        ''' <summary>
        ''' Measured from the last access, so UpdateAccessTime extends the window. A zero TimeSpan
        ''' makes entries expire at once.
        ''' </summary>
        Function StillValid() As Boolean
            Return ((Now - AccessTime) < m_tsTimeLoginsCached)
        End Function

        Function CheckPass(ByVal sPass As String) As Boolean
            Return cDbXPressEntry.VerifyPass(sPass, Salt, CryptedPass)
        End Function

        Sub UpdateAccessTime()
            AccessTime = Now
        End Sub

        Function GetRole() As LoggedInUserRoleData
            Return m_Role
        End Function
    End Class
End Class

Public Class cDbXPressEntry
    Inherits cDb

    Sub New(ByVal sConnString As String, ByVal sConnType As String)
        MyBase.New(sConnString, sConnType)
    End Sub

    ''' <summary>
    ''' Get the salt, password, etc., of a given user for login
    ''' </summary>
    ''' <param name="sUserName"></param>
    ''' <param name="sPassword"></param>
    ''' <returns></returns>
    Public Function GetXpressEntryLoginInfo(ByVal sUserName As String, ByVal sPassword As String) As LoggedInUserRoleData
        ' Blank, empty or Nothing user names return Nothing without a query.
        If String.IsNullOrWhiteSpace(sUserName) Then
            Return Nothing
        End If

        Dim sSQL As String = ""
        ' Matches the name against either the login column or a linked NT id, skipping
        ' soft-deleted users. The LEFT JOIN can yield one row per NT id.
        sSQL = "SELECT " & modLoggedInUser.SQL_USERS_LOGIN_FIELDS() & ",users_ntids.sid,users_ntids.ntid FROM users INNER JOIN roles ON roles.id = users.role_id " &
            " LEFT JOIN users_ntids on users_ntids.user_id = users.id " &
            " WHERE (users.login = @login OR users_ntids.ntid = @login) AND users.deleted_at IS NULL"

        'Make parameters
        Dim lstParams As New List(Of System.Data.Common.DbParameter)
        lstParams.Add(NewDbParameter("login", Data.DbType.String, sUserName))


        Dim dtUser As DataTable = GetDataTableBySQL(sSQL, lstParams, Nothing, Nothing, "")

        If dtUser Is Nothing OrElse dtUser.Rows.Count <= 0 Then
            Return Nothing
        End If

        ' Only the first row is checked, including for the NT id fallback, so other matching rows
        ' are ignored.
        Dim dr As DataRow = dtUser.Rows(0)
        Dim ntid As String = modGeneral.NullToString(dr("ntid"), "")
        Dim sid As String = modGeneral.NullToString(dr("sid"), "")

        ' The salted password is checked first. Failing that, an NT id login succeeds when both
        ' ntid and sid are set and match the user name and password, ignoring case.
        If VerifyPass(sPassword, dtUser.Rows(0)("salt").ToString, dtUser.Rows(0)("crypted_password").ToString) Then
            Return New LoggedInUserRoleData(dr)
        ElseIf Not String.IsNullOrEmpty(ntid) AndAlso Not String.IsNullOrEmpty(sid) Then
            If ntid.ToLower = sUserName.ToLower AndAlso sid.ToLower = sPassword.ToLower Then
                Return New LoggedInUserRoleData(dr)
            End If
            Return Nothing
        End If

        Return Nothing
    End Function

    'verifies a password/salt combo against the crypted password
    Public Shared Function VerifyPass(ByVal sPass As String, ByVal sSalt As String, ByVal sCryptedPass As String) As Boolean
        ' Re-hashes the candidate with the stored salt and compares using String.Equals, an
        ' ordinal, case-sensitive match.
        Return sCryptedPass.Equals(CreateSaltedPass(sSalt, sPass))
    End Function

    ''' <summary>
    ''' Example: salt "abc" and password "pw" give the text "--abc--pw--", which
    ''' clsSHA1.CalcHashSHA1 then hashes.
    ''' </summary>
    Public Shared Function CreateSaltedPass(ByVal sSalt As String, ByVal sPassword As String) As String
        Dim sout As String

        Dim sha1CryptoGod As New clsSHA1
        sout = "--" & sSalt & "--" & sPassword & "--"
        Return (sha1CryptoGod.CalcHashSHA1(sout))

    End Function

    ''' <summary>
    ''' Builds a salt from the current time to the millisecond, its seconds value again and the
    ''' login. Two calls therefore differ unless they fall in the same millisecond.
    ''' </summary>
    Public Shared Function CreateSalt(ByVal sLogin As String) As String
        Dim sout As String

        Dim sha1CryptoGod As New clsSHA1
        Dim seconds As Single = TimeOfDay.Second
        Dim sNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.FFF") & " " & seconds & " s"
        sout = "--" & sNow & "--" & sLogin & "--"
        Return (sha1CryptoGod.CalcHashSHA1(sout))
    End Function

End Class

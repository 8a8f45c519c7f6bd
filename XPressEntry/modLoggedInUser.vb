''' <summary>
''' Builds the SQL that loads a user together with their role columns and keeps the current login in
''' a single module-level gInfo. LoggedInUser is a shared facade over gInfo. When no one is logged
''' in, every check returns a fixed fallback ("Not Logged In", INVALID_ID or False). Otherwise it
''' defers to the stored role data. A row fetched with the login queries is passed to SetLoggedIn,
''' which stores it for all later checks until ClearLogin or a new SetLoggedIn call replaces it.
''' </summary>
Public Module modLoggedInUser
    Private gInfo As LoggedInUserRoleData = Nothing

    Public Function SQL_USERS_LOGIN_FIELDS() As String
        ' The || operator joins the name parts, so last_name A, first_name B and mi C give "A, B
        ' C", while an empty or null mi gives "A, B". roles.* puts the role columns in the same
        ' row. The trailing space lets callers append FROM directly.
        Return "" & _
                "users.id as user_id, " & _
                "users.salt, " & _
                "users.crypted_password, " & _
                "users.last_name  || ', ' || " & _
                "users.first_name || " & _
                "CASE WHEN " & _
                    "(users.mi='' or users.mi IS NULL) " & _
                    "THEN '' " & _
                    "WHEN users.mi <> '' " & _
                    "THEN ' ' || users.mi " & _
                    "END AS name, " & _
                "roles.* " & _
                " "

    End Function

    Public Function SQL_USERS_LOGIN_FIRST_ADMIN()
        ' Selects users who are not deleted and whose role has a nonzero is_admin.
        Return "SELECT " & SQL_USERS_LOGIN_FIELDS() & " FROM users INNER JOIN roles ON users.role_id = roles.id" & _
                " WHERE role_id IS NOT NULL AND is_admin <> 0" & _
                " AND users.deleted_at IS NULL"
    End Function

    Public Function SQL_USERS_LOGIN_FROM_SID() As String

        ' The caller must bind @sid. Because sid is filtered in WHERE, only users with a live
        ' users_ntids row for that sid are returned.
        Return "SELECT " & SQL_USERS_LOGIN_FIELDS() & _
               " from users" & _
               " INNER JOIN roles on roles.id = users.role_id" & _
               " LEFT JOIN users_ntids ON users_ntids.user_id = users.id" & _
               " where users.deleted_at IS NULL AND users_ntids.deleted_at IS NULL " & _
               " and sid=@sid"

    End Function

    Public Class LoggedInUser
        Private Enum GUARD_PERMISSION
            UNENROLLED = -1
            VIEW = 0
            EDITOR = 1
        End Enum

        Public Shared Function GetName() As String
            If (gInfo Is Nothing) Then
                Return "Not Logged In"
            End If
            Return gInfo.GetName()
        End Function

        Public Shared Function UserID() As Integer
            If (gInfo Is Nothing) Then
                Return INVALID_ID
            End If
            Return gInfo.user_id
        End Function


        Public Shared Function IsAdmin() As Boolean
            If (gInfo Is Nothing) Then
                Return False
            End If
            Return gInfo.IsAdmin()
        End Function

        Public Shared Function CanView() As Boolean
            If (gInfo Is Nothing) Then
                Return False
            End If
            Return gInfo.CanView()
        End Function


        Public Shared Function CanEnterExit() As Boolean
            If (gInfo Is Nothing) Then
                Return False
            End If
            Return gInfo.CanEnterExit()
        End Function

        Public Shared Function CanEdit() As Boolean
            If (gInfo Is Nothing) Then
                Return False
            End If
            Return gInfo.CanEdit()
        End Function

        Public Shared Sub SetLoggedIn(ByVal dr As DataRow)
            ' A Nothing row leaves any current login in place.
            If (dr IsNot Nothing) Then
                gInfo = New LoggedInUserRoleData(dr)
            End If
        End Sub

        ''' <summary>
        ''' Passing Nothing logs the user out, the same as ClearLogin.
        ''' </summary>
        Public Shared Sub SetLoggedIn(ByVal _gInfo As LoggedInUserRoleData)
            gInfo = _gInfo
        End Sub

        Public Shared Sub ClearLogin()
            gInfo = Nothing
        End Sub
    End Class

End Module

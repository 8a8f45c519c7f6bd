Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Friend Module modSQLServerHelpers
    ''' <summary>
    ''' The rewrites run in order, each on the result of the one before. Example: "SELECT a FROM t
    ''' LIMIT 10, 20" becomes "... OFFSET 10 LIMIT 20". The OFFSET is then dropped and LIMIT becomes
    ''' TOP, giving "SELECT TOP 20 a FROM t". That returns the first 20 rows, not rows 11 to 30.
    ''' </summary>
    Public Function ReplaceSQLServerSpecificConstructs(ByVal sSqliteQuery As String, ByVal conn As DbConnection) As String
        'SQLServer has buggy implementations for pagination (OFFSET X LIMIT Y)
        'It can only have an OFFSET clause if a TOP (LIMIT) clause is found
        'This Regex handles this complicated scenario.
        Dim sSQL = sSqliteQuery.ToLower
        sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\blimit\s+(?<OFFSET>\d{1,6})\s*,\s*(?<LIMIT>\d{1,6})\b", " OFFSET ${OFFSET} LIMIT ${LIMIT} ", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
        sSQL = sSqliteQuery.ToLower
        If sSQL.Contains("offset") Then
            'SQLSERVER can't handle an OFFSET without an LIMIT, so ignore it here
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bOFFSET\s+\d{1,6}\s*", "", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If
        If sSQL.Contains("limit") Then
            'SQLServer can't handle LIMIT, convert it to TOP, but it must be at the beginning
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "SELECT (?<AFTERSELECT>[^()]+ FROM [^()]+) LIMIT\s+(?<LIMIT>\d{1,6})", "SELECT TOP ${LIMIT} ${AFTERSELECT}", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
            ' The rewrite above skips queries with parentheses between SELECT and LIMIT. This
            ' catches those that still end in LIMIT n and do not already start with SELECT TOP.
            If System.Text.RegularExpressions.Regex.IsMatch(sSQL, "limit\s+\d{1,6}\s*$") AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sSQL, "^select\s+top\s+\d{1,6}") Then
                sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "SELECT\s+(?<AFTERSELECT>.+)\s+LIMIT\s+(?<LIMIT>\d{1,6})\s*$", "SELECT TOP ${LIMIT} ${AFTERSELECT}", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
                sSQL = sSqliteQuery.ToLower
            End If
        End If
        ' Queries already containing dbo.trim( are skipped entirely. The lazy match stops at the
        ' first closing parenthesis, so the TRIM argument must not itself contain parentheses.
        If Not sSQL.Contains("dbo.trim(") AndAlso sSQL.Contains("trim") Then
            'This line screws up sqlite as it clobbers two different SQLite functions with the same name in the same statement
            'foo.trim(..) and trim(..), so these are caught in a previous replacement and here we replace all others with the SQLServer
            'function LTRIM(RTRIM())
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bTRIM\s*\((?<TEXT>.+?)\)", "LTRIM(RTRIM(${TEXT}))", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If
        If sSQL.Contains("blob") Then
            ' Only the "AS BLOB" form is rewritten, to SQL Server's IMAGE binary type.
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bAS\s+BLOB", "AS IMAGE", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If
        If sSQL.Contains("user") Then
            'user is a reserved word in sql server but not in sqlite - make sure if a field is named User it is escaped properly [User] for Sql Server
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bAS\s+User,", " AS [User],", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If
        If sSQL.Contains("'now'") Then
            'SQLITE use of datetime('now') or datetime('now', 'localtime') is used commonly in Xpress' SQLite database. For SQL Server, this is GETDATE()
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bdatetime\s*\(\s*'now'\s*(,\s*'localtime'\s*)?\)", "GETDATE()", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If
        ' Case-sensitive: only upper-case NOW() is replaced.
        If sSqliteQuery.Contains("NOW()") Then sSqliteQuery = SQL_NOW_HELPER(sSqliteQuery, conn)

        ' Replaced everywhere, including inside string literals.
        If sSqliteQuery.Contains("||") Then
            'Sqlserver uses + for string concatenation, not ||
            sSqliteQuery = sSqliteQuery.Replace("||", "+")
        End If
        ' Case-sensitive: lower-case ifnull( is left unchanged.
        If sSqliteQuery.Contains("IFNULL(") Then
            'Sqlserver uses ISNULL instead of ifnull
            sSqliteQuery = sSqliteQuery.Replace("IFNULL(", "ISNULL(")
        End If

        If sSQL.Contains("order by") Then
            'table-expressions e.g. joins, sub-selects, are not allowed to have order'ing in them, they should go and the outer select for those joins
        End If

        If sSQL.Contains("strftime") Then
            'Sqlite use of strftime is used commonly in Xpress' SQLite database for date formatting functions. We map those to the sql server equivalent
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "strftime\(\s*'%m/%d/%Y - %H:%M'\s*,\s*(?<EXP>\w+(\.\w+)?)\)", "CONVERT(varchar, ${EXP}, 101) + ' - ' + CONVERT(varchar, DATEPART(HH, ${EXP})) + ':' + CONVERT(varchar, DATEPART(N, ${EXP}))", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "strftime\(\s*'%m/%d/%Y'\s*,\s*(?<EXP>\w+(\.\w+)?)\)", "CONVERT(varchar, ${EXP}, 101)", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        If sSQL.Contains("datetime") Then
            'SQLITE datetime is both a type AND a function. As a function datetime(t_field, format) in select statements.
            'we just replace that function with convert(varchar, t_field, 120)
            'Form of datetime(t_field, sFmt)
            'DATETIME (EXP, [sFmt])
            'Ex:
            'datetime(t.updated_at, 'localtime')
            'Works with spaces between literals
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bdatetime\s*\(\s*(?<EXP>\w+(\s*\.\s*\w+)?)\s*,\s*'?\w+'?\)", "CONVERT(varchar, ${EXP}, 120)", RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
            sSQL = sSqliteQuery.ToLower
        End If

        Return sSqliteQuery
    End Function

    ''' <summary>
    ''' NOW() is a helper function not actually in SQLlite. When using SQLite for our client programs
    ''' datetimes are stored as text in UTC time.
    ''' 
    ''' NOW() is mapped to the UTC date/time function of the database in use:
    '''  MSSQL: GETUTCDATE()
    '''  MYSQL: UTC_TIMESTAMP()
    '''  SQLITE: RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', 'now'),'0')
    ''' </summary>
    Public Function SQL_NOW_HELPER(ByVal sSQL As String, ByVal conn As DbConnection) As String
        Dim sNowEquiv As String = ""
        ' Input without NOW() is returned unchanged. Null or empty input returns just the NOW()
        ' equivalent.
        If Not String.IsNullOrEmpty(sSQL) AndAlso sSQL.Contains("NOW()") = False Then Return sSQL
        'switch for other databases
        Dim sCoreXPressDbAdapterType As String = "System.Data.SqlClient"
        If conn IsNot Nothing Then
            If TypeOf conn Is SqlConnection Then
                sCoreXPressDbAdapterType = "System.Data.SqlClient"
            ElseIf TypeOf conn Is System.Data.SQLite.SQLiteConnection Then
                sCoreXPressDbAdapterType = "System.Data.SQLite"
            End If
        End If
        Select Case sCoreXPressDbAdapterType
            Case "System.Data.MySql"
                sNowEquiv = "UTC_TIMESTAMP()"
            Case "System.Data.SqlClient"
                sNowEquiv = "GETUTCDATE()"
            Case "System.Data.SQLite"
                ' Trailing zeros of the fractional seconds are trimmed, so "...:05.120" becomes
                ' "...:05.12".
                sNowEquiv = "RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', 'now'),'0')"
            Case Else
                Throw New Exception("Unsupported Database Type: " + sCoreXPressDbAdapterType)
        End Select

        If String.IsNullOrEmpty(sSQL) Then
            Return sNowEquiv
        Else
            Return sSQL.Replace("NOW()", sNowEquiv)
        End If
    End Function

End Module

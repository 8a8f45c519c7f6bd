Imports System.Data.Common

Module modSQLServerHelpers
    ''' <summary>
    ''' Each rewrite works on the result of the one before, so the order matters. For example,
    ''' "SELECT a FROM t LIMIT 10, 20" first becomes "... OFFSET 10 LIMIT 20". The OFFSET step then
    ''' drops "OFFSET 10", and the LIMIT step gives "SELECT TOP 20 a FROM t".
    ''' </summary>
    Public Function ReplaceSQLServerSpecificConstructs(sSqliteQuery As String, conn As DbConnection) As String
        ' A lower-case copy used only for the Contains tests, so they match any case. It must be
        ' refreshed after every rewrite, or later tests would see stale text.
        Dim sTmp As String = sSqliteQuery.ToLower()

        'replace LIMIT x, y with OFFSET y LIMIT x
        sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\blimit\s+(?<OFFSET>\d{1,6})\s*,\s*(?<LIMIT>\d{1,6})\b", " OFFSET ${OFFSET} LIMIT ${LIMIT} ", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
        sTmp = sSqliteQuery.ToLower()

        'if OFFSET, for now just remove
        If sTmp.Contains("offset") Then
            ' This removes every OFFSET n in the statement, subqueries included, while the LIMIT
            ' that follows it stays.
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bOFFSET\s+\d{1,6}\s*", "", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()
        End If

        'replace "LIMIT x" with "SELECT TOP x"
        If sTmp.Contains("limit") Then
            ' This matches only when no parenthesis lies between SELECT and LIMIT and FROM has a
            ' space on each side. The LIMIT number moves to TOP right after SELECT.
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "SELECT (?<AFTERSELECT>[^()]+ FROM [^()]+) LIMIT\s+(?<LIMIT>\d{1,6})", "SELECT TOP ${LIMIT} ${AFTERSELECT}", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()
            ' This is the fallback for queries with parentheses that still end in LIMIT n. The
            ' greedy AFTERSELECT runs from the first SELECT to that final LIMIT, so TOP goes to
            ' the outermost SELECT.
            If System.Text.RegularExpressions.Regex.IsMatch(sTmp, "limit\s+\d{1,6}\s*$") AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(sTmp, "^select\s+top\s+\d{1,6}") Then
                sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "SELECT\s+(?<AFTERSELECT>.+)\s+LIMIT\s+(?<LIMIT>\d{1,6})\s*$", "SELECT TOP ${LIMIT} ${AFTERSELECT}", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
                sTmp = sSqliteQuery.ToLower()
            End If
        End If


        'replace "TRIM(x)" with "LTRIM(RTRIM(x))"
        If Not sTmp.Contains("dbo.trim(") AndAlso sTmp.Contains("trim") Then
            ' For example, "TRIM(name)" becomes "LTRIM(RTRIM(name))". The lazy match ends at the
            ' first ")", so an argument such as TRIM(f(x)) is cut short.
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bTRIM\s*\((?<TEXT>.+?)\)", "LTRIM(RTRIM(${TEXT}))", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()
        End If

        'replace "BLOB" with "IMAGE"
        If sTmp.Contains("blob") Then
            ' For example, "CAST(x AS BLOB)" becomes "CAST(x AS IMAGE)". A BLOB not preceded by AS
            ' is left as it is.
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bAS\s+BLOB", "AS IMAGE", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()
        End If


        If sTmp.Contains("user") Then
            ' A comma must follow User, so "a AS User, b" is bracketed while a User alias just
            ' before FROM is not.
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bAS\s+User,", " AS [User],", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()
        End If

        ' Both forms become local-time GETDATE(), while NOW() below becomes a UTC function.
        If sTmp.Contains("'now'") Then
            'replace "datetime('now')" and "datetime('now', 'localtime')" with "GETDATE()"
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bdatetime\s*\(\s*'now'\s*(,\s*'localtime'\s*)?\)", "GETDATE()", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()
        End If

        ' This test is case-sensitive, so only upper-case NOW() is handed to the helper.
        If sSqliteQuery.Contains("NOW()") Then
            sSqliteQuery = SQL_NOW_HELPER(sSqliteQuery, conn)
        End If


        ' This is a plain text replace that also reaches inside string literals. For example,
        ' 'a'||'b' becomes 'a'+'b'.
        If sSqliteQuery.Contains("||") Then
            'replace || with +
            sSqliteQuery = sSqliteQuery.Replace("||", "+")
        End If

        ' This test is case-sensitive, so lower-case ifnull( is left unchanged.
        If sSqliteQuery.Contains("IFNULL(") Then
            'replace IFNULL( with ISNULL(
            sSqliteQuery = sSqliteQuery.Replace("IFNULL(", "ISNULL(")
        End If

        ' Only these two format strings are mapped, and only when the argument is a column or
        ' table.column. For example, strftime('%m/%d/%Y', e.logtime) becomes CONVERT(varchar,
        ' e.logtime, 101). Other formats stay as they are.
        If sTmp.Contains("strftime") Then
            'case 1
            'simply replace strftime('%m/%d/%Y - %H:%M',e.logtime)
            'with
            'CONVERT(varchar, events.logtime, 101) + ' - ' + CONVERT(varchar, DATEPART(HH, ${EXP})) + ':' + CONVERT(varchar, DATEPART(N, ${EXP}))
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "strftime\(\s*'%m/%d/%Y - %H:%M'\s*,\s*(?<EXP>\w+(\.\w+)?)\)", "CONVERT(varchar, ${EXP}, 101) + ' - ' + CONVERT(varchar, DATEPART(HH, ${EXP})) + ':' + CONVERT(varchar, DATEPART(N, ${EXP}))", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)

            'case 2
            'simply replace strftime('%m/%d/%Y',logtime)
            'with
            'CONVERT(varchar, ${EXP}, 101) 
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "strftime\(\s*'%m/%d/%Y'\s*,\s*(?<EXP>\w+(\.\w+)?)\)", "CONVERT(varchar, ${EXP}, 101)", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()

        End If

        ' The second argument, any single word with or without quotes, is dropped. The
        ' datetime('now') forms were already replaced above, so they are not caught here.
        If sTmp.Contains("datetime") Then
            'simply replace datetime( e.logtime , 'localtime')
            'with
            'CONVERT(varchar, events.logtime, 120)
            sSqliteQuery = System.Text.RegularExpressions.Regex.Replace(sSqliteQuery, "\bdatetime\s*\(\s*(?<EXP>\w+(\s*\.\s*\w+)?)\s*,\s*'?\w+'?\)", "CONVERT(varchar, ${EXP}, 120)", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.ExplicitCapture)
            sTmp = sSqliteQuery.ToLower()
        End If

        'end of datetime conversion 
        Return sSqliteQuery

    End Function

    ''' <summary>
    ''' Null or empty input returns only the NOW() equivalent, and input without NOW() comes back
    ''' unchanged. The connection's type picks the function.
    ''' </summary>
    Public Function SQL_NOW_HELPER(sSQL As String, conn As DbConnection) As String
        Dim sIntoNow As String = ""
        If String.IsNullOrEmpty(sSQL) Then

        ElseIf sSQL.Contains("NOW()") Then

        ElseIf Not sSQL.Contains("NOW()") Then
            Return sSQL
        End If

        ' A connection of Nothing, or of any type other than the two tested below, keeps this
        ' SqlClient default.
        Dim sDBType As String = "System.Data.SqlClient" 'default is SQLClient
        If conn IsNot Nothing Then
            If TypeOf conn Is System.Data.SqlClient.SqlConnection Then
                sDBType = "System.Data.SqlClient"
            ElseIf TypeOf conn Is System.Data.SQLite.SQLiteConnection Then
                sDBType = "System.Data.SQLite"
            End If
        End If
        Select Case sDBType
            Case "System.Data.MySql"
                sIntoNow = "UTC_TIMESTAMP()" 'replace now 
            Case "System.Data.SqlClient"
                sIntoNow = "GETUTCDATE()" 'replace now  
            Case "System.Data.SQLite"
                ' RTRIM strips trailing zeros of the fractional seconds, so "07.500" becomes
                ' "07.5" and "07.000" becomes "07.".
                sIntoNow = "RTRIM(STRFTIME('%Y-%m-%d %H:%M:%f', 'now'),'0')"
            Case Else
                Throw New Exception("Unsupported Database Type: " + sDBType)
        End Select


        If String.IsNullOrEmpty(sSQL) Then
            Return sIntoNow
        Else
            ' Every NOW() in the statement is replaced, not just the first.
            Return sSQL.Replace("NOW()", sIntoNow)
        End If


    End Function


End Module

Imports System.Data.SqlClient
Imports System.Data.SQLite

Public Class RecordsTests
    ''' <summary>
    ''' Gives every event the same reader, badge, user, message and time, so each test varies only
    ''' the flags for kind and outcome.
    ''' </summary>
    Private Shared Function Scan(ByVal bAccess As Boolean, ByVal bVerify As Boolean, ByVal bMuster As Boolean, ByVal bLogin As Boolean, ByVal bCredentialError As Boolean, ByVal bGranted As Boolean) As EventInfo
        Return New EventInfo With {.bAccess = bAccess, .bVerify = bVerify, .bMuster = bMuster, .bLogin = bLogin, .bCredentialError = bCredentialError,
            .bEntryGranted = bGranted, .sReader = "R1", .iReaderId = 3, .sBadgeNo = "7", .iUserID = 5, .sUserName = "Doe, John", .sMessage = "note", .dTimeStamp = #2026-05-04 10:20:30#}
    End Function

    <Fact>
    Public Sub EventsAreDisplayedByTheirKind()
        ' Access and Verify show Granted or Denied from bEntryGranted, then the reader, badge and
        ' user id.
        Assert.Equal("Access Granted Reader R1 Badge 7 User ID: 5", Scan(True, False, False, False, False, True).BuildDisplay())
        Assert.Equal("Verify Denied Reader R1 Badge 7 User ID: 5", Scan(False, True, False, False, False, False).BuildDisplay())
        ' Muster and Login show a colon instead of Granted or Denied.
        Assert.Equal("Muster: Reader R1 Badge 7 User ID: 5", Scan(False, False, True, False, False, True).BuildDisplay())
        Assert.Equal("Login: Reader R1 Badge 7 User ID: 5", Scan(False, False, False, True, False, True).BuildDisplay())
        ' A credential error shows only the reader.
        Assert.Equal("Credential Error Reader R1", Scan(False, False, False, False, True, False).BuildDisplay())
    End Sub

    <Fact>
    Public Sub EventsBecomeTheActivityRecordOfTheirKind()
        ' An access event becomes BadgeActivityData carrying the scan's fields.
        Dim act = Assert.IsType(Of BadgeActivityData)(Scan(True, False, False, False, False, True).BuildActivityData())
        Assert.Equal({"True", "3", "7", "5", "Doe, John", "note"}, {CStr(act.entry_granted), CStr(act.reader_id), act.badge_no, CStr(act.user_id), act.user_name, act.notes})
        Assert.Equal(#2026-05-04 10:20:30#, act.timestamp)
        Assert.IsType(Of MusterActivityData)(Scan(False, False, True, False, False, True).BuildActivityData())
        ' A Verify event keeps its denial, so entry_granted stays False.
        Dim verify As ActivityData = Assert.IsType(Of VerifyActivityData)(Scan(False, True, False, False, False, False).BuildActivityData())
        Assert.False(verify.entry_granted)
        ' A login event produces no activity record.
        Assert.Null(Scan(False, False, False, True, False, True).BuildActivityData())
    End Sub

    <Fact>
    Public Sub RecordsAreFilledFromRowsWithTheirNullRules()
        Dim db As New TestDb()
        ' NULL company_id, role_id and active become -1, -1 and True. full_name adds the middle
        ' initial and a period only when mi is set, which gives "Doe, John" and "Lee, Ann Q.".
        db.Exec("INSERT INTO users (first_name, last_name, mi, company_id, active) VALUES ('John', 'Doe', NULL, NULL, NULL), ('Ann', 'Lee', 'Q', 4, 0)")
        Dim dt = db.Query("SELECT * FROM users ORDER BY id")
        Dim john As New UserData(dt.Rows(0))
        Dim ann As New UserData(dt.Rows(1))
        Assert.Equal({"John", "-1", "-1", "True", "Doe, John"}, {john.first_name, CStr(john.company_id), CStr(john.role_id), CStr(john.active), john.full_name()})
        Assert.Equal({"4", "False", "Lee, Ann Q."}, {CStr(ann.company_id), CStr(ann.active), ann.full_name()})

        ' The hand-built columns are untyped, so the constructors must parse strings. The row has
        ' 8 values for 10 columns, so invalid and external_data_2 stay DBNull.
        Dim dtBadge As New DataTable
        For Each sCol In {"id", "external_id", "external_data", "badge_no", "badge_type_id", "user_id", "activation_date", "expiration_date", "invalid", "external_data_2"}
            dtBadge.Columns.Add(sCol)
        Next
        dtBadge.Rows.Add(1, DBNull.Value, DBNull.Value, "77", 2, 5, DBNull.Value, "2027-03-04 05:06:07")
        Dim badge As New BadgeData(dtBadge.Rows(0))
        ' A null activation_date reads as the epoch default, and the expiration string is parsed.
        Assert.Equal({"77", "5", "1970-01-01 00:00:00", "2027-03-04 05:06:07"}, {badge.badge_no, CStr(badge.user_id), badge.activation_date.ToString("yyyy-MM-dd HH:mm:ss"), badge.expiration_date.ToString("yyyy-MM-dd HH:mm:ss")})

        Dim dtCompany As New DataTable
        For Each sCol In {"id", "external_id", "external_data", "name", "address", "city", "state", "zip", "telephone", "fax", "notes"}
            dtCompany.Columns.Add(sCol)
        Next
        dtCompany.Rows.Add(4, DBNull.Value, DBNull.Value, "Acme", "1 Main St", "Springfield", "IL", "62701", "555-0100", DBNull.Value, "gate B")
        Dim company As New CompanyData(dtCompany.Rows(0))
        ' A null fax becomes the empty string.
        Assert.Equal({"Acme", "1 Main St", "Springfield", "IL", "62701", "555-0100", "", "gate B"}, {company.name, company.address, company.city, company.state, company.zip, company.telephone, company.fax, company.notes})

        Dim dtZone As New DataTable
        For Each sCol In {"id", "external_id", "external_data", "name", "description", "zone_outside", "is_muster_point", "is_hazard_area"}
            dtZone.Columns.Add(sCol)
        Next
        ' A null id and is_muster_point become -1, and null text fields become "". "1" and "0" are
        ' parsed as numbers.
        dtZone.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value, "Gate", DBNull.Value, "1", DBNull.Value, "0")
        Dim zone As New ZoneData(dtZone.Rows(0))
        Assert.Equal({"-1", "", "Gate", "", "1", "-1", "0"}, {CStr(zone.id), zone.external_id, zone.name, zone.description, CStr(zone.zone_outside), CStr(zone.is_muster_point), CStr(zone.is_hazard_area)})
    End Sub

    <Fact>
    Public Sub AVisitorRowCarriesItsPictureAndThePicturesId()
        Dim db As New TestDb()
        ' The byte array is bound through @p0 and stored as the picture blob.
        db.Exec("INSERT INTO pictures (id, external_id, picture, picture_size) VALUES (40, 'P-40', @p0, 3)", New Byte() {1, 2, 3})
        db.Exec("INSERT INTO users (id, first_name, last_name, is_visitor, picture_id) VALUES (3, 'Vera', 'Visit', 1, 40), (4, 'Sam', 'Staff', 0, NULL)")
        Dim t = GetType(VisitorData)
        Dim parent = CType(Attribute.GetCustomAttribute(t, GetType(ParentTableAttribute)), ParentTableAttribute)
        Dim joined = CType(Attribute.GetCustomAttribute(t, GetType(JoinedTableAttribute)), JoinedTableAttribute)
        Dim where = CType(Attribute.GetCustomAttribute(t, GetType(AdditionalWhereAttribute)), AdditionalWhereAttribute)
        ' The query is assembled from VisitorData's own attributes. The parts are joined without
        ' separators, so the join text has to supply its own spacing.
        Dim sSQL = "SELECT * FROM " & parent.sTable & joined.sJoin & "WHERE " & where.sWhere & " ORDER BY " & parent.sDefaultOrder

        Dim dt = New cDbXPressEntry(db.sConnString, "System.Data.SQLite").GetDataTableBySQL(sSQL, Nothing, Nothing, Nothing, "")

        ' Only one row matches, so the extra WHERE keeps the visitor and drops the staff member.
        Assert.Equal(1, dt.Rows.Count)
        Dim visitor As New VisitorData(dt.Rows(0))
        ' The picture's id, external id and size come from the joined pictures row.
        Assert.Equal({"3", "Vera", "40", "40", "P-40", "3"}, {CStr(visitor.id), visitor.first_name, CStr(visitor.picture_id), CStr(visitor.picture.id), visitor.picture.external_id, CStr(visitor.picture.picture_size)})
        Assert.Equal(New Byte() {1, 2, 3}, visitor.picture.picture)
    End Sub

    <Fact>
    Public Sub EveryDataTypeHasAClassAndItsPublicFields()
        ' Every enum member must map to a class of the same name. With ?., a missing mapping fails
        ' as a mismatch against Nothing instead of a NullReferenceException.
        For Each tData As XPEDataTypes In [Enum].GetValues(GetType(XPEDataTypes))
            Assert.Equal(tData.ToString(), BaseData.GetTypeFromXPEDataType(tData)?.Name)
        Next
        ' The field list must include the common id and external_data columns, not only the
        ' user-specific ones.
        Dim lstNames = BuildFieldInfoFromObject(GetType(UserData)).Select(Function(fi) fi.Name).ToList()
        Assert.Contains("first_name", lstNames)
        Assert.Contains("id", lstNames)
        Assert.Contains("external_data", lstNames)
    End Sub

    <Fact>
    Public Sub TypesMapToAndFromDbTypesAndSqlDbTypes()
        Assert.Equal(DbType.Int32, TypeConvertor.ToDbType(GetType(Integer)))
        ' Byte and Double map to DbType.Byte and DbType.Double, and on SQL Server to TinyInt and
        ' Float.
        Assert.Equal({DbType.Byte, DbType.Double}, {TypeConvertor.ToDbType(GetType(Byte)), TypeConvertor.ToDbType(GetType(Double))})
        Assert.Equal(GetType(Double), TypeConvertor.ToNetType(DbType.Double))
        Assert.Equal({SqlDbType.TinyInt, SqlDbType.Float}, {TypeConvertor.ToSqlServerDbType(GetType(Byte)), TypeConvertor.ToSqlServerFromDbType(DbType.Double)})
        Assert.Equal(GetType(Date), TypeConvertor.ToNetType(DbType.Date))
        Assert.Equal(GetType(Object), TypeConvertor.ToNetType(DbType.Object))
        Assert.Equal(SqlDbType.NVarChar, TypeConvertor.ToSqlServerDbType(GetType(String)))
        ' DbType.Date maps to DateTime on SQL Server.
        Assert.Equal(SqlDbType.DateTime, TypeConvertor.ToSqlServerFromDbType(DbType.Date))
        ' An unsupported type such as Char throws ApplicationException instead of returning a
        ' default.
        Dim ex = Assert.Throws(Of ApplicationException)(Sub() TypeConvertor.ToDbType(GetType(Char)))
        Assert.Equal("Referenced an unsupported Type", ex.Message)
        Assert.Throws(Of ApplicationException)(Sub() TypeConvertor.ToNetType(DbType.Xml))
    End Sub

    <Fact>
    Public Sub SqlForSqlServerIsRewrittenAndSqlForSQLiteIsNot()
        ' A cDb can stand wherever a Database is expected, and both rewrite SQL for SqlClient. No
        ' connection string is needed because commands are only built, never run.
        For Each db As Ralvaria.Logging.Database In {New Ralvaria.Logging.Database("", "System.Data.SqlClient"), New cDb("", "System.Data.SqlClient")}
            Dim conn As New SqlConnection()
            ' || becomes +, and LIMIT n on a SELECT becomes TOP n.
            Assert.Equal("SELECT TOP 10 first_name + ' ' + last_name FROM users", db.NewDbCommand("SELECT first_name || ' ' || last_name FROM users LIMIT 10", conn).CommandText)
            Assert.Equal("SELECT ISNULL(a, 0), GETUTCDATE() FROM t", db.NewDbCommand("SELECT IFNULL(a, 0), NOW() FROM t", conn).CommandText)
            ' datetime with 'localtime' on a column becomes CONVERT with style 120.
            Assert.Equal("SELECT CONVERT(varchar, t.updated_at, 120) FROM t", db.NewDbCommand("SELECT datetime(t.updated_at, 'localtime') FROM t", conn).CommandText)
            Assert.Equal("SELECT GETDATE(), GETDATE() FROM t", db.NewDbCommand("SELECT datetime('now'), datetime('now', 'localtime') FROM t", conn).CommandText)
            ' A LIMIT in an UPDATE is left alone.
            Assert.Equal("UPDATE t SET a = 1 LIMIT 5", db.NewDbCommand("UPDATE t SET a = 1 LIMIT 5", conn).CommandText)
            ' For LIMIT offset, count, only the count becomes TOP and the offset is dropped. Trim
            ' absorbs the spacing the rewrite leaves behind.
            Assert.Equal("SELECT TOP 20000 a FROM t", db.NewDbCommand("SELECT a FROM t LIMIT 100000, 20000", conn).CommandText.Trim())
        Next
        Dim dbLite As New cDb("", "System.Data.SQLite")
        ' With the SQLite provider the text stays exactly as written.
        Assert.Equal("SELECT IFNULL(a, 0) FROM t LIMIT 10", dbLite.NewDbCommand("SELECT IFNULL(a, 0) FROM t LIMIT 10", New SQLiteConnection()).CommandText)
    End Sub
End Class

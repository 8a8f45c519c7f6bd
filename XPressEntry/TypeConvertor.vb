''' <summary>
''' Translates between .NET types, ADO.NET DbType values and SQL Server SqlDbType values using two
''' fixed lookup tables that the shared constructor fills once, before any member of the class is
''' used. Each public method hands its key to a private linear search, which returns the first
''' matching entry or throws ApplicationException, so the order of entries decides any key listed
''' twice. ToSqlServerFromDbType chains two lookups, going from DbType to a .NET type and then on to
''' SqlDbType.
''' </summary>
Public NotInheritable Class TypeConvertor


#Region " Types and Declarations "

    ''' <summary>
    ''' One row of the SQL Server table; searches compare only its type field, so the SqlDbType is
    ''' never used as a key.
    ''' </summary>
    Private Structure SQLToDbTypeMapEntry
        Dim type As Type
        Dim SQLDbType As SqlDbType
        Public Sub New(ByVal type As Type, ByVal dbType As SqlDbType)
            Me.type = type
            Me.SQLDbType = dbType
        End Sub

    End Structure
    ''' <summary>
    ''' One row of the DbType table; it is searched by either field, so both the .NET type and the
    ''' DbType act as keys.
    ''' </summary>
    Private Structure DbTypeMapEntry
        Public Type As Type
        Public DbType As DbType
        Public Sub New(ByVal type As Type, ByVal dbType As DbType)
            Me.Type = type
            Me.DbType = dbType
        End Sub
    End Structure

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Searched in insertion order in both directions; because Object and DBNull share
    ''' DbType.Object, a lookup of DbType.Object always returns Object, never DBNull.
    ''' </summary>
    Private Shared _DbTypeList As New List(Of DbTypeMapEntry)

    ''' <summary>
    ''' Searched only by .NET type, so the second Date row (SqlDbType.Date) is never returned,
    ''' because the DateTime row matches first.
    ''' </summary>
    Private Shared _SQLServerDbTypeList As New List(Of SQLToDbTypeMapEntry)

#End Region

#Region " Constructor(s) "

    ''' <summary>
    ''' Keeping the DateTime row ahead of the Date row makes ToDbType(GetType(Date)) return
    ''' DbType.DateTime, while ToNetType(DbType.Date) still reaches the later row and returns Date.
    ''' </summary>
    Shared Sub New()

        Dim entry As New DbTypeMapEntry(GetType(Boolean), DbType.Boolean)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Byte), DbType.Byte)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Byte()), DbType.Binary)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Date), DbType.DateTime)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Date), DbType.Date)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Decimal), DbType.Decimal)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Double), DbType.Double)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Guid), DbType.Guid)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Int16), DbType.Int16)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Int32), DbType.Int32)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Int64), DbType.Int64)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(Object), DbType.Object)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(String), DbType.String)
        _DbTypeList.Add(entry)
        entry = New DbTypeMapEntry(GetType(DBNull), DbType.Object)
        _DbTypeList.Add(entry)

        ' SQL server specific types
        Dim dbEntry As New SQLToDbTypeMapEntry(GetType(Boolean), SqlDbType.Bit)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Byte), SqlDbType.TinyInt)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Byte()), SqlDbType.Binary)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Date), SqlDbType.DateTime)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Date), SqlDbType.Date)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Decimal), SqlDbType.Decimal)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Double), SqlDbType.Float)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Guid), SqlDbType.UniqueIdentifier)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Int16), SqlDbType.SmallInt)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Int32), SqlDbType.Int)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Int64), SqlDbType.BigInt)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(Object), SqlDbType.Variant)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(String), SqlDbType.NVarChar)
        _SQLServerDbTypeList.Add(dbEntry)
        dbEntry = New SQLToDbTypeMapEntry(GetType(DBNull), SqlDbType.NVarChar)
        _SQLServerDbTypeList.Add(dbEntry)
    End Sub

#End Region

#Region " Public Shared Methods "

    ''' <summary>
    ''' Example: DbType.Object gives Object and DbType.Date gives Date; a DbType absent from the
    ''' table, such as AnsiString, throws ApplicationException.
    ''' </summary>
    Public Shared Function ToNetType(ByVal dbType As DbType) As Type
        Dim entry As DbTypeMapEntry = Find(dbType)
        Return entry.Type
    End Function
    ''' <summary>
    ''' Types are compared by identity, so a subclass or Nullable(Of Integer) is not found and
    ''' throws; Integer gives DbType.Int32.
    ''' </summary>
    Public Shared Function ToDbType(ByVal type As Type) As DbType
        Dim entry As DbTypeMapEntry = Find(type)
        Return entry.DbType
    End Function

    Public Shared Function ToSqlServerDbType(ByVal type As Type) As SqlDbType
        Dim entry As SQLToDbTypeMapEntry = FindSQLServer(type)
        Return entry.SQLDbType
    End Function

    ''' <summary>
    ''' Example: DbType.Date becomes Date, whose first SQL row is DateTime, so the result is
    ''' SqlDbType.DateTime; DbType.Object ends as Variant.
    ''' </summary>
    Public Shared Function ToSqlServerFromDbType(ByVal dbtype As System.Data.DbType) As SqlDbType
        Dim entry As SQLToDbTypeMapEntry = FindSQLServer(ToNetType(dbtype))
        Return entry.SQLDbType
    End Function

    Private Shared Function FindSQLServer(ByVal type As Type) As SQLToDbTypeMapEntry


        ' Held as Object because a structure can never be Nothing; leaving it Nothing is how the
        ' loop signals that no entry matched.
        Dim found As Object = Nothing
        For Each entry As SQLToDbTypeMapEntry In _SQLServerDbTypeList
            If entry.type Is type Then
                found = entry
                Exit For
            End If
        Next
        If found Is Nothing Then
            Throw New ApplicationException("Referenced an unsupported Type")
        Else
            Return CType(found, SQLToDbTypeMapEntry)
        End If
    End Function
    Private Shared Function Find(ByVal type As Type) As DbTypeMapEntry

        Dim found As Object = Nothing
        For Each entry As DbTypeMapEntry In _DbTypeList
            If entry.Type Is type Then
                found = entry
                Exit For
            End If
        Next
        If found Is Nothing Then
            Throw New ApplicationException("Referenced an unsupported Type")
        Else
            Return CType(found, DbTypeMapEntry)
        End If
    End Function

    ''' <summary>
    ''' Same first-match rule as the Type overload, keyed on the DbType value instead.
    ''' </summary>
    Private Shared Function Find(ByVal dbType As DbType) As DbTypeMapEntry

        Dim found As Object = Nothing
        For Each entry As DbTypeMapEntry In _DbTypeList
            If entry.DbType = dbType Then
                found = entry
                Exit For
            End If
        Next
        If found Is Nothing Then
            Throw New ApplicationException("Referenced an unsupported DbType")
        Else
            Return CType(found, DbTypeMapEntry)
        End If
    End Function

#End Region

End Class

' Defines serializable record classes that are loaded from DataRow values, all derived from a
' common base. BaseData holds the identifier and external fields shared by every record and lists
' the known subtypes, so that a data-contract serializer can carry any of them where a BaseData is
' declared. Each Fill override shown reads the base columns and its own columns by name, and each
' DataRow constructor simply calls Fill; the parameterless constructors leave most fields at their
' defaults.
Imports System.Runtime.Serialization

''' <summary>
''' The KnownType list is what lets DataContractSerializer accept these subclasses in a member
''' declared as BaseData; a new subclass sent that way needs its own entry here.
''' </summary>
<DataContract()>
<KnownType(GetType(AlertData))>
<KnownType(GetType(BadgeActivityData))>
<KnownType(GetType(BadgeData))>
<KnownType(GetType(BadgeTypeData))>
<KnownType(GetType(CompanyData))>
<KnownType(GetType(DoorData))>
<KnownType(GetType(EventActivityData))>
<KnownType(GetType(EventData))>
<KnownType(GetType(EventsCompaniesData))>
<KnownType(GetType(EventsGroupsData))>
<KnownType(GetType(EventsUsersData))>
<KnownType(GetType(EventsZonesData))>
<KnownType(GetType(GroupData))>
<KnownType(GetType(GroupReaderData))>
<KnownType(GetType(GroupUserData))>
<KnownType(GetType(GroupZoneData))>
<KnownType(GetType(PictureData))>
<KnownType(GetType(ReaderData))>
<KnownType(GetType(TimezoneData))>
<KnownType(GetType(TimezoneIntervalData))>
<KnownType(GetType(UserData))>
<KnownType(GetType(UserLastZoneData))>
<KnownType(GetType(VisitorData))>
<KnownType(GetType(WatchListData))>
<KnownType(GetType(ZoneData))>
Public Class BaseData

    <DataMember()>
    Public id As Integer
    <DataMember()>
    Public external_id As String
    <DataMember()>
    Public external_data As String

    ''' <summary>
    ''' Reads columns by name, so the row must contain id, external_id and external_data or
    ''' DataRow.Item throws ArgumentException.
    ''' </summary>
    Public Overridable Sub Fill(dr As DataRow)
        id = NullToInteger(dr.Item("id"), INVALID_ID)
        external_id = NullToString(dr.Item("external_id"), "")
        external_data = NullToString(dr.Item("external_data"), "")
    End Sub

    ''' <summary>
    ''' Builds an assembly-qualified name from the enum member's name, so a member named BadgeData
    ''' would resolve to XPressEntry.BadgeData in the XPressEntry assembly; an unmatched name makes
    ''' Type.GetType return Nothing rather than throw.
    ''' </summary>
    Public Shared Function GetTypeFromXPEDataType(tdata As XPEDataTypes) As Type
        Return Type.GetType("XPressEntry." & tdata.ToString & ", XPressEntry")
    End Function

End Class

<ParentTable("badges", "badge_no ASC", "name")>
<DataContract()>
Public Class BadgeData
    Inherits BaseData

    <DataMember()>
    Public badge_no As String
    <DataMember()>
    Public facility_code As String ' not used

    <DataMember()>
    Public badge_type_id As Integer
    <DataMember()>
    Public user_id As Integer
    <DataMember()>
    Public activation_date As Date
    <DataMember()>
    Public expiration_date As Date
    <DataMember()>
    Public invalid As String
    <DataMember()>
    Public external_data_2 As String

    ''' <summary>
    ''' Only this path sets invalid to an empty string; both dates keep Date.MinValue until
    ''' assigned.
    ''' </summary>
    Public Sub New()
        invalid = ""
    End Sub

    Public Sub New(drAct As DataRow)
        Fill(drAct)
    End Sub

    ''' <summary>
    ''' The row must also carry badge_no, badge_type_id, user_id, both date columns, invalid and
    ''' external_data_2; facility_code is not read and stays Nothing.
    ''' </summary>
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        badge_no = NullToString(dr.Item("badge_no"), "")
        badge_type_id = NullToInteger(dr.Item("badge_type_id"), INVALID_ID)
        user_id = NullToInteger(dr.Item("user_id"), INVALID_ID)
        ' A NULL date, or text that does not parse as a date, becomes 1970-01-01.
        activation_date = NullToDate(dr.Item("activation_date")) ' yyyy-MM-dd HH:mm:ss.ffftz
        expiration_date = NullToDate(dr.Item("expiration_date")) ' yyyy-MM-dd HH:mm:ss.ffftz
        invalid = NullToString(dr.Item("invalid"), "")
        external_data_2 = NullToString(dr.Item("external_data_2"), "")
    End Sub

End Class

<ParentTable("badge_types", "name ASC", "name")>
<DataContract()>
Public Class BadgeTypeData
    Inherits BaseData

    <DataMember()>
    Public name As String
    <DataMember()>
    Public description As String
    <DataMember()>
    Public is_uhf As Boolean

    <DataMember()>
    Public temporary As Boolean
    <DataMember()>
    Public visitor As Boolean
    <DataMember()>
    Public guest As Boolean

    Public Sub New()
    End Sub

    Public Sub New(drBadgeType As DataRow)
        Fill(drBadgeType)
    End Sub

    ''' <summary>
    ''' Copies its own columns before calling the base Fill; the order does not matter because the
    ''' two sets of fields do not overlap.
    ''' </summary>
    Public Overloads Overrides Sub Fill(drBadgeType As DataRow)
        name = NullToString(drBadgeType.Item("name"), "")
        description = NullToString(drBadgeType.Item("description"), "")
        is_uhf = NullToBoolean(drBadgeType.Item("is_uhf"))

        temporary = NullToBoolean(drBadgeType.Item("temporary"))
        visitor = NullToBoolean(drBadgeType.Item("visitor"))
        guest = NullToBoolean(drBadgeType.Item("guest"))

        MyBase.Fill(drBadgeType)

    End Sub
End Class

<ParentTable("companies", "name ASC", "name")>
<DataContract()>
Public Class CompanyData
    Inherits BaseData

    <DataMember()>
    Public name As String
    <DataMember()>
    Public address As String
    <DataMember()>
    Public city As String
    <DataMember()>
    Public state As String
    <DataMember()>
    Public zip As String
    <DataMember()>
    Public telephone As String
    <DataMember()>
    Public fax As String
    <DataMember()>
    Public notes As String

    ''' <summary>
    ''' Not read by Fill, so a company built from a row has user_count 0 unless it is assigned
    ''' directly.
    ''' </summary>
    <FieldNotSynchronized()>
    <DataMember()>
    Public user_count As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        name = NullToString(dr.Item("name"), "")
        address = NullToString(dr.Item("address"), "")
        city = NullToString(dr.Item("city"), "")
        state = NullToString(dr.Item("state"), "")
        zip = NullToString(dr.Item("zip"), "")
        telephone = NullToString(dr.Item("telephone"), "")
        fax = NullToString(dr.Item("fax"), "")
        notes = NullToString(dr.Item("notes"), "")

    End Sub


End Class

<ParentTable("alerts", "timestamp ASC", "name")>
<DataContract()>
Public Class AlertData
    Inherits BaseData

    <DataMember()>
    Public name As String

    <DataMember()>
    Public description As String
    <DataMember()>
    Public alert_source As String

    <DataMember()>
    Public alert_source_type As Integer

    <DataMember()>
    Public acknowledged_flags As Integer ' use 2^user ID to indicate which users have seen it

    <DataMember()>
    Public timestamp As Date

    ''' <summary>
    ''' Not read by Fill, so an alert built from a row leaves user_id at 0.
    ''' </summary>
    <FieldNotSynchronized()>
    <DataMember()>
    Public user_id As Integer 'not required for permanent alerts -1 unless for specifically assiged alert

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        name = NullToString(dr.Item("name"), "")
        description = NullToString(dr.Item("description"), "")
        alert_source = NullToString(dr.Item("alert_source"), "")
        alert_source_type = NullToInteger(dr.Item("alert_source_type"), -1)
        acknowledged_flags = NullToInteger(dr.Item("acknowledged_flags"), -1)
        timestamp = NullToDate(dr.Item("timestamp"))
    End Sub

End Class

''' <summary>
''' The protected constructor lets only subclasses create instances; with no Fill override, the
''' inherited Fill sets only id, external_id and external_data.
''' </summary>
<DataContract()>
Public MustInherit Class ActivityData
    Inherits BaseData

    <DataMember()>
    Public badge_no As String

    <DataMember()>
    Public reader_id As Integer

    <DataMember()>
    Public user_id As Integer

    <DataMember()>
    Public user_name As String 'now name not id of user, for convenience but need to store his ID too, in case name changes.

    <DataMember()>
    Public timestamp As Date

    <DataMember()>
    Public badge_id As Integer

    <DataMember()>
    Public zone_start_id As Integer

    <DataMember()>
    Public zone_end_id As Integer

    <DataMember()>
    Public entry_granted As Boolean

    <DataMember()>
    Public notes As String 'can add extra notes if entry denied or alerts

    <DataMember()>
    Public full_text As String 'full text description of activatiy

    <DataMember()>
    Public door_id As Integer

    Protected Sub New()

    End Sub


End Class

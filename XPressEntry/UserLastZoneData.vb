' Carries a user's current zone and related timestamps, filled from a DataRow after the base fill.
Imports System.Runtime.Serialization

<ParentTable("users", "current_zone_timestamp DESC", "name")>
<DataContract()>
Public Class UserLastZoneData
    Inherits BaseData

    <DataMember> Public current_zone_id As Integer
    ''' <summary>
    ''' Nullable(Of Date) lets these three timestamps hold no value, unlike the plain Date fields in
    ''' the other classes.
    ''' </summary>
    <DataMember> Public zone_updated_at As Nullable(Of Date)
    <DataMember> Public current_zone_timestamp As Nullable(Of Date)
    <DataMember> Public last_seen_timestamp As Nullable(Of Date)

    Sub New()
    End Sub

    Sub New(ByVal dr As DataRow)
        Fill(dr)
    End Sub

    Overrides Sub Fill(ByVal dr As DataRow)
        MyBase.Fill(dr)
        ' current_zone_id takes INVALID_ID as its null fallback.
        current_zone_id = NullToInteger(dr.Item("current_zone_id"), INVALID_ID)
        zone_updated_at = NullToDate(dr.Item("zone_updated_at"))
        current_zone_timestamp = NullToDate(dr.Item("current_zone_timestamp"))
        last_seen_timestamp = NullToDate(dr.Item("last_seen_timestamp"))
    End Sub
End Class

' Holds one scan recorded against an event: reader, zone, badge, user, validity with its reason, a
' processed flag and the time. The DataRow constructor delegates to Fill, which lets BaseData.Fill
' read the shared columns before this class reads its own.
Imports System.Runtime.Serialization


<ParentTable("event_activities", "timestamp ASC", "name")>
<DataContract>
Public Class EventActivityData
    Inherits BaseData

    <DataMember> Public event_id As Integer
    <DataMember> Public reader_id As Integer
    <DataMember> Public zone_id As Integer
    <DataMember> Public badge_no As String
    <DataMember> Public badge_id As Integer
    <DataMember> Public valid As Boolean
    <DataMember> Public invalid_reason As String
    <DataMember> Public user_id As Integer
    <DataMember> Public user_name As String
    <DataMember> Public processed As Boolean
    <DataMember> Public timestamp As DateTime

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        ' Id columns pass INVALID_ID and text columns an empty string as the null fallback, while
        ' the two flags and the timestamp use helpers called without a fallback argument.
        event_id = NullToInteger(dr("event_id"), INVALID_ID)
        reader_id = NullToInt(dr("reader_id"), INVALID_ID)
        zone_id = NullToInt(dr("zone_id"), INVALID_ID)
        badge_no = NullToString(dr("badge_no"), "")
        badge_id = NullToInteger(dr("badge_id"), INVALID_ID)
        valid = NullToBoolean(dr("valid"))
        invalid_reason = NullToString(dr("invalid_reason"), "")
        user_id = NullToInt(dr("user_id"), INVALID_ID)
        user_name = NullToString(dr("user_name"), "")
        processed = NullToBoolean(dr("processed"))
        timestamp = NullToDate(dr("timestamp"))
    End Sub
End Class

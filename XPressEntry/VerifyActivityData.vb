' Extends the activity record with a zone, notes and a processed flag. It re-reads the shared
' activity columns from the row after the base fill has run, so these values replace whatever the
' base set.
Imports System.Runtime.Serialization

<ParentTable("verify_activities", "timestamp DESC", "name")>
<DataContract()>
Public Class VerifyActivityData
    Inherits ActivityData

    <DataMember> Public zone_id As Integer
    <DataMember> Public processed As Boolean
    <DataMember> Public notes As String
    <DataMember> Public zone_start_id As Integer
    <DataMember> Public zone_end_id As Integer

    Sub New()
    End Sub

    Sub New(ByVal drAct As DataRow)
        Fill(drAct)
    End Sub

    Overrides Sub Fill(ByVal drAct As DataRow)
        MyBase.Fill(drAct)

        badge_no = NullToString(drAct.Item("badge_no"), "")
        reader_id = NullToInt(drAct.Item("reader_id"), INVALID_ID)
        user_id = NullToInt(drAct.Item("user_id"), INVALID_ID)
        ' This value is converted with CType rather than a null helper, so a DBNull in
        ' entry_granted raises InvalidCastException.
        entry_granted = CType(drAct.Item("entry_granted"), Boolean)
        zone_id = NullToInt(drAct.Item("zone_id"), INVALID_ID)
        ' Start and end zone both copy zone_id, so a verified row covers a single zone.
        zone_start_id = zone_id
        zone_end_id = zone_id
        processed = NullToBoolean(drAct.Item("processed"))
        timestamp = NullToDate(drAct.Item("timestamp"))
        notes = NullToString(drAct.Item("notes"), "")
    End Sub
End Class

' Records one muster scan: after ActivityData's Fill, reads the muster id, reader, start and end
' zones, badge, status, user and time. Fill never sets full_text, notes or door_id. It sets
' entry_granted to True for every loaded row, whatever the columns hold.
Imports System.Runtime.Serialization

<ParentTable("muster_activities", "id ASC", "name")>
<DataContract>
Public Class MusterActivityData
    Inherits ActivityData

    <DataMember> Public muster_id As Integer
    <DataMember> Public status As String
    <DataMember(), FieldNotSynchronized()> Public full_text As String
    <DataMember(), FieldNotSynchronized()> Public notes As String
    <DataMember(), FieldNotSynchronized()> Public entry_granted As Boolean
    <DataMember(), FieldNotSynchronized()> Public door_id As Integer
    Public Sub New()

    End Sub

    Public Sub New(drAct As DataRow)
        Fill(drAct)
    End Sub

    Overrides Sub Fill(drAct As DataRow)
        MyBase.Fill(drAct)
        entry_granted = True
        muster_id = NullToInt(drAct("muster_id"), INVALID_ID)
        reader_id = NullToInt(drAct("reader_id"), INVALID_ID)
        zone_start_id = NullToInt(drAct("zone_start_id"), INVALID_ID)
        zone_end_id = NullToInt(drAct("zone_end_id"), INVALID_ID)
        badge_no = NullToString(drAct("badge_no"), "")
        status = NullToString(drAct("status"), "")
        user_id = NullToInt(drAct("user_id"), INVALID_ID)
        user_name = NullToString(drAct("user_name"), "")
        timestamp = NullToDate(drAct("timestamp"))
        ' id is read again after the base Fill, so this row's id column sets the final value.
        id = NullToInteger(drAct("id"), INVALID_ID)
    End Sub


End Class

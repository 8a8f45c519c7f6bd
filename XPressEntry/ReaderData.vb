' Maps one reader row into a serializable object. The DataRow constructor hands the row to Fill,
' which lets the base class read its columns first. Fill then copies each reader column, passing
' INVALID_ID or an empty string as the fallback for null values.
Imports System.Runtime.Serialization

<ParentTable("readers", "name ASC", "name")>
<DataContract()>
Public Class ReaderData
    Inherits BaseData

    <DataMember> Public name As String
    <DataMember> Public door_id As Integer = INVALID_ID
    <DataMember> Public zone_id As Integer = INVALID_ID
    <DataMember> Public rfid_reader_id As Integer = INVALID_ID
    <DataMember> Public guid As String = ""
    <DataMember> Public last_synced_at As DateTime
    <DataMember> Public last_sync_version As String = ""
    <DataMember> Public last_ip_address As String = ""
    <DataMember> Public profile_id As Integer = INVALID_ID

    Sub New()
        door_id = INVALID_ID
    End Sub

    Sub New(ByVal drReader As DataRow)
        Fill(drReader)
    End Sub

    Overrides Sub Fill(ByVal drReader As DataRow)
        MyBase.Fill(drReader)
        ' DataRow.Item throws ArgumentException when a named column is missing, so the row must
        ' carry every column read here.
        name = NullToString(drReader.Item("name"), "")
        guid = NullToString(drReader.Item("guid"), "")
        door_id = NullToInteger(drReader.Item("door_id"), INVALID_ID)
        zone_id = NullToInteger(drReader.Item("zone_id"), INVALID_ID)
        rfid_reader_id = NullToInteger(drReader.Item("rfid_reader_id"), INVALID_ID)
        last_synced_at = NullToDate(drReader.Item("last_synced_at"))
        last_sync_version = NullToString(drReader.Item("last_sync_version"), "")
        last_ip_address = NullToString(drReader.Item("last_ip_address"), "")
        profile_id = NullToInteger(drReader.Item("profile_id"), INVALID_ID)
    End Sub
End Class

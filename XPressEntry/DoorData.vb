' Maps a row of the doors table onto a serializable door record: name, paired external data, a
' direction flag, two zone ids and two external reader ids. The DataRow constructor runs Fill,
' which reads this class's columns first and passes the row to BaseData.Fill last.
Imports System.Runtime.Serialization

<ParentTable("doors", "name ASC", "name")>
<DataContract>
Public Class DoorData
    Inherits BaseData


    <DataMember> Public paired_external_data As String
    <DataMember> Public name As String
    <DataMember> Public access_direction As Boolean
    <DataMember> Public zone_1_id As Integer
    <DataMember> Public zone_2_id As Integer
    <DataMember> Public external_entry_reader_id As Integer
    <DataMember> Public external_exit_reader_id As Integer


    Sub New()

    End Sub

    Overrides Sub Fill(drAct As DataRow)
        paired_external_data = NullToString(drAct("paired_external_data"), "")
        name = NullToString(drAct("name"), "")
        access_direction = NullToBoolean(drAct("access_direction"))
        ' INVALID_ID is the fallback passed for null zone and reader ids, so callers compare
        ' against it rather than zero.
        zone_1_id = NullToInt(drAct("zone_1_id"), INVALID_ID)
        zone_2_id = NullToInt(drAct("zone_2_id"), INVALID_ID)
        external_entry_reader_id = NullToInt(drAct("external_entry_reader_id"), INVALID_ID)
        external_exit_reader_id = NullToInt(drAct("external_exit_reader_id"), INVALID_ID)
        MyBase.Fill(drAct)
    End Sub

    Public Sub New(drAct As DataRow)
        Fill(drAct)
    End Sub
End Class

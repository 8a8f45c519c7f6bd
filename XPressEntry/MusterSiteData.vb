' Holds a muster site's name, zone list text and end zone id from a mustering_groups row. Fill
' assigns id itself without calling BaseData.Fill, so no other base field is read from the row.
Imports System.Runtime.Serialization

<ParentTable("mustering_groups", "name ASC", "name")>
<DataContract>
Public Class MusterSiteData
    Inherits BaseData

    <DataMember> Public name As String
    <DataMember> Public zone_list As String
    <DataMember> Public zone_end_id As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        id = NullToInteger(dr("id"), INVALID_ID)
        name = NullToString(dr("name"), "")
        zone_list = NullToString(dr("zone_list"), "")
        zone_end_id = NullToInteger(dr("zone_end_id"), INVALID_ID)
    End Sub


End Class

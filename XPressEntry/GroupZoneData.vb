' Links one group to one zone by id, one object per join row; BaseData.Fill reads the common
' columns first, and a null id gets INVALID_ID.
Imports System.Runtime.Serialization

<ParentTable("groups_zones", "created_at ASC", "name")>
<DataContract>
Public Class GroupZoneData
    Inherits BaseData

    <DataMember> Public group_id As Integer
    <DataMember> Public zone_id As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)

        group_id = NullToInteger(dr("group_id"), INVALID_ID)
        zone_id = NullToInteger(dr("zone_id"), INVALID_ID)
    End Sub


End Class

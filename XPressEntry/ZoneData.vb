' Holds a zone's name, description and three integer flags, filled from a DataRow after the base
' fill.
Imports System.Runtime.Serialization

<ParentTable("zones", "name ASC", "name")>
<DataContract()>
Public Class ZoneData
    Inherits BaseData

    <DataMember> Public name As String
    <DataMember> Public description As String
    <DataMember> Public zone_outside As Integer
    <DataMember> Public is_muster_point As Integer
    <DataMember> Public is_hazard_area As Integer

    ''' <summary>
    ''' The flags use -1 both here and as Fill's null fallback, so an empty instance and a row with
    ''' null flags look the same.
    ''' </summary>
    Sub New()
        zone_outside = -1
        is_muster_point = -1
        is_hazard_area = -1
    End Sub

    Sub New(ByVal dr As DataRow)
        Fill(dr)
    End Sub

    Overrides Sub Fill(ByVal dr As DataRow)
        MyBase.Fill(dr)
        name = NullToString(dr.Item("name"), "")
        description = NullToString(dr.Item("description"), "")
        zone_outside = NullToInteger(dr.Item("zone_outside"), -1)
        is_muster_point = NullToInteger(dr.Item("is_muster_point"), -1)
        is_hazard_area = NullToInteger(dr.Item("is_hazard_area"), -1)
    End Sub
End Class

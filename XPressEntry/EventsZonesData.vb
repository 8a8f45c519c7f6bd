' Links one event to one zone by id. The DataRow constructor calls BaseData.Fill itself, and Fill
' reads only the two ids, so refilling an existing instance leaves base columns untouched.
Imports System.Runtime.Serialization

<ParentTable("events_zones", "id ASC", "name")>
<DataContract>
Public Class EventsZonesData
    Inherits BaseData

    <DataMember> Public event_id As Integer
    <DataMember> Public zone_id As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        MyBase.Fill(dr)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)

        event_id = NullToInteger(dr("event_id"), INVALID_ID)
        zone_id = NullToInteger(dr("zone_id"), INVALID_ID)
    End Sub


End Class

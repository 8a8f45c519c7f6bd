' Holds one timezone interval: a start and end time plus a flag for each weekday. It is filled
' from a DataRow after the base class has read its own columns.
Imports System.Runtime.Serialization

<ParentTable("timezone_intervals", "id ASC", "name")>
<DataContract()>
Public Class TimezoneIntervalData
    Inherits BaseData

    <DataMember> Public timezone_id As Integer
    <DataMember> Public start_time As Date
    <DataMember> Public end_time As Date
    <DataMember> Public monday As Boolean
    <DataMember> Public tuesday As Boolean
    <DataMember> Public wednesday As Boolean
    <DataMember> Public thursday As Boolean
    <DataMember> Public friday As Boolean
    <DataMember> Public saturday As Boolean
    <DataMember> Public sunday As Boolean

    Sub New()
    End Sub

    Sub New(ByVal dr As DataRow)
        Fill(dr)
    End Sub

    Overrides Sub Fill(ByVal dr As DataRow)
        MyBase.Fill(dr)
        timezone_id = NullToInteger(dr.Item("timezone_id"), INVALID_ID)
        ' Both times are read as strings and converted by CDate, so the stored text must be in a
        ' form CDate can parse under the current culture.
        start_time = CDate(NullToString(dr.Item("start_time"), ""))
        end_time = CDate(NullToString(dr.Item("end_time"), ""))
        ' Each day is read separately, so an interval can apply to any subset of the seven days.
        monday = NullToBoolean(dr.Item("monday"))
        tuesday = NullToBoolean(dr.Item("tuesday"))
        wednesday = NullToBoolean(dr.Item("wednesday"))
        thursday = NullToBoolean(dr.Item("thursday"))
        friday = NullToBoolean(dr.Item("friday"))
        saturday = NullToBoolean(dr.Item("saturday"))
        sunday = NullToBoolean(dr.Item("sunday"))
    End Sub
End Class

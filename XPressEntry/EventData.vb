' Describes an event with its time window and option flags, plus lists of users, groups, companies
' and zones that are serialized with it but not read from the row. Both constructors leave those
' lists as empty, non-Nothing instances, and Fill resets them again. Anything in the lists before
' a refill is dropped, and the caller fills them afterwards.
Imports System.ComponentModel
Imports System.Runtime.Serialization

<ParentTable("events", "name ASC", "name")>
<DataContract>
Public Class EventData
    Inherits BaseData

    <DataMember> Public parent_id As Integer
    <DataMember> Public name As String
    <DataMember> Public description As String
    <DataMember> Public start_time As Date
    <DataMember> Public end_time As Date
    <DataMember> Public single_scan_enabled As Boolean
    <DataMember> Public display_expected_users As Boolean
    <DataMember> Public archived As Boolean
    <DataMember> Public ticketing_enabled As Boolean
    <FieldNotSynchronized()> <DataMember> Public users As List(Of UserData)
    <FieldNotSynchronized()> <DataMember> Public groups As List(Of GroupData)
    <FieldNotSynchronized()> <DataMember> Public companies As List(Of CompanyData)
    <FieldNotSynchronized()> <DataMember> Public zones As List(Of ZoneData)


    Public Sub New()
        users = New List(Of UserData)
        companies = New List(Of CompanyData)
        zones = New List(Of ZoneData)
        groups = New List(Of GroupData)
    End Sub
    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        parent_id = NullToInteger(dr("parent_id"), INVALID_ID)
        name = NullToString(dr("name"), "")
        description = NullToString(dr("description"), "")
        end_time = NullToDate(dr("end_time"))
        start_time = NullToDate(dr("start_time"))
        single_scan_enabled = NullToBoolean(dr("single_scan_enabled"))
        display_expected_users = NullToBoolean(dr("display_expected_users"))
        archived = NullToBoolean(dr("archived"))
        ticketing_enabled = NullToBoolean(dr("ticketing_enabled"))
        ' Refilling an existing instance swaps in new empty lists, so code that still holds the
        ' old list references keeps the old contents.
        users = New List(Of UserData)
        companies = New List(Of CompanyData)
        zones = New List(Of ZoneData)
        groups = New List(Of GroupData)
    End Sub
End Class

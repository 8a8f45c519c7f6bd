' Links one event to one user by id, one object per join row; BaseData.Fill reads the common
' columns first, and a null id gets INVALID_ID.
Imports System.Runtime.Serialization

<ParentTable("events_users", "id ASC", "name")>
<DataContract>
Public Class EventsUsersData
    Inherits BaseData

    <DataMember> Public event_id As Integer
    <DataMember> Public user_id As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)

        event_id = NullToInteger(dr("event_id"), INVALID_ID)
        user_id = NullToInteger(dr("user_id"), INVALID_ID)
    End Sub


End Class

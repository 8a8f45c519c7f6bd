' Links one group to one user by id, one object per join row; BaseData.Fill reads the common
' columns first, and a null id gets INVALID_ID.
Imports System.Runtime.Serialization

<ParentTable("groups_users", "created_at ASC", "name")>
<DataContract>
Public Class GroupUserData
    Inherits BaseData

    <DataMember> Public group_id As Integer
    <DataMember> Public user_id As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)

        group_id = NullToInteger(dr("group_id"), INVALID_ID)
        user_id = NullToInteger(dr("user_id"), INVALID_ID)
    End Sub


End Class

' Joins a group to a reader under a timezone id, one object per row. After BaseData.Fill reads the
' common columns, each of the three ids falls back to INVALID_ID when null.
Imports System.Runtime.Serialization

<ParentTable("groups_readers", "id ASC", "name")>
<DataContract>
Public Class GroupReaderData
    Inherits BaseData

    <DataMember> Public group_id As Integer
    <DataMember> Public reader_id As Integer
    <DataMember> Public timezone_id As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)

        group_id = NullToInteger(dr("group_id"), INVALID_ID)
        reader_id = NullToInteger(dr("reader_id"), INVALID_ID)
        timezone_id = NullToInteger(dr("timezone_id"), INVALID_ID)
    End Sub
End Class

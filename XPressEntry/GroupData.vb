' Holds a group's name and second external data from its row after the base columns. Fill never
' sets user_count, which a new instance holds as zero.
Imports System.Runtime.Serialization

<ParentTable("groups", "name ASC", "name")>
<DataContract>
Public Class GroupData
    Inherits BaseData

    <DataMember> Public name As String
    <DataMember> Public external_data_2 As String
    <FieldNotSynchronized()> <DataMember> Public user_count As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)
        name = NullToString(dr("name"), "")
        external_data_2 = NullToString(dr("external_data_2"), "")
    End Sub


End Class

' Holds a named watch list with a description, filled from a DataRow after the base fill, using
' empty strings for null columns.
Imports System.Runtime.Serialization

<ParentTable("watch_lists", "name ASC", "name")>
<DataContract()>
Public Class WatchListData
    Inherits BaseData

    <DataMember> Public name As String
    <DataMember> Public description As String

    Sub New()
    End Sub

    Sub New(ByVal dr As DataRow)
        Fill(dr)
    End Sub

    Overrides Sub Fill(ByVal dr As DataRow)
        MyBase.Fill(dr)
        name = NullToString(dr.Item("name"), "")
        description = NullToString(dr.Item("description"), "")
    End Sub
End Class

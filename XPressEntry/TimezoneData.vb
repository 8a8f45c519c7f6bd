' Holds a named record built from a DataRow; Fill runs the base fill before reading name, with an
' empty string as the null fallback.
Imports System.Runtime.Serialization

<ParentTable("timezones", "name ASC", "name")>
<DataContract()>
Public Class TimezoneData
    Inherits BaseData

    <DataMember> Public name As String

    Sub New()
    End Sub

    Sub New(ByVal dr As DataRow)
        Fill(dr)
    End Sub

    Overrides Sub Fill(ByVal dr As DataRow)
        MyBase.Fill(dr)
        name = NullToString(dr.Item("name"), "")
    End Sub
End Class

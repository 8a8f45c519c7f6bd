' Links one event to one company by id, one object per join row; Fill lets BaseData.Fill read the
' common columns first, and a null id gets INVALID_ID.
Imports System.Runtime.Serialization

<ParentTable("events_companies", "created_at ASC", "name")>
<DataContract>
Public Class EventsCompaniesData
    Inherits BaseData

    <DataMember> Public event_id As Integer
    <DataMember> Public company_id As Integer

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        MyBase.Fill(dr)

        event_id = NullToInteger(dr("event_id"), INVALID_ID)
        company_id = NullToInteger(dr("company_id"), INVALID_ID)
    End Sub


End Class

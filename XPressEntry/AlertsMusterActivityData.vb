Imports System.Runtime.Serialization

<ParentTable("alerts_muster_activities", "timestamp ASC", "name")>
<DataContract()>
Public Class AlertsMusterActivityData
    Inherits BaseData

    <DataMember()> Public alert_id As Integer
    <DataMember()> Public muster_activity_id As Integer
    <DataMember()> Public user_id As Integer


    ''' <summary>
    ''' Marked not synchronized, so it is not read as a column of alerts_muster_activities, and Fill
    ''' leaves it Nothing.
    ''' </summary>
    <FieldNotSynchronized()>
    <DataMember()> Public AlertData As AlertData

    Public Sub New()

    End Sub
    Sub New(ByVal dr As DataRow)
        Fill(dr)
    End Sub

    Public Overrides Sub Fill(ByVal dr As DataRow)
        ' Fill sets id itself rather than calling MyBase.Fill, and each null id or foreign key
        ' becomes INVALID_ID.
        id = NullToInteger(dr("id"), INVALID_ID)
        alert_id = NullToInteger(dr("alert_id"), INVALID_ID)
        muster_activity_id = NullToInteger(dr("muster_activity_id"), INVALID_ID)
        user_id = NullToInteger(dr("user_id"), INVALID_ID)
    End Sub

End Class

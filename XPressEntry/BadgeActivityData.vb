Imports System.Runtime.Serialization

''' <summary>
''' Bound to the badge_activities table, ordered by newest timestamp first.
''' </summary>
<ParentTable("badge_activities", "timestamp DESC", "name")>
<DataContract()>
Public Class BadgeActivityData
    Inherits ActivityData

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Same as the empty constructor followed by Fill.
    ''' </summary>
    Public Sub New(drAct As DataRow)
        MyBase.New()
        Fill(drAct)
    End Sub

    ''' <summary>
    ''' Base fields are filled first. NULL ids become INVALID_ID and NULL text becomes an empty
    ''' string, and the row must hold every column read here.
    ''' </summary>
    Public Overrides Sub Fill(drAct As DataRow)
        MyBase.Fill(drAct)
        door_id = NullToInteger(drAct("door_id"), INVALID_ID)
        ' entry_granted has no NULL fallback, so CBool throws on a NULL value.
        entry_granted = CBool(drAct("entry_granted"))
        badge_id = NullToInteger(drAct("badge_id"), INVALID_ID)
        badge_no = NullToString(drAct("badge_no"), "")
        notes = NullToString(drAct("notes"), "")
        full_text = NullToString(drAct("full_text"), "")
        external_data = NullToString(drAct("external_data"), "")
        external_id = NullToString(drAct("external_id"), "")
        reader_id = NullToInt(drAct("reader_id"), INVALID_ID)
        timestamp = NullToDate(drAct("timestamp"))
        user_id = NullToInt(drAct("user_id"), INVALID_ID)
        zone_end_id = NullToInt(drAct("zone_end_id"), INVALID_ID)
        zone_start_id = NullToInt(drAct("zone_start_id"), INVALID_ID)
    End Sub

End Class

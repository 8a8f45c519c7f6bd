' Builds a visitor from a DataRow. Its attributes name a LEFT JOIN to pictures and the condition
' is_visitor <> 0. Fill copies the name and contact columns and builds a PictureData only when the
' row has picture bytes. It then forces is_visitor to True and only after that calls the base
' fill. start_date and end_date stay as raw column text rather than Date values.
Imports System.Runtime.Serialization

<ParentTable("users", "last_name ASC", "name")>
<JoinedTable(" LEFT JOIN pictures on pictures.id = users.picture_id ")>
<AdditionalWhere("is_visitor <> 0")>
<DataContract()>
Public Class VisitorData
    Inherits BaseData

    <DataMember> Public first_name As String
    <DataMember> Public last_name As String
    <DataMember> Public mi As String
    <DataMember> Public employee_no As String
    <DataMember> Public company_id As Integer
    <DataMember> Public telephone_cell As String
    <DataMember> Public address_zip As String
    <DataMember> Public state As String
    <DataMember> Public address_city As String
    <DataMember> Public address_line_1 As String
    <DataMember> Public address_line_2 As String
    <DataMember> Public email As String
    <DataMember> Public start_date As String
    <DataMember> Public end_date As String
    <DataMember> Public picture_id As Integer
    <DataMember> Public picture As PictureData
    <DataMember> Public badges As List(Of BadgeData)
    <DataMember> Public is_visitor As Boolean

    Sub New()
        is_visitor = True
    End Sub

    Sub New(ByVal drAct As DataRow)
        is_visitor = True
        Fill(drAct)
    End Sub

    Overrides Sub Fill(ByVal drAct As DataRow)
        first_name = NullToString(drAct.Item("first_name"), "")
        last_name = NullToString(drAct.Item("last_name"), "")
        mi = NullToString(drAct.Item("mi"), "")
        employee_no = NullToString(drAct.Item("employee_no"), "")
        company_id = NullToInteger(drAct.Item("company_id"), INVALID_ID)
        address_zip = NullToString(drAct.Item("address_zip"), "")
        state = NullToString(drAct.Item("state"), "")
        address_city = NullToString(drAct.Item("address_city"), "")
        address_line_1 = NullToString(drAct.Item("address_line_1"), "")
        address_line_2 = NullToString(drAct.Item("address_line_2"), "")
        email = NullToString(drAct.Item("email"), "")
        start_date = NullToString(drAct.Item("start_date"), "")
        end_date = NullToString(drAct.Item("end_date"), "")
        ' Item throws ArgumentException if the picture column is absent, and this check sits
        ' outside the Try. A null picture, whether Nothing or DBNull, leaves picture as Nothing.
        If drAct.Item("picture") IsNot Nothing AndAlso drAct.Item("picture") IsNot DBNull.Value Then
            picture = New PictureData
            ' Any exception inside this block is caught and discarded, leaving picture created but
            ' holding only the fields set before the failure.
            Try
                picture.picture = CType(drAct.Item("picture"), Byte())
                If drAct.Item("thumbnail") IsNot DBNull.Value Then picture.thumbnail = CType(drAct.Item("thumbnail"), Byte())
                If drAct.Item("tiny") IsNot DBNull.Value Then picture.tiny = CType(drAct.Item("tiny"), Byte())
                ' The picture's id, external_id and external_data come from the suffixed columns
                ' id1, external_id1 and external_data1, not the unsuffixed ones.
                picture_id = CType(drAct.Item("id1"), Integer)
                picture.id = CType(drAct.Item("id1"), Integer)
                picture.external_id = NullToString(drAct.Item("external_id1"), "")
                picture.external_data = NullToString(drAct.Item("external_data1"), "")
                picture.picture_size = NullToInteger(drAct.Item("picture_size"), 0)
                picture.thumbnails_created = NullToBoolean(drAct.Item("thumbnails_created"))
            Catch ex As Exception

            End Try
        End If
        is_visitor = True
        ' The base fill is called last here, after the visitor fields, whereas the other classes
        ' in these files call it first.
        MyBase.Fill(drAct)
    End Sub
End Class

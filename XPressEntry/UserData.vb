' Describes a person record, plus a separate container for six user-defined text fields. UserData
' is built from a DataRow through Fill, which runs the base fill and then copies the name,
' contact, date and custom columns with empty-string or INVALID_ID fallbacks. full_name then
' formats the stored name parts. UserDefinedFieldData stands alone and is filled through its
' positional constructor or its public fields.
Imports System.Runtime.Serialization

<ParentTable("users", "last_name ASC", "name")>
<DataContract()>
Public Class UserData
    Inherits BaseData

    <DataMember> Public first_name As String
    <DataMember> Public last_name As String
    <DataMember> Public mi As String
    <DataMember> Public employee_no As String
    <DataMember> Public company_id As Integer
    <DataMember> Public role_id As Integer
    <DataMember> Public telephone As String
    <DataMember> Public telephone_cell As String
    <DataMember> Public address_zip As String
    <DataMember> Public state As String
    <DataMember> Public address_city As String
    <DataMember> Public address_line_1 As String
    <DataMember> Public address_line_2 As String
    <DataMember> Public email As String
    <DataMember> Public external_data_2 As String
    <DataMember> Public start_date As Date
    <DataMember> Public end_date As Date
    <DataMember> Public active As Boolean
    <DataMember> Public user_field_data_1 As String
    <DataMember> Public user_field_data_2 As String
    <DataMember> Public user_field_data_3 As String
    <DataMember> Public user_field_data_4 As String
    <DataMember> Public user_field_data_5 As String
    <DataMember> Public user_field_data_6 As String
    <DataMember> Public watch_list_id As Integer
    <DataMember> Public is_visitor As Boolean
    <DataMember> Public guid As String

    ''' <summary>
    ''' This field is not marked DataMember, so the data contract serializer leaves it out. That
    ''' serializer also skips constructors and initializers, so on a deserialized instance this
    ''' field is Nothing rather than an empty Hashtable.
    ''' </summary>
    Public customMapping As New Hashtable

    Sub New()

    End Sub

    Sub New(ByVal drAct As DataRow)
        Fill(drAct)
    End Sub

    Overrides Sub Fill(ByVal drAct As DataRow)
        MyBase.Fill(drAct)

        first_name = NullToString(drAct.Item("first_name"), "")
        last_name = NullToString(drAct.Item("last_name"), "")
        mi = NullToString(drAct.Item("mi"), "")
        employee_no = NullToString(drAct.Item("employee_no"), "")
        company_id = NullToInteger(drAct.Item("company_id"), INVALID_ID)
        role_id = NullToInteger(drAct.Item("role_id"), INVALID_ID)
        telephone = NullToString(drAct.Item("telephone"), "")
        address_zip = NullToString(drAct.Item("address_zip"), "")
        state = NullToString(drAct.Item("state"), "")
        address_city = NullToString(drAct.Item("address_city"), "")
        address_line_1 = NullToString(drAct.Item("address_line_1"), "")
        address_line_2 = NullToString(drAct.Item("address_line_2"), "")
        email = NullToString(drAct.Item("email"), "")
        external_data_2 = NullToString(drAct.Item("external_data_2"), "")
        start_date = NullToDate(drAct.Item("start_date"))
        end_date = NullToDate(drAct.Item("end_date"))
        ' active passes True as its fallback, so a row with no value reads as an active user
        ' rather than an inactive one.
        active = NullToBool(drAct.Item("active"), True)
        user_field_data_1 = NullToString(drAct.Item("user_field_data_1"), "")
        user_field_data_2 = NullToString(drAct.Item("user_field_data_2"), "")
        user_field_data_3 = NullToString(drAct.Item("user_field_data_3"), "")
        user_field_data_4 = NullToString(drAct.Item("user_field_data_4"), "")
        user_field_data_5 = NullToString(drAct.Item("user_field_data_5"), "")
        user_field_data_6 = NullToString(drAct.Item("user_field_data_6"), "")
    End Sub

    ''' <summary>
    ''' Builds "Last, First" and appends the middle initial with a period only when mi is non-empty.
    ''' For last_name Smith, first_name Ann and mi B it returns "Smith, Ann B."; with mi empty it
    ''' returns "Smith, Ann".
    ''' </summary>
    Function full_name() As String
        full_name = NullToString(last_name, "") & ", " & NullToString(first_name, "") & IIf(Not String.IsNullOrEmpty(mi), " " & mi & ".", "")
    End Function
End Class

<DataContract()>
Public Class UserDefinedFieldData
    <DataMember> Public NCUDF1 As String
    <DataMember> Public NCUDF2 As String
    <DataMember> Public NCUDF3 As String
    <DataMember> Public NCUDF4 As String
    <DataMember> Public NCUDF5 As String
    <DataMember> Public NCUDF6 As String

    Sub New()

    End Sub

    ''' <summary>
    ''' Arguments map by position, field1 to NCUDF1 through field6 to NCUDF6. There are no checks,
    ''' so Nothing passes straight through.
    ''' </summary>
    Sub New(ByVal field1 As String, ByVal field2 As String, ByVal field3 As String, ByVal field4 As String, ByVal field5 As String, ByVal field6 As String)
        NCUDF1 = field1
        NCUDF2 = field2
        NCUDF3 = field3
        NCUDF4 = field4
        NCUDF5 = field5
        NCUDF6 = field6
    End Sub
End Class

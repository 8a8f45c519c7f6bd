' Holds the signed-in user's permission flags from a permissions row and answers access checks
' from them. It neither inherits BaseData nor has a Fill, so the DataRow constructor is the only
' path that reads a row.
Imports System.Runtime.Serialization

<DataContract>
Public Class LoggedInUserRoleData
    <DataMember> Public user_id As String
    <DataMember> Public name As String
    <DataMember> Public is_admin As Boolean
    <DataMember> Public can_edit_records As Boolean
    <DataMember> Public can_enter_exit_users As Boolean
    <DataMember> Public can_login As Boolean
    <DataMember> Public can_login_guard_app As Boolean

   Public Sub New()

    End Sub

    Public Sub New(drPermissions As DataRow)
        ' user_id is kept as text: a null column becomes the text of INVALID_ID, which UserID
        ' turns back into a number with CInt.
        user_id = CStr(NullToInt(drPermissions("user_id"), INVALID_ID))
        name = NullToString(drPermissions("name"), "")
        is_admin = NullToBoolean(drPermissions("is_admin"))
        can_edit_records = NullToBoolean(drPermissions("can_edit_records"))
        can_enter_exit_users = NullToBoolean(drPermissions("can_enter_exit_users"))
        can_login = NullToBoolean(drPermissions("can_login"))
        can_login_guard_app = NullToBoolean(drPermissions("can_login_guard_app"))
    End Sub

    Function GetName() As String
        Return name
    End Function
   Function UserID() As Integer
        Return CInt(user_id)
    End Function
    Function IsAdmin() As Boolean
        Return is_admin
    End Function
    ''' <summary>
    ''' Admins pass every check. Viewing needs any one of four flags, so a user with only can_login
    ''' can view but not edit.
    ''' </summary>
    Function CanView() As Boolean
        Return is_admin Or can_edit_records Or can_login_guard_app Or can_login
    End Function
    Function CanEnterExit() As Boolean
        Return is_admin Or can_enter_exit_users
    End Function
    Function CanEdit() As Boolean
        Return is_admin Or can_edit_records
    End Function
End Class

' Carries one reader event as a flat set of strings, ids and flags, and turns it into either an
' activity record or a one-line display text. BuildActivityData picks the record type from the
' access, muster and verify flags and copies the shared fields into it. BuildDisplay picks a label
' from those flags plus login, logout and credential error. Nothing stops several flags being set,
' so both methods settle overlaps by testing in a fixed order.
Imports System.Runtime.Serialization
Imports System.Text

<DataContract>
Public Class EventInfo

    <DataMember> Public iActivityID As Integer
    <DataMember> Public iUserID As Integer
    <DataMember> Public sBadgeNo As String
    <DataMember> Public sDoor As String
    <DataMember> Public iReaderId As Integer
    <DataMember> Public sReader As String
    <DataMember> Public sZoneEnd As String
    <DataMember> Public sZoneStart As String
    <DataMember> Public sUserName As String
    <DataMember> Public sMessage As String
    <DataMember> Public sTimeStampSQL As String
    <DataMember> Public dTimeStamp As DateTime
    <DataMember> Public sActivity As String
    <DataMember> Public sCompany As String
    <DataMember> Public bDuplicate As Boolean
    <DataMember> Public bLogin As Boolean
    <DataMember> Public bLogout As Boolean
    <DataMember> Public bAccess As Boolean
    <DataMember> Public bEventScan As Boolean
    <DataMember> Public bMuster As Boolean
    <DataMember> Public bVerify As Boolean
    <DataMember> Public bMessage As Boolean
    <DataMember> Public bEntryGranted As Boolean
    <DataMember> Public bCredentialError As Boolean
    <DataMember> Public sUpdatedAt As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Access wins over muster, and muster over verify. If none of the three is set, for example
    ''' for a login, Nothing is returned and callers must check for it.
    ''' </summary>
    Public Function BuildActivityData() As ActivityData
        Dim data As ActivityData = Nothing
        If bAccess Then
            data = New BadgeActivityData
        ElseIf bMuster Then
            data = New MusterActivityData
        ElseIf bVerify Then
            data = New VerifyActivityData
        Else
            Return Nothing
        End If
        data.entry_granted = Me.bEntryGranted
        data.reader_id = Me.iReaderId
        data.badge_no = Me.sBadgeNo
        data.user_id = Me.iUserID
        data.user_name = Me.sUserName
        data.timestamp = Me.dTimeStamp
        data.notes = Me.sMessage
        Return data
    End Function

    ''' <summary>
    ''' Tests login first, then logout, access, verify, muster and credential error; bDuplicate,
    ''' bEventScan and bMessage are never read. A denied access on reader R1 with badge 123 and user
    ''' 5 gives "Access Denied Reader R1 Badge 123 User ID: 5". A credential error gives only
    ''' "Credential Error Reader R1".
    ''' </summary>
    Public Function BuildDisplay() As String
        Dim sDisplay As New StringBuilder
        Dim bUserDetails As Boolean = True
        If bLogin Then
            sDisplay.Append("Login: ")
        ElseIf bLogout Then
            sDisplay.Append("Logout: ")
        ElseIf bAccess Then
            sDisplay.Append("Access ")
            If bEntryGranted Then
                sDisplay.Append("Granted ")
            Else
                sDisplay.Append("Denied ")
            End If
        ElseIf bVerify Then
            sDisplay.Append("Verify ")
            If bEntryGranted Then
                sDisplay.Append("Granted ")
            Else
                sDisplay.Append("Denied ")
            End If
        ElseIf bMuster Then
            sDisplay.Append("Muster: ")
        ElseIf bCredentialError Then
            sDisplay.Append("Credential Error ")
            bUserDetails = False
        Else
            sDisplay.Append("Other Message ")
            bUserDetails = False
        End If
        sDisplay.Append("Reader " & sReader)
        If bUserDetails Then
            sDisplay.Append(" Badge " & sBadgeNo & " User ID: " & iUserID)
        End If
        Return sDisplay.ToString
    End Function

End Class

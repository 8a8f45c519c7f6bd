Imports System.Runtime.Serialization

''' <summary>
''' One message in the log queue. It also goes to service clients through
''' IXPressEntryAPICallbacks.ServerLogActivity, so it is a data contract. iID is -1 until the
''' entry is stored in server_logs.
''' </summary>
<DataContract()>
Public Class LogEntry
    <DataMember()> Public iID As Integer = -1
    <DataMember()> Public iType As LOG_TYPE
    <DataMember()> Public iSource As LOG_SOURCE
    <DataMember()> Public sMsg As String
    <DataMember()> Public created_at As Date
    <DataMember()> Public updated_at As Date

    ''' <summary>
    ''' Stamped in UTC, as datetimes are stored in the database.
    ''' </summary>
    Public Sub New(ByVal iType As LOG_TYPE, ByVal sMsg As String, ByVal iSource As LOG_SOURCE)
        Me.iType = iType
        Me.sMsg = sMsg
        Me.iSource = iSource
        created_at = Date.UtcNow
        updated_at = created_at
    End Sub

    Public Shared Function GetLogSourceName(ByVal iSource As LOG_SOURCE) As String
        Return iSource.ToString()
    End Function

    Public Shared Function GetLogTypeName(ByVal iType As LOG_TYPE) As String
        Return iType.ToString()
    End Function
End Class

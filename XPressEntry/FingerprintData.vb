' Holds a user's stored fingerprint: finger number, template bytes with their type, raw capture
' bytes and a second external data string. The DataRow constructor runs BaseData.Fill and then
' Fill. Fill reads only this class's columns, so refilling an instance leaves the base fields as
' they were.
Imports System.Runtime.Serialization

<ParentTable("fingerprints", "id ASC", "name")>
<DataContract>
Public Class FingerprintData
    Inherits BaseData

    <DataMember> Public user_id As Integer
    <DataMember> Public external_data_2 As String
    <DataMember> Public template As Byte()
    <DataMember> Public template_type As String
    <DataMember> Public finger As Integer
    <DataMember> Public raw_data As Byte()

    Public Sub New()

    End Sub


    Public Sub New(dr As DataRow)
        MyBase.Fill(dr)
        Fill(dr)
    End Sub
    Public Overrides Sub Fill(dr As DataRow)
        user_id = NullToInteger(dr("user_id"), INVALID_ID)
        external_data_2 = NullToString(dr("external_data_2"), "")
        ' finger falls back to -1 rather than INVALID_ID.
        finger = NullToInteger(dr("finger"), -1)

        ' Each byte column stays Nothing when it is DBNull or when the cast to Byte() throws,
        ' since the exception is swallowed; callers must handle a missing template.
        template = Nothing
        If dr("template") IsNot DBNull.Value Then
            Try
                template = CType(dr("template"), Byte())
            Catch ex As Exception

            End Try
        End If

        raw_data = Nothing
        If dr("raw_data") IsNot DBNull.Value Then
            Try
                raw_data = CType(dr("raw_data"), Byte())
            Catch ex As Exception

            End Try
        End If
        template_type = NullToString(dr("template_type"), "")
    End Sub

End Class

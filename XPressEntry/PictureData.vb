' Holds a picture, its thumbnail and tiny versions as byte arrays with a size and an employee
' number, read from a pictures row. Fill does not call BaseData.Fill, so only these columns load.
Imports System.Runtime.Serialization

<ParentTable("pictures", "id ASC", "name")>
<DataContract>
Public Class PictureData
    Inherits BaseData

    <DataMember> Public picture As Byte()
    <DataMember> Public thumbnail As Byte()
    <DataMember> Public tiny As Byte()
    <DataMember> Public thumbnails_created As Boolean
    <DataMember> Public picture_size As Integer
    <DataMember> Public employee_no As String

    Public Sub New()

    End Sub

    Public Sub New(dr As DataRow)
        Fill(dr)
    End Sub

    Overrides Sub Fill(dr As DataRow)

        picture = Nothing
        ' A DBNull value is not Nothing, so it reaches the cast, which throws and is swallowed.
        ' The field is then left Nothing, as for any other non-byte value.
        If dr("picture") IsNot Nothing Then
            Try
                picture = CType(dr("picture"), Byte())
            Catch ex As Exception

            End Try
        End If

        thumbnail = Nothing
        If dr("thumbnail") IsNot Nothing Then
            Try
                thumbnail = CType(dr("thumbnail"), Byte())
            Catch ex As Exception

            End Try
        End If
        tiny = Nothing
        If dr("tiny") IsNot Nothing Then
            Try
                tiny = CType(dr("tiny"), Byte())
            Catch ex As Exception

            End Try
        End If
        ' picture_size falls back to -1 rather than INVALID_ID.
        picture_size = NullToInteger(dr("picture_size"), -1)
        employee_no = NullToString(dr("employee_no"), "")


    End Sub

End Class

' Returns the public fields of a type, including inherited instance fields, as a list via
' reflection.
Imports Microsoft.VisualBasic
Imports System.Reflection


Public Module modDataManagerClasses

    Public Function BuildFieldInfoFromObject(t As Type) As List(Of FieldInfo)
        Dim data As New List(Of FieldInfo)

        For Each fi In t.GetFields()
            data.Add(fi)
        Next

        Return data
    End Function

   
End Module

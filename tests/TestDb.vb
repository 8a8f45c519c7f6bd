Imports System.Data.SQLite

''' <summary>
''' A new SQLite database made from the shipped schema.sql, in a folder of its own.
''' </summary>
Public Class TestDb
    Public ReadOnly sDir As String
    Public ReadOnly sConnString As String

    Public Sub New(Optional ByVal bWithSchema As Boolean = True)
        sDir = IO.Path.Combine(IO.Path.GetTempPath(), "xpe-test-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(sDir)
        sConnString = "Data Source=" & IO.Path.Combine(sDir, "xpe.db")
        If bWithSchema Then Exec(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
    End Sub

    ''' <summary>
    ''' Runs sSQL with its values bound to @p0, @p1, ...; returns the last inserted row id.
    ''' </summary>
    Public Function Exec(ByVal sSQL As String, ParamArray oValues() As Object) As Long
        Return Run(sSQL, oValues, Function(cmd)
                                      cmd.ExecuteNonQuery()
                                      Return cmd.Connection.LastInsertRowId
                                  End Function)
    End Function

    Public Function Query(ByVal sSQL As String, ParamArray oValues() As Object) As DataTable
        Return Run(sSQL, oValues, Function(cmd)
                                      Dim dt As New DataTable
                                      dt.Load(cmd.ExecuteReader())
                                      Return dt
                                  End Function)
    End Function

    Private Function Run(Of T)(ByVal sSQL As String, ByVal oValues() As Object, ByVal fnRun As Func(Of SQLiteCommand, T)) As T
        Using conn As New SQLiteConnection(sConnString)
            conn.Open()
            Using cmd As New SQLiteCommand(sSQL, conn)
                For i = 0 To oValues.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, oValues(i))
                Next
                Return fnRun(cmd)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Waits up to five seconds for bDone to become true.
    ''' </summary>
    Public Shared Function WaitFor(ByVal bDone As Func(Of Boolean)) As Boolean
        Dim sw = Stopwatch.StartNew()
        While Not bDone()
            If sw.ElapsedMilliseconds > 5000 Then Return False
            Threading.Thread.Sleep(50)
        End While
        Return True
    End Function
End Class

Imports System.Data.Common

''' <summary>
''' XPressEntry's database. It is the logging Database, so a cDb can be handed to the log queue
''' too; SQL Server queries go through XPressEntry's own ReplaceSQLServerSpecificConstructs.
''' </summary>
Public Class cDb
    Inherits Ralvaria.Logging.Database

    Public Sub New(ByVal sConnString As String, ByVal sConnType As String)
        MyBase.New(sConnString, sConnType)
    End Sub

    ''' <summary>
    ''' Turns a configured type name such as "SQLite" or "SQL Server" into its ADO.NET provider
    ''' name. Any other name, a provider name among them, is returned as it is.
    ''' </summary>
    Public Shared Function GetDbConnNameType(ByVal sConnType As String) As String
        Select Case LCase(Replace(sConnType, " ", ""))
            Case "sqlite"
                Return "System.Data.SQLite"
            Case "sqlserver"
                Return "System.Data.SqlClient"
        End Select
        Return sConnType
    End Function

    Public Function ConnectionString() As String
        Return m_sConnString
    End Function

    ''' <summary>
    ''' Opens and closes a connection of its own when conn is Nothing. On an error, sErr gets the
    ''' message and Nothing is returned. Columns that come back twice get a 1 suffix (id1).
    ''' </summary>
    Public Function GetDataTableBySQL(ByVal sSQL As String, ByVal lstParams As List(Of DbParameter), Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable
        Dim bOwnConn As Boolean = conn Is Nothing
        Try
            If bOwnConn Then
                conn = CreateDbConnection("")
                conn.Open()
            End If
            Using cmd As DbCommand = NewDbCommand(sSQL, conn)
                cmd.Transaction = trans
                If lstParams IsNot Nothing Then cmd.Parameters.AddRange(lstParams.ToArray())
                Dim da As DbDataAdapter = Factory().CreateDataAdapter()
                da.SelectCommand = cmd
                Dim dt As New DataTable
                da.Fill(dt)
                Return dt
            End Using
        Catch ex As Exception
            sErr = ex.Message
            Return Nothing
        Finally
            If bOwnConn AndAlso conn IsNot Nothing Then conn.Close()
        End Try
    End Function

    Protected Overrides Function ReplaceSQLServerSpecificConstructs(ByVal sSQL As String, ByVal conn As DbConnection) As String
        Return modSQLServerHelpers.ReplaceSQLServerSpecificConstructs(sSQL, conn)
    End Function
End Class

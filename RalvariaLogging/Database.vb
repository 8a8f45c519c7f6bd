Imports System.Data.Common
Imports System.Data.SqlClient

''' <summary>
''' A database given by a connection string and the ADO.NET provider name of its connection type:
''' "System.Data.SQLite" or "System.Data.SqlClient". SQL run on a SQL Server connection goes
''' through ReplaceSQLServerSpecificConstructs first.
''' </summary>
Public Class Database
    Protected m_sConnString As String = ""
    Protected m_sConnType As String = ""

    Public Sub New(ByVal sConnString As String, ByVal sConnType As String)
        m_sConnString = sConnString
        m_sConnType = sConnType
    End Sub

    Protected Function Factory() As DbProviderFactory
        Select Case m_sConnType
            Case "System.Data.SQLite"
                Return System.Data.SQLite.SQLiteFactory.Instance
            Case "System.Data.SqlClient"
                Return SqlClientFactory.Instance
        End Select
        Throw New Exception("Unsupported Database Type: " + m_sConnType)
    End Function

    ''' <summary>
    ''' An empty sConnString means this database's own connection string. The connection is
    ''' returned closed.
    ''' </summary>
    Public Function CreateDbConnection(ByVal sConnString As String) As DbConnection
        Dim conn As DbConnection = Factory().CreateConnection()
        If String.IsNullOrEmpty(sConnString) Then sConnString = m_sConnString
        conn.ConnectionString = sConnString
        Return conn
    End Function

    Public Function NewDbCommand(ByVal sSQL As String, ByVal conn As DbConnection) As DbCommand
        Dim cmd As DbCommand = Factory().CreateCommand()
        If TypeOf conn Is SqlConnection Then sSQL = ReplaceSQLServerSpecificConstructs(sSQL, conn)
        cmd.CommandText = sSQL
        cmd.Connection = conn
        Return cmd
    End Function

    ''' <summary>
    ''' The name is kept as given, so a parameter named "source" is found as Parameters("source")
    ''' and binds to @source in the SQL.
    ''' </summary>
    Public Function NewDbParameter(ByVal sName As String, ByVal iDbType As DbType, ByVal oValue As Object) As DbParameter
        Dim param As DbParameter = Factory().CreateParameter()
        param.ParameterName = sName
        param.DbType = iDbType
        param.Value = oValue
        Return param
    End Function

    ''' <summary>
    ''' Runs on the connection and transaction it is given. On an error, sErr gets the message and
    ''' Nothing is returned.
    ''' </summary>
    Public Function ExecuteScalarQuery(ByVal sSQL As String, ByVal sConnString As String, ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Object
        Try
            Using cmd As DbCommand = NewDbCommand(sSQL, conn)
                cmd.Transaction = trans
                Return cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            sErr = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' SQL text that returns the id of the row last inserted on the same connection.
    ''' </summary>
    Public Function SQL_LAST_INSERTED_IDENTITY() As String
        If m_sConnType = "System.Data.SqlClient" Then Return "SELECT @@IDENTITY"
        Return "SELECT last_insert_rowid()"
    End Function

    Protected Overridable Function ReplaceSQLServerSpecificConstructs(ByVal sSQL As String, ByVal conn As DbConnection) As String
        Return modSQLServerHelpers.ReplaceSQLServerSpecificConstructs(sSQL, conn)
    End Function
End Class

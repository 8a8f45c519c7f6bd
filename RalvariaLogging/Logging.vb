' Declares the delegate shape for writing a log entry and a service contract for database work.
' WriteLogDelegate has the same parameters as Logging.AddToDatabaseLog, so that method can be
' passed wherever the delegate is expected. IDatabase exposes connection settings, queries,
' inserts, updates and logging as service operations. Many of its members take an optional
' connection and transaction so that several calls can share one transaction. Many also report
' failures through a ByRef sErr string.
Imports System.Data.Common
Imports System.ServiceModel
' The log files are used primarily for tracking errors that have occured and monitoring program operations
' The actual operations to log files are all performed by a LogQueueHandler that handles the threaded reading and writing 
' from the log queue into the database and the log files. The Logging module is simply an 
' interface that encapsulates the Logqueuehandler that can just be used nicely
' when called in library form.
Public Delegate Sub WriteLogDelegate(ByVal sMsg As String, ByVal iType As LOG_TYPE, ByVal iSource As LOG_SOURCE)
''' <summary>
''' ServiceContract marks the interface as a WCF contract. A member is exposed only if it also
''' carries OperationContract, which is why each member below has one.
''' </summary>
<ServiceContract()>
Public Interface IDatabase
    <OperationContract()>
    Function ConnectionString() As String

    <OperationContract()>
    Function ConnectionType() As String

    <OperationContract()>
    Sub SetConnString(ByVal sConnString As String, ByVal sConnType As String)

    <OperationContract()>
    Sub AddNewDBParameter(ByRef cmd As DbCommand, ByVal sFieldName As String, ByVal oData As Object)

    ''' <summary>
    ''' Unlike Logging.AddToDatabaseLog, this takes the type as a string and has no source
    ''' parameter. Callers cannot pass LOG_TYPE or LOG_SOURCE values through it directly.
    ''' </summary>
    <OperationContract()>
    Sub AddToDatabaseLog(ByVal S As String, ByVal sType As String)

    <OperationContract()>
    Sub CloseCmdAndConn(ByRef cmd As DbCommand, ByRef conn As DbConnection)

    <OperationContract()>
    Function CreateOrLookupTableRercordFromIDAndName(ByVal sIDValue As String, ByVal sNameValue As String, ByVal sTablename As String, ByVal sfieldname As String, ByVal bPartialNameSearch As Boolean, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer

    <OperationContract()>
    Function DBTypeName(ByVal sDbType As String) As String

    <OperationContract()>
    Function DoRecordsExist(ByVal sSQL As String, Optional ByVal oParamaters As List(Of DbParameter) = Nothing, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean

    <OperationContract()>
    Function ExecuteNonQuery(ByRef sSQL As String, Optional ByRef sErr As String = "", Optional ByVal connection As DbConnection = Nothing, Optional ByVal transaction As DbTransaction = Nothing) As Integer

    ''' <summary>
    ''' WCF needs operation names that are unique within a contract, and overloads share the method
    ''' name. This overload of ExecuteNonQuery is given its own Name so the contract can be built.
    ''' </summary>
    <OperationContract(Name:="ExecuteNonQueryWithParameters")>
    Function ExecuteNonQuery(ByRef sSQL As String, ByVal lstParams As List(Of DbParameter), Optional ByRef sErr As String = "", Optional ByVal connection As DbConnection = Nothing, Optional ByVal transaction As DbTransaction = Nothing) As Integer

    <OperationContract()>
    Function GetDataRowsBySQL(ByVal sSQL As String, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection

    <OperationContract()>
    Function GetDataTableBySQL(ByVal sSQL As String, Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable

    ''' <summary>
    ''' GetDataTableBySQL has three overloads. The first keeps the method name, and this one is
    ''' renamed so the operation names do not collide.
    ''' </summary>
    <OperationContract(Name:="GetDataTableBySQLWithParameters")>
    Function GetDataTableBySQL(ByVal sSQL As String, ByVal lstParams As List(Of DbParameter), Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable

    ''' <summary>
    ''' The third overload also needs its own operation name. It differs from the one above only in
    ''' taking its parameters as a list of strings.
    ''' </summary>
    <OperationContract(Name:="GetDataTableBySQLWithStringParameters")>
    Function GetDataTableBySQL(ByVal sSQL As String, ByVal lstParameters As List(Of String), Optional ByVal conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable

    <OperationContract()>
    Function GetExceptionText(ByVal e As Exception, Optional ByVal iDepth As Integer = 5) As String

    <OperationContract()>
    Function GetSQLForFullName() As String

    <OperationContract()>
    Function InsertRecord(ByVal lsFields As List(Of String), ByVal loData As List(Of Object), ByVal sTable As String, Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByRef trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional ByVal bCloseConn As Boolean = True, Optional ByRef iLastInsertedID As Int32 = -1) As Boolean

    <OperationContract()>
    Function NoSingleQuote(ByVal sValue As String) As String

    ''' <summary>
    ''' Returns SQL text, not an ID. LogQueueHandler runs the text from a same-named call through
    ''' ExecuteScalarQuery on the insert's own connection and transaction, so the identity it reads
    ''' belongs to that insert.
    ''' </summary>
    <OperationContract()>
    Function SQL_LAST_INSERTED_IDENTITY() As String

    <OperationContract()>
    Function TestConnection(Optional ByRef sErr As String = "") As Boolean

    <OperationContract()>
    Function UpdateRecord(ByVal lsFields As List(Of String), ByVal loData As List(Of Object), ByVal sTable As String, ByVal sConnString As String, Optional ByRef sWhere As String = "", Optional ByRef iRowsAffected As Integer = 0, Optional ByRef conn As DbConnection = Nothing, Optional ByVal trans As DbTransaction = Nothing, Optional ByRef sErr As String = "", Optional bCloseConn As Boolean = True) As Integer

End Interface

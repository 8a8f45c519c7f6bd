Imports System.Data.Common
Imports System.ServiceModel
''' <summary>
''' This is the primary interface that implements all of the client calls to the WCF server, broken down to smaller components
''' </summary>
<ServiceContract(CallbackContract:=GetType(IXPressEntryAPICallbacks),
                 SessionMode:=SessionMode.Required,
                 ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryService
    Inherits IXPressEntryCommonAPI,
        IXPressEntryMusterAPI,
        IRalvariaRFIDReaders,
        IXPressEntryDataManagerControls,
        IXPressEntryEvents,
        IDisposable


    <OperationContract()>
    Function IsBadgeNumberInUse(ByVal sBadge As String, ByVal sUserID As String, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function SaveOrUpdateBadge(bd As BadgeData, Optional ByRef sErr As String = "", Optional bDeleteBadge As Boolean = False, Optional ByRef iBadgeId As Integer = INVALID_ID) As Boolean
    <OperationContract()>
    Function DeleteBadge(iID As Integer, Optional ByRef sErr As String = "") As Boolean
    <OperationContract()>
    Function GetBadges(iLimit As Integer, iOffset As Integer, iID As Integer, Optional ByRef sErr As String = "") As List(Of BadgeData)

    <OperationContract()>
    Function GetAllReaders(ByRef sErr As String) As List(Of ReaderData)
    <OperationContract()>
    Function GetAllHandhelds(ByRef sErr As String) As List(Of ReaderData)
    <OperationContract()>
    Function GetExternalReadersForPanel(iPanelID As Integer, ByRef sErr As String) As List(Of ReaderData)
    <OperationContract()>
    Function GetAllDoors(ByRef sErr As String) As List(Of DoorData)

    <OperationContract()>
    Function GetFilteredReaders(bRFIDOnly As Boolean, bEnabledOnly As Boolean, Optional ByRef sErr As String = "") As List(Of ReaderData)

    <OperationContract()>
    Function GetBadgeActivity(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As List(Of ActivityData)

    <OperationContract()>
    Function GetBadgeActivityDataTable(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As DataTable

    <OperationContract()>
    Function GetAlerts(iLimit As Integer, iOffset As Integer, Optional ByRef sErr As String = "") As List(Of AlertData)
    <OperationContract()>
    Function UpdateAlerts(Optional bAcknowledge As Boolean = True, Optional iID As Integer = INVALID_ID) As Boolean


    <OperationContract()>
    Function GetLoggedInRole() As LoggedInUserRoleData
    <OperationContract()>
    Function GetUserDefinedFields() As UserDefinedFieldData


    ''' <summary>
    ''' callbacks
    ''' </summary>
    Event OnServerActivityEvents(lstInfo As List(Of EventInfo), iQueueCount As Integer)
    Event OnAlertEvents(lstAlerts As List(Of AlertData), iQueueCount As Integer)
    Event OnUpdateUIFromRFIDReaderChanges(iConnectStatus As Integer, localId As Integer)

    Event OnUpdateUIActuateRelay(iRFIDReaderID As Integer, bSuccess As Boolean, bOn As Boolean, iPort As Integer, sErr As String)
    Event OnUpdateUiFromFreedomBoardUpdated(iRFID As Integer, iBadges As Integer, iBadgeLength As Integer)

    Event OnRFIDMessage(LogLevel As RFID_LOG_LEVEL, sMsg As String, sIPAndPort As String, iRFIDType As Integer, iReaderID As Integer)
    Event OnDataManagerLoggedEvent(sEvent As String, lvl As LOG_LEVEL)
    Event OnDataManagerZoneOccupanciesChanged()

    Event OnServerLogActivity(lstLM As List(Of Ralvaria.Logging.LogEntry))
    Event OnMessageToClients(sMsg As String)


    Event OnFullSyncStatusChange(bRunning As Boolean)
    Event OnPartialSyncStatusChange(bRunning As Boolean)
    Event OnActivitySyncStatusChange(bRunning As Boolean)
    Event OnReaderStreamConnected(sGUID As String)
    Event OnReaderStreamDisconnected(sGUID As String)

    Event OnReaderChanged(rdr As ReaderData)

    Event OnReaderDoorChanged(rdr As ReaderData)

    Event OnDataUpdatedFromDataManagerOrImport(ht As Hashtable)

    Event OnServiceStatusChanged(bConnected As Boolean, sErr As String)

    Event OnActivityProcessed(sTime As String)
    Event OnFullSyncProcessed(sTime As String)
    Event OnEventModified(iEventID As Integer)
    <OperationContract()>
    Function SendHandheldControlMessage(lstReaderIDs As List(Of Integer), iControlMessage As Integer, iUserID As Integer, sMsg As String) As Boolean


    <OperationContract()>
    Sub DownloadSMSDataNow()
    <OperationContract()>
    Function GetConfiguration() As Hashtable
    <OperationContract()>
    Function SetConfiguration(ht As Hashtable) As Boolean
    <OperationContract()>
    Sub StopServerAndClasses()
    <OperationContract()>
    Function StartServerAndClasses(ByRef sErr As String) As Boolean

    <OperationContract()>
    Sub XPESettingsUpdated()
    <OperationContract()>
    Sub UpdateCachedVersionsResponse()
    <OperationContract()>
    Function GetConnectedReaderStreams() As ArrayList


End Interface

<ServiceContract()>
Public Interface IcDb
    <OperationContract()>
    Function ConnectionString() As String
    <OperationContract()>
    Function ConnectionType() As String
    <OperationContract()>
    Sub SetConnString(sConnString As String, sConnType As String)

    <OperationContract()>
    Sub AddNewDBParameter(ByRef cmd As DbCommand, sFieldName As String, oData As Object)

    <OperationContract()>
    Sub AddToDatabaseLog(S As String, sType As String)

    <OperationContract()>
    Sub CloseCmdAndConn(ByRef cmd As DbCommand, ByRef conn As DbConnection)

    <OperationContract()>
    Function CreateOrLookupTableRercordFromIDAndName(sIDValue As String, sNameValue As String, sTablename As String, sfieldname As String, bPartialNameSearch As Boolean, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Integer

    <OperationContract()>
    Function DBTypeName(sDbType As String) As String
    ''' <summary>
    ''' This can be called inside a transaction or from an open connection, or here it will create an instance of the open connection
    ''' NOTE: This calls GetDataRowsBySQL so it doesn't close the connection. this is on purpose
    ''' </summary>
    ''' <param name="sSQL">the SQL to run</param>
    ''' <param name="sErr">the error message</param>
    <OperationContract()>
    Function DoRecordsExist(sSQL As String, Optional oParamaters As List(Of DbParameter) = Nothing, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As Boolean

    ''' <summary>
    ''' DBTypeData is used in derived Data object like UserData, BadgeData, ... It add some properties like name, type, create date,...
    ''' </summary>
    ''' <returns>This function run a SQL: "UPDATE Users SET Active = 0 WHERE ID = 1 --> "DELETE" is always replace by "UPDATE"</returns>
    ''' <remarks>TAKE CARE when you process the data, there is a bug in the return, If you look at the function at end of data base action
    '''         you will see in desactive mode this give the number of update but in active mode, this gives the indentity ID if insert or number
    '''         of frecord inserted if update</remarks>
    <OperationContract()>
    Overloads Function ExecuteNonQuery(ByRef sSQL As String, Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer

    ''' <summary>
    ''' DBTypeData is used in derived Data object like UserData, BadgeData, ... It add some properties like name, type, create date,...
    ''' </summary>
    ''' <returns>This function run a SQL: "UPDATE Users SET Active = 0 WHERE ID = 1 --> "DELETE" is always replace by "UPDATE"</returns>
    ''' <remarks>TAKE CARE when you process the data, there is a bug in the return, If you look at the function at end of data base action
    '''         you will see in desactive mode this give the number of update but in active mode, this gives the indentity ID if insert or number
    '''         of frecord inserted if update</remarks>
    <OperationContract(Name:="ExecuteNonQueryWithParameters")>
    Overloads Function ExecuteNonQuery(ByRef sSQL As String, lstParams As List(Of DbParameter), Optional ByRef sErr As String = "", Optional connection As DbConnection = Nothing, Optional transaction As DbTransaction = Nothing) As Integer

    ''' <summary>
    ''' This can be called inside a transaction or from an open connection, or here it will create an instance of the open connection
    ''' NOTE: This calls GetDataRowsBySQL so it doesn't close the connection. this is on purpose
    ''' </summary>
    ''' <param name="sSQL">the SQL to run</param>
    ''' <param name="sErr">the error message</param>
    <OperationContract()>
    Function GetDataRowsBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataRowCollection


    ''' <summary>
    ''' This can be called passing an open connection, or here it will create an instance of the open connection
    ''' </summary>
    ''' <param name="sSQL">The SQL to run</param>
    <OperationContract()>
    Overloads Function GetDataTableBySQL(sSQL As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable

    <OperationContract(Name:="GetDataTableBySQLWithParameters")>
    Overloads Function GetDataTableBySQL(sSQL As String, lstParams As List(Of DbParameter), Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing, Optional ByRef sErr As String = "") As DataTable


    <OperationContract()>
    Function GetExceptionText(e As Exception, Optional iDepth As Integer = 5) As String
    <OperationContract()>
    Function GetSQLForFullName() As String

    <OperationContract()>
    Function InsertRecord(lsFields As List(Of String), _
                     loData As List(Of Object), _
                     sTable As String, _
               Optional ByRef iRowsAffected As Integer = 0, _
               Optional ByRef conn As DbConnection = Nothing, _
               Optional ByRef trans As DbTransaction = Nothing, _
               Optional ByRef sErr As String = "", _
               Optional bCloseConn As Boolean = True, _
               Optional ByRef iLastInsertedID As Integer = INVALID_ID) As Boolean

    <OperationContract()>
    Function NoSingleQuote(sValue As String) As String
    <OperationContract()>
    Function SQL_LAST_INSERTED_IDENTITY() As String
    <OperationContract()>
    Function TestConnection(Optional ByRef sErr As String = "") As Boolean

    <OperationContract()>
    Function UpdateRecord(lsFields As List(Of String), _
                          loData As List(Of Object), _
                          sTable As String, _
                          sConnString As String, _
                          Optional ByRef sWhere As String = "", _
                          Optional ByRef iRowsAffected As Integer = 0, _
                          Optional ByRef conn As DbConnection = Nothing, _
                          Optional trans As DbTransaction = Nothing, _
                          Optional ByRef sErr As String = "", _
                          Optional bCloseConn As Boolean = True) As Integer

End Interface

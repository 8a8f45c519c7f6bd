Imports System.ServiceModel

<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryAPICallbacks
    Inherits IXPressEntryEventsCallbacks

#Region "XPressEntry-Events"
    ''' <summary>
    ''' called to log an event on the server.
    ''' </summary>
    ''' <param name="sEvent">The event String</param>
    ''' <param name="lvl">The level of the event</param>
    <OperationContract(isOneWay:=True)>
    Sub DataManagerLoggedEvent(ByVal sEvent As String, ByVal lvl As LOG_LEVEL)

    'let us know of general zone occupancies
    <OperationContract(isOneWay:=True)>
    Sub DataManagerZoneOccupanciesChanged()

    <OperationContract(isOneWay:=True)>
    Sub ActivitySyncStatusChange(ByVal bRunning As Boolean)

    <OperationContract(isOneWay:=True)>
    Sub PartialSyncStatusChange(ByVal bRunning As Boolean)

    <OperationContract(isOneWay:=True)>
    Sub FullSyncStatusChange(ByVal bRunning As Boolean)

    <OperationContract(isOneWay:=True)>
    Sub ServerActivityEvents(ByVal te As List(Of EventInfo), ByVal iQueueCount As Integer)

    <OperationContract(isOneWay:=True)>
    Sub AlertEvents(ByVal lstAlerts As List(Of AlertData), ByVal iQueueCount As Integer)

    <OperationContract(isOneWay:=True)>
    Sub MessageToClients(ByVal sMsg As String)

    <OperationContract()>
    Sub ServerLogActivity(ByVal lstLM As List(Of Ralvaria.Logging.LogEntry))


#End Region

#Region "XPressEntry Readers"

    ''' <summary>
    ''' a call back to indiciate a stream has connected to the data manager
    ''' </summary>
    ''' <param name="sGUID"></param>
    <OperationContract(isOneWay:=True)>
    Sub ReaderStreamConnected(ByVal sGUID As String)

    ''' <summary>
    ''' a call back to indicate a stream has disconnected
    ''' </summary>
    ''' <param name="sGUID"></param>
    <OperationContract(isOneWay:=True)>
    Sub ReaderStreamDisconnected(ByVal sGUID As String)

    ''' <summary>
    ''' Called when a door defined by a specific reader on the data manager has a status change
    ''' </summary>
    ''' <param name="rdr">The reader and door definition for which the change has occured. </param>
    ''' <remarks></remarks>
    <OperationContract(isOneWay:=True)>
    Sub ReaderDoorChanged(ByVal rdr As ReaderData)

    ''' <summary>
    ''' Called when a reader's connectivity status changes
    ''' </summary>
    ''' <param name="rdr"></param>
    <OperationContract(isOneWay:=True)>
    Sub ReaderChanged(ByVal rdr As ReaderData)

#End Region

#Region "XPressEntry Data Changed"
    ''' <summary>
    ''' Called when our live datamanager has updated a set of data
    ''' </summary>
    ''' <param name="ht">a Collection of IDs that we know has probably changed. The ID's are the external data manager IDs and it is typed by abbreviated XPD type. Example: Id=2 User=14,15,16 report everb2 has changed user ids of 14-16 </param>
    <OperationContract(isOneWay:=True)>
    Sub DataUpdatedFromDataManagerOrImport(ByVal ht As Hashtable)

#End Region


#Region "Activity Sync"
    <OperationContract(isOneWay:=True)>
    Sub ActivityProcessed(ByVal sTime As String)

    <OperationContract(isOneWay:=True)>
    Sub FullSyncProcessed(ByVal sTime As String)


    <OperationContract(isOneWay:=True)>
    Sub UpdateUIFromRFIDReaderChanges(ByVal iConnectionStatus As Integer, ByVal localId As Integer)

    <OperationContract(isOneWay:=True)>
    Sub UpdateUIActuateRelay(ByVal iRFIDReaderID As Integer, ByVal bSuccess As Boolean, ByVal bOn As Boolean, ByVal iPort As Integer, ByVal sErr As String)

    <OperationContract(isOneWay:=True)>
    Sub UpdateUiFromFreedomBoardUpdated(ByVal iRFID As Integer, ByVal iBadges As Integer, ByVal iBadgeLength As Integer)

#End Region

    <OperationContract(isOneWay:=True)>
    Sub RFIDMessage(ByVal lvl As RFID_LOG_LEVEL, ByVal sMsg As String, ByVal sIPAndPort As String, ByVal iRFIDType As Integer, ByVal iReaderID As Integer)

End Interface

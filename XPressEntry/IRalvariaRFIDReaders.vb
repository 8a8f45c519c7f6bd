Imports System.ServiceModel

''' <summary>
''' WCF contract for commands sent to RFID readers. Sessions are required and messages are encrypted
''' and signed.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IRalvariaRFIDReaders
    'manage readers functions 
    <OperationContract()>
    Sub RFID_NotifyReadersToUpdatePersonel(Optional ByVal lsBadgeNo As List(Of BadgeData) = Nothing, Optional ByVal lsBadgesToDelete As List(Of String) = Nothing)

    <OperationContract()>
    Sub RFID_NotifyReadersToDeleteActivities(ByVal iReaderId As Integer)

    <OperationContract()>
    Sub RFID_NotifyReadersDisconnect(ByVal iReaderID As Integer)

    <OperationContract()>
    Sub RFID_NotifyReadersRemoval(ByVal iReaderID As Integer)

    <OperationContract()>
    Sub RFID_NotifyReaderToRestoreFactoryDefaults(ByVal iReaderID As Integer)

    ''' <summary>
    ''' Returns the reader's state as an integer and passes its IP address back through the ByRef
    ''' argument.
    ''' </summary>
    <OperationContract()>
    Function RFID_GetReaderState(ByVal iReaderID As Integer,
                                 ByRef sIPAddress As String) As Integer

    ''' <summary>
    ''' The parameters pick the reader, the antenna, the duration in seconds and whether to open the
    ''' gate.
    ''' </summary>
    <OperationContract()>
    Sub RFID_NotifyReaderActuateRelay(ByVal bOpenGate As Boolean, ByVal iReaderID As Integer, ByVal iAntennaId As Integer, ByVal iSeconds As Integer)

    ''' <summary>
    ''' The reader id defaults to INVALID_ID when the caller names none.
    ''' </summary>
    <OperationContract()>
    Sub RFID_UpdateOrCreateReaderThreadsFromDatabase(Optional ByVal iReaderID As Integer = INVALID_ID)
End Interface

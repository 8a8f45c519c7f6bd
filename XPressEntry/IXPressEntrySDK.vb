Imports System.ServiceModel

''' <summary>
''' This class defines the SDK calls to allow SDK users to be able to program against XPressEntry 
''' </summary>
<ServiceContract(CallbackContract:=GetType(IXPressEntrySDKCallbacks), SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntrySDK
    Inherits IXPressEntryCommonAPI

    'Requires 'registration' based credentials to connect

#Region "EventHandlers"

    ''' <summary>
    ''' An event handler to let the SDK user know they've been connected or disconnected
    ''' </summary>
    ''' <param name="bConnected"></param>
    ''' <param name="sErr">This string will be filled with something descriptive with an error, or "Unknown" if disconnected or Nothing if connected</param>
    Event OnServiceStatusChanged(ByVal bConnected As Boolean, ByVal sErr As String)

#End Region


#Region "Database Calls"
    ''' <summary>
    ''' "Find" a generic set of data objects based on filter criteria
    ''' </summary>
    ''' <param name="tName">XPressEntryType</param>
    ''' <param name="sFilters">A simple comma seperated set of filters with spaces that follow the form "fieldname[>|=|<]value"  example: "biometric_id=543443332,name=yellow" </param>
    ''' <param name="iLimit">Limit the number of outputs (useful for paging)</param>
    ''' <param name="iOffset">Offset the results </param>
    ''' <param name="sOrder"> A simple field order, spaces, followed by an order of [ASC|DESC]. multiple items can be seperated by a "," example: "name ASC,id DESC"</param>
    ''' <param name="sErr">Any Error if any</param>
    ''' <returns></returns>
    <OperationContract()>
    Function FindDataObjects(ByVal tName As XPEDataTypes, ByVal sFilters As String, ByVal iLimit As Integer, ByVal iOffset As Integer, ByVal sOrder As String, ByRef sErr As String) As List(Of BaseData)


    ''' <summary>
    ''' gets a simple XPE Data object from a XPE ID
    ''' </summary>
    ''' <param name="XPEType">The XPressEntry type</param>
    ''' <param name="iXPressEntryID">the id of the XPressEntry</param>
    ''' <param name="sErr">Any Error if any</param>
    ''' <returns>Null if not found</returns>
    <OperationContract()>
    Function GetDataObject(ByVal XPEType As XPEDataTypes, ByVal iXPressEntryID As Integer, ByRef sErr As String) As BaseData


    ''' <summary>
    ''' Gets a simple XPE data object by its external ID
    ''' </summary>
    ''' <param name="XPEType">The XPressEntry type</param>
    ''' <param name="sExternalID">the external ID of the XPressEntry</param>
    ''' <param name="sErr">Any Error if any</param>
    ''' <returns>Null if not found</returns>
    <OperationContract()>
    Function GetDataObjectByExternalID(ByVal XPEType As XPEDataTypes, ByVal sExternalID As String, ByRef sErr As String) As BaseData

    ''' <summary>
    ''' Updates of creates the data object 
    ''' </summary>
    ''' <param name="oData">The data object to be updated or created. If it is new the </param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function UpdateOrCreateDataObject(ByVal oData As BaseData, ByRef sErr As String) As Boolean

    'delete by external id
    ''' <summary>
    ''' Deletes an object from the XPressEntry DB
    ''' </summary>
    ''' <param name="XPEType">The Data objects XPressEntryType</param>
    ''' <param name="sExternalID">a unique string that is the external matching ID for the object</param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    <OperationContract(Name:="DeleteDataObjectByExternalID")>
    Function DeleteDataObject(ByVal XPEType As XPEDataTypes, ByVal sExternalID As String, ByRef sErr As String) As Boolean

    'delete by xps id
    ''' <summary>
    ''' Deletes an object from the XPressEntry DB
    ''' </summary>
    ''' <param name="XPEType">The Data objects XPressEntryType</param>
    ''' <param name="iXPressEntryID">Internal XPressEntryID of the object</param>
    ''' <param name="sErr"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function DeleteDataObject(ByVal XPEType As XPEDataTypes, ByVal iXPressEntryID As Integer, ByRef sErr As String) As Boolean
#End Region

End Interface
''' <summary>
''' The callbacks are so that you the caller/SDK user can register for certain events.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntrySDKCallbacks

#Region "Callback Handlers"

    ''' <summary>
    ''' Called when activities are created on a RFID device. Activity is filled from the perspective of the server (zone names, user names, all filled in)
    ''' </summary>
    ''' <param name="lst">the list of activities 'created' on an RFID device. </param>
    Event ActivityCreated(ByVal lst As List(Of ActivityData))
    <OperationContract(isOneWay:=True)>
    Sub SDKActivitiesCreated(ByVal lst As List(Of ActivityData))

    Event DataObjectsChanged(ByVal lst As List(Of BaseData))
    <OperationContract(isOneWay:=True)>
    Sub DataObjectsChangedCallBack(ByVal lst As List(Of BaseData))

    Event DataObjectsDeleted(ByVal lst As List(Of BaseData))
    <OperationContract(isOneWay:=True)>
    Sub DataObjectsDeletedCallBack(ByVal lst As List(Of BaseData))

#End Region
End Interface

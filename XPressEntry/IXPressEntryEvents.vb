Imports System.ServiceModel

''' <summary>
''' Session contract for event management. It inherits subscribe, unsubscribe and ping, and the
''' server can push EventModified notifications back over the same session through
''' IXPressEntryEventsCallbacks.
''' </summary>
<ServiceContract(CallbackContract:=GetType(IXPressEntryEventsCallbacks), SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryEvents
    Inherits IXPressEntryCommonAPI

    ''' <summary>
    ''' Every operation here reports errors through a ByRef string.
    ''' </summary>
    <OperationContract()>
    Function ListEvents(ByVal sSearchVal As String, ByVal bIncludeArchived As Boolean, ByVal bOnlyUpcomingEvents As Boolean, ByRef sErr As String) As List(Of EventData)

    ''' <summary>
    ''' The event is passed ByRef, so changes the server makes to it are returned to the caller.
    ''' </summary>
    <OperationContract()>
    Function SaveEvent(ByRef Ev As EventData, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function LoadEvent(ByVal iEventID As Integer, ByRef sErr As String) As EventData

    <OperationContract()>
    Function DeleteEvent(ByVal iEventID As Integer, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function DeleteEventActivities(ByVal lstActivityIDs As List(Of Integer), ByRef sErr As String) As Boolean

    <OperationContract()>
    Function GetCompanies(ByRef sErr As String) As List(Of CompanyData)

    <OperationContract()>
    Function GetGroups(ByRef sErr As String) As List(Of GroupData)

    <OperationContract()>
    Function GetGroupUsers(ByRef sErr As String) As List(Of GroupUserData)

    <OperationContract()>
    Function GetZones(ByRef sErr As String) As List(Of ZoneData)

    <OperationContract()>
    Function GetUsersForGroups(ByVal lstGroupIDs As List(Of Integer), ByRef serr As String) As List(Of UserData)

    ''' <summary>
    ''' Activities come back as a DataTable rather than as typed objects.
    ''' ListSpecificEventActivities selects by a list of ids instead of by event.
    ''' </summary>
    <OperationContract()>
    Function ListEventActivities(ByVal iEventID As Integer, ByRef sErr As String) As DataTable

    <OperationContract()>
    Function ListSpecificEventActivities(ByVal lst As List(Of Integer), ByRef sErr As String) As DataTable

    ''' <summary>
    ''' Exposed on the wire as EventsGetUsers. Optional arguments take their defaults when omitted.
    ''' </summary>
    <OperationContract(Name:="EventsGetUsers")>
    Function GetUsers(ByVal iLimit As Integer, ByVal iOffset As Integer, Optional ByVal iID As Integer = INVALID_ID, Optional ByRef sErr As String = "", Optional ByVal GetCheckedInUsers As Boolean = True) As List(Of UserData)

End Interface

Imports System.ServiceModel

''' <summary>
''' Callback contract that the server calls on subscribed clients. EventModified is one-way and
''' carries only the event id.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryEventsCallbacks
    '1. Events
    <OperationContract(isOneWay:=True)>
    Sub EventModified(ByVal iEventID As Integer)

End Interface

Imports System.ServiceModel

''' <summary>
''' Base contract inherited by the events and SDK contracts. All three calls are one-way, so callers
''' get no reply back.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryCommonAPI

    <OperationContract(isOneWay:=True)>
    Sub SubscribeClient(ByVal sName As String)

    <OperationContract(isOneWay:=True)>
    Sub UnsubscribeClient()

    <OperationContract(isOneWay:=True)>
    Sub SilentPing()

End Interface

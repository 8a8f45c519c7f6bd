Imports System.ServiceModel

''' <summary>
''' Request-reply contract for triggering data manager work. Unlike the one-way common calls, the
''' caller waits until each operation returns.
''' </summary>
<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryDataManagerControls

#Region "XPressEntry-Datamanager"

    ''' <summary>
    ''' Called whenever our current data managers settings have been updated.
    ''' </summary>
    <OperationContract()>
    Sub DataManagerSettingsUpdated()


    <OperationContract()>
    Sub DataManagerActivitySync()

    <OperationContract()>
    Sub DataManagerPartialSync()

    ''' <summary>
    ''' Full, partial and activity syncs are separate operations, so callers choose the scope by
    ''' which call they make.
    ''' </summary>
    <OperationContract()>
    Sub DataManagerFullSync()

    <OperationContract()>
    Sub DataManagerSendActivitiesIfAvailable()

#End Region

End Interface

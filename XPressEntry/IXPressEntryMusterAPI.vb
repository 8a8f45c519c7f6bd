Imports System.ServiceModel

<ServiceContract(SessionMode:=SessionMode.Required, ProtectionLevel:=System.Net.Security.ProtectionLevel.EncryptAndSign)>
Public Interface IXPressEntryMusterAPI


    <OperationContract()>
    Function MusterUser(ByVal iMusterZoneID As Integer, ByVal tsUTCTimestamp As Date, ByVal iUserID As Integer, ByVal sUsername As String,
                          ByVal iBadgeID As Integer, ByVal sBadgeNo As String, ByVal iReaderID As Integer, ByRef sErr As String) As Boolean

    <OperationContract()>
    Function GetMissingMusterUsers(ByVal iMusterSiteID As Integer, ByVal sFilter As String) As List(Of UserData)

    <OperationContract()>
    Function GetScannedMusterUsers(ByVal iMusterSiteID As Integer, ByVal sFilter As String) As List(Of UserData)

    <OperationContract()>
    Function CancelMuster(ByRef sErr As String) As Boolean

    <OperationContract()>
    Function ResetMuster(ByRef sErr As String) As Boolean

    <OperationContract()>
    Function FinishMuster(ByVal sMusterName As String, ByVal sMusterDescription As String, ByRef sErr As String) As Boolean

    <OperationContract()> 'get sites for the apis
    Function GetMusterSites(ByRef sErr As String) As List(Of MusterSiteData)

    <OperationContract()>
    Function AddMusterSite(ByVal ms As MusterSiteData, ByRef sErr As String) As Boolean

    <OperationContract()> 'every person they configure has access to every zone, so when starting a musters, we make a top level definition available to DM, the DM syncs it down to the subsequent configured databasas.
    Function UpdateMusterSite(ByVal ms As MusterSiteData, ByRef sErr As String) As Boolean

    <OperationContract()> 'if we set a top level site to -1
    Function DeleteMusterSite(ByVal iMusterSiteID As Integer, ByRef sErr As String) As Boolean


End Interface

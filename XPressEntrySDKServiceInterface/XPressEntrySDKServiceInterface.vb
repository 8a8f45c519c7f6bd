Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading

Imports XPressEntry
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Security

''' <summary>
''' Wraps the XPressEntry SDK in a duplex WCF client over net.tcp, so callers use one object for
''' both data calls and server notifications. Each public call goes through XPressEntrySDKInstance.
''' It throws away a faulted or closed client, builds a new one from the stored host, credential and
''' certificate settings, opens it and subscribes under the client name. A threading timer pings
''' through the same path, so each tick checks the link and reconnects when needed; it raises
''' OnServiceStatusChanged only when m_bSubscribed changes. Server callbacks come in on the callback
''' interface methods and are raised again as events, possibly on worker threads and at the same
''' time. SetServiceConnectionDetails drops the current client so the next call reconnects with the
''' new settings.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False, IncludeExceptionDetailInFaults:=True)>
Public Class XPressEntrySDKServiceInterface
    Implements IXPressEntrySDK,
               IXPressEntrySDKCallbacks
    ''' <summary>
    ''' Current proxy; Nothing means the next call to XPressEntrySDKInstance builds a fresh one.
    ''' </summary>
    Private _XPressEntrySDKClient As XPressEntrySDKClient = Nothing
    ''' <summary>
    ''' Milliseconds, used as both the timer's due time and its period: at 2000 the first ping runs
    ''' 2 s after construction and then every 2 s.
    ''' </summary>
    Private m_iConnectionInterval As Integer = 2000
    Private m_sClientName As String = ""
    ''' <summary>
    ''' Put into the net.tcp URI on fixed port 29999.
    ''' </summary>
    Private m_sServiceHostName As String = "localhost"
    ''' <summary>
    ''' When this is empty after construction or SetServiceConnectionDetails, the current Windows
    ''' account name replaces it and that account's SID string replaces the password.
    ''' </summary>
    Private _username As String = ""
    Private _password As String = ""
    Private _validateCertificate As Boolean = False
    ''' <summary>
    ''' Expected DNS identity of the service when certificate validation is off.
    ''' </summary>
    Private _certificateIdentity As String = "XPressEntryService"
    ''' <summary>
    ''' Set only after a successful Open plus SubscribeClient. Cleared by the factory Closed/Faulted
    ''' handlers and when a stale client is discarded. Timerhandler compares it across a ping to
    ''' detect status changes.
    ''' </summary>
    Private m_bSubscribed As Boolean = False
    Property ConnectionInterval() As Integer
        Get
            Return m_iConnectionInterval
        End Get
        Set(value As Integer)
            ' Assigning the same value does nothing; a new value rebuilds the timer, which
            ' restarts the countdown from zero.
            If m_iConnectionInterval <> value Then
                m_iConnectionInterval = value
                CreateTimer()
            End If
        End Set
    End Property
    ReadOnly Property Subscribed As Boolean
        Get
            Return m_bSubscribed
        End Get
    End Property

    ''' <summary>
    ''' _username is still its empty initial value here, so this constructor always connects with
    ''' the Windows identity.
    ''' </summary>
    Public Sub New()
        m_sServiceHostName = "localhost"
        m_sClientName = My.Application.Info.ProductName

        If String.IsNullOrEmpty(_username) Then
            Dim winIdent = WindowsIdentity.GetCurrent()

            _username = winIdent.Name
            _password = winIdent.User.Value
        End If

        ' The timer starts at once; the first connection attempt happens one interval later, not
        ' during construction.
        CreateTimer()
    End Sub

    Public Sub New(sHostName As String, sUsername As String, sPassword As String)
        m_sServiceHostName = sHostName
        m_sClientName = My.Application.Info.ProductName
        _username = sUsername
        _password = sPassword

        ' An empty or Nothing user name also discards any password given, since both come from the
        ' Windows identity.
        If String.IsNullOrEmpty(_username) Then
            Dim winIdent = WindowsIdentity.GetCurrent()

            _username = winIdent.Name
            _password = winIdent.User.Value
        End If

        CreateTimer()
    End Sub
    ''' <summary>
    ''' Same as above, but with an explicit client name that is later sent in SubscribeClient.
    ''' </summary>
    Public Sub New(sHostName As String, sUsername As String, sPassword As String, sClientName As String)
        m_sServiceHostName = sHostName
        m_sClientName = sClientName
        _username = sUsername
        _password = sPassword

        If String.IsNullOrEmpty(_username) Then
            Dim winIdent = WindowsIdentity.GetCurrent()

            _username = winIdent.Name
            _password = winIdent.User.Value
        End If

        CreateTimer()
    End Sub
    ''' <summary>
    ''' Also sets whether the service certificate is chain-validated and which DNS identity to
    ''' expect when it is not.
    ''' </summary>
    Public Sub New(sHostName As String, sUsername As String, sPassword As String, sClientName As String, bValidateServiceCert As Boolean, sCertificateIdentity As String)
        m_sServiceHostName = sHostName
        m_sClientName = sClientName
        _username = sUsername
        _password = sPassword
        _certificateIdentity = sCertificateIdentity
        _validateCertificate = bValidateServiceCert

        If String.IsNullOrEmpty(_username) Then
            Dim winIdent = WindowsIdentity.GetCurrent()

            _username = winIdent.Name
            _password = winIdent.User.Value
        End If

        CreateTimer()
    End Sub

    Private tmrServiceStatus As System.Threading.Timer
    ''' <summary>
    ''' Stops and disposes any earlier timer before creating the new one, so only one timer fires
    ''' per instance. Change(Infinite) halts further ticks first; a tick already running can still
    ''' finish.
    ''' </summary>
    Private Sub CreateTimer()
        If tmrServiceStatus IsNot Nothing Then
            tmrServiceStatus.Change(Timeout.Infinite, Timeout.Infinite)
            tmrServiceStatus.Dispose()
        End If
        tmrServiceStatus = New Threading.Timer(AddressOf Me.Timerhandler, Nothing, m_iConnectionInterval, m_iConnectionInterval)
    End Sub

    Private Sub Timerhandler(obj As Object)
        ' Static locals are per instance, so this flag skips a tick while the previous one is
        ' still running, for example a ping waiting out the 20 s timeouts.
        Static bInsideTimer As Boolean = False
        Dim bLastSubscribed As Boolean

        If bInsideTimer = False Then
            bInsideTimer = True

            bLastSubscribed = m_bSubscribed

            Try
                ' SilentPing runs through XPressEntrySDKInstance, so it may open and subscribe.
                ' Errors are swallowed, and the status is read only from m_bSubscribed.
                SilentPing()
            Catch ex As Exception

            End Try

            ' Raises only on a transition. Example: false before the tick, then Open and
            ' SubscribeClient succeed, so the flag is true and "Service Connected" is raised.
            If m_bSubscribed <> bLastSubscribed Then
                Try
                    If m_bSubscribed = True Then
                        RaiseEvent OnServiceStatusChanged(m_bSubscribed, "Service Connected")
                    Else
                        RaiseEvent OnServiceStatusChanged(m_bSubscribed, "Service Unavailable")
                    End If
                Catch ex As Exception

                End Try

            End If

            bInsideTimer = False
        End If
    End Sub

    ''' <summary>
    ''' Compares all five settings against the stored ones; identical values leave the live client
    ''' alone. The comparison uses the raw arguments, so an empty user name never matches a stored
    ''' Windows-derived name and counts as a change.
    ''' </summary>
    Public Sub SetServiceConnectionDetails(sHostName As String, sUsername As String, sPassword As String,
                                           bValidate As Boolean, sCertID As String)
        If m_sServiceHostName <> sHostName OrElse
           _username <> sUsername OrElse
           _password <> sPassword OrElse
           bValidate <> _validateCertificate OrElse
           sCertID <> _certificateIdentity Then
            _certificateIdentity = sCertID
            _validateCertificate = bValidate
            m_sServiceHostName = sHostName
            _username = sUsername
            _password = sPassword

            If String.IsNullOrEmpty(_username) Then
                Dim winIdent = WindowsIdentity.GetCurrent()

                _username = winIdent.Name
                _password = winIdent.User.Value
            End If

            ' A graceful Close only when open, otherwise Abort. Finally clears the field even if
            ' Close throws, so the next call reconnects with the new settings.
            If _XPressEntrySDKClient IsNot Nothing Then
                Try
                    If _XPressEntrySDKClient.State = CommunicationState.Opened Then
                        _XPressEntrySDKClient.Close()
                    Else
                        _XPressEntrySDKClient.Abort()
                    End If
                Finally
                    _XPressEntrySDKClient = Nothing
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns a client that is open and subscribed, building and opening one when needed. Any
    ''' failure in Open or SubscribeClient goes to the caller.
    ''' </summary>
    Private Function XPressEntrySDKInstance() As IXPressEntrySDK
        ' A faulted or closed channel cannot be reused; it is dropped and the status flag cleared
        ' so the timer can report the change.
        If _XPressEntrySDKClient IsNot Nothing AndAlso (_XPressEntrySDKClient.State = CommunicationState.Faulted OrElse _XPressEntrySDKClient.State = CommunicationState.Closed) Then
            _XPressEntrySDKClient.Abort()
            _XPressEntrySDKClient.Close()
            _XPressEntrySDKClient = Nothing
            m_bSubscribed = False
        End If

        If _XPressEntrySDKClient Is Nothing Then
            Dim oGeneralBinding As New NetTcpBinding()

            ' The Transport mode set here is overwritten below by TransportWithMessageCredential:
            ' TLS on the TCP link, with the user name and password carried in the message.
            oGeneralBinding.Security.Transport.ClientCredentialType = TcpClientCredentialType.None
            oGeneralBinding.Security.Message.ClientCredentialType = MessageCredentialType.UserName
            oGeneralBinding.Security.Mode = SecurityMode.Transport
            ' Removes the cap on received message size so large FindDataObjects results are
            ' accepted.
            oGeneralBinding.MaxReceivedMessageSize = Int32.MaxValue

            oGeneralBinding.Security.Mode = SecurityMode.TransportWithMessageCredential
            ' A process-wide setting, applied again each time a client is built.
            ServicePointManager.DefaultConnectionLimit = 200

            ' 20-second limits on open, close, send and receive; a dead host blocks a caller or
            ' timer tick for up to this long per step.
            oGeneralBinding.OpenTimeout = New TimeSpan(0, 0, 20)
            oGeneralBinding.CloseTimeout = New TimeSpan(0, 0, 20)
            oGeneralBinding.SendTimeout = New TimeSpan(0, 0, 20)
            oGeneralBinding.ReceiveTimeout = New TimeSpan(0, 0, 20)

            Dim oGeneralEndPoint As EndpointAddress = Nothing

            ' Without validation the endpoint carries _certificateIdentity as its DNS identity, so
            ' the identity check expects that name and not the host name. With validation the
            ' default identity from the address is used.
            If Not _validateCertificate Then
                oGeneralEndPoint = New EndpointAddress(New Uri("net.tcp://" & m_sServiceHostName & ":29999/xpress_entry_sdk"),
                                                       EndpointIdentity.CreateDnsIdentity(_certificateIdentity), New AddressHeader() {})
            Else
                oGeneralEndPoint = New EndpointAddress("net.tcp://" & m_sServiceHostName & ":29999/xpress_entry_sdk")
            End If

            ' Passing Me as the callback object routes server callbacks to this class's
            ' IXPressEntrySDKCallbacks methods.
            _XPressEntrySDKClient = New XPressEntrySDKClient(Me, oGeneralBinding, oGeneralEndPoint)

            If _validateCertificate = True Then
                ' PeerOrChainTrust accepts a certificate that is trusted directly or that chains
                ' to a trusted root; None skips checking the certificate.
                _XPressEntrySDKClient.ChannelFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = X509CertificateValidationMode.PeerOrChainTrust
            Else
                _XPressEntrySDKClient.ChannelFactory.Credentials.ServiceCertificate.Authentication.CertificateValidationMode = X509CertificateValidationMode.None
            End If
            _XPressEntrySDKClient.ChannelFactory.Credentials.SupportInteractive = True

            ' Handlers are on the ChannelFactory, and each one clears m_bSubscribed.
            AddHandler _XPressEntrySDKClient.ChannelFactory.Closed, AddressOf ConnectionToServer_Closed
            AddHandler _XPressEntrySDKClient.ChannelFactory.Faulted, AddressOf ConnectionToServer_Faulted
        End If

        ' Skips an Opening client to avoid a second Open. Credentials are set before Open because
        ' the factory reads them when it opens.
        If _XPressEntrySDKClient.State <> CommunicationState.Opened AndAlso
           _XPressEntrySDKClient.State <> CommunicationState.Opening Then
            SetupCredentials(_XPressEntrySDKClient.ClientCredentials)

            If _XPressEntrySDKClient.State <> CommunicationState.Opened Then
                _XPressEntrySDKClient.Open()
                ' Every fresh open subscribes at once with m_sClientName, so a reconnect restores
                ' callback delivery without caller action.
                _XPressEntrySDKClient.SubscribeClient(m_sClientName)
                m_bSubscribed = True
            End If
        End If

        Return _XPressEntrySDKClient
    End Function
    Private Sub ConnectionToServer_Closed(sender As Object, e As EventArgs)
        m_bSubscribed = False
    End Sub

    Private Sub ConnectionToServer_Faulted(sender As Object, e As EventArgs)
        m_bSubscribed = False
    End Sub
    ''' <summary>
    ''' Unsubscribes and closes an open client; any other state is aborted. The status timer is
    ''' disposed only in the open case.
    ''' </summary>
    Public Sub CloseChannel()
        If _XPressEntrySDKClient IsNot Nothing Then
            If _XPressEntrySDKClient.State = CommunicationState.Opened Then
                If tmrServiceStatus IsNot Nothing Then
                    tmrServiceStatus.Dispose()
                    tmrServiceStatus = Nothing
                End If

                Try
                    ' Unsubscribe goes before Close so the service drops this callback
                    ' registration while the channel still works. Timeout and communication errors
                    ' are written to the console and abort; any other exception aborts and is
                    ' rethrown.
                    _XPressEntrySDKClient.UnsubscribeClient()
                    _XPressEntrySDKClient.Close()
                Catch oTimeout As TimeoutException
                    Console.WriteLine(oTimeout.Message)
                    _XPressEntrySDKClient.Abort()
                Catch oComm As CommunicationException
                    Console.WriteLine(oComm.Message)
                    _XPressEntrySDKClient.Abort()
                Catch ex As Exception
                    _XPressEntrySDKClient.Abort()
                    Throw ex
                End Try
            Else
                _XPressEntrySDKClient.Abort()
            End If

            ' Cleared after every path that does not throw, so a later call builds a new client.
            _XPressEntrySDKClient = Nothing
        End If
    End Sub
    Private Sub SetupCredentials(ByRef clientCredentials As ClientCredentials)
        ' Credentials are applied only when both values are non-empty; otherwise the proxy's
        ' existing credentials stay as they are.
        If Not String.IsNullOrEmpty(_username) AndAlso Not String.IsNullOrEmpty(_password) Then
            clientCredentials.UserName.UserName = _username
            clientCredentials.UserName.Password = _password
        End If
    End Sub

    ''' <summary>
    ''' Events raised from the service callbacks below; with ConcurrencyMode.Multiple and no
    ''' synchronization context, handlers can run on pool threads and overlap.
    ''' </summary>
    Public Event ActivityCreated(objects As List(Of ActivityData)) Implements IXPressEntrySDKCallbacks.ActivityCreated
    Public Event DataObjectsChanged(objects As List(Of BaseData)) Implements IXPressEntrySDKCallbacks.DataObjectsChanged
    Public Event DataObjectsDeleted(objects As List(Of BaseData)) Implements IXPressEntrySDKCallbacks.DataObjectsDeleted
    Public Event OnServiceStatusChanged(bServiceConnected As Boolean, sStatusInfo As String) Implements IXPressEntrySDK.OnServiceStatusChanged
    Public Sub SDKActivitiesCreated(lst As List(Of ActivityData)) Implements IXPressEntrySDKCallbacks.SDKActivitiesCreated
        RaiseEvent ActivityCreated(lst)
    End Sub
    Public Sub DataObjectsChangedCallBack(lst As List(Of BaseData)) Implements IXPressEntrySDKCallbacks.DataObjectsChangedCallBack
        RaiseEvent DataObjectsChanged(lst)
    End Sub
    Public Sub DataObjectsDeletedCallBack(lst As List(Of BaseData)) Implements IXPressEntrySDKCallbacks.DataObjectsDeletedCallBack
        RaiseEvent DataObjectsDeleted(lst)
    End Sub


    Public Sub SubscribeClient(sName As String) Implements IXPressEntryCommonAPI.SubscribeClient
        ' XPressEntrySDKInstance already subscribes when it opens a channel, so this call can
        ' subscribe a second time under sName.
        XPressEntrySDKInstance.SubscribeClient(sName)
    End Sub
    Public Sub UnsubscribeClient() Implements IXPressEntryCommonAPI.UnsubscribeClient
        XPressEntrySDKInstance.UnsubscribeClient()
    End Sub
    Public Sub SilentPing() Implements IXPressEntryCommonAPI.SilentPing
        XPressEntrySDKInstance.SilentPing()
    End Sub

    ''' <summary>
    ''' Internal proxy: each member forwards unchanged to the WCF Channel for IXPressEntrySDK.
    ''' </summary>
    <CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Private Class XPressEntrySDKClient
        Inherits DuplexClientBase(Of IXPressEntrySDK)
        Implements IXPressEntrySDK

        Public Event OnServiceStatusChanged(bServiceConnected As Boolean, sStatusInfo As String) Implements IXPressEntrySDK.OnServiceStatusChanged

        Public Sub New(ByVal callbackObject As Object, ByVal binding As Binding, ByVal remoteAddress As EndpointAddress)
            MyBase.New(callbackObject, binding, remoteAddress)
        End Sub
        Public Sub SubscribeClient(sName As String) Implements IXPressEntryCommonAPI.SubscribeClient
            Channel.SubscribeClient(sName)
        End Sub
        Public Sub SilentPing() Implements IXPressEntryCommonAPI.SilentPing
            Channel.SilentPing()
        End Sub
        Public Sub UnsubscribeClient() Implements IXPressEntryCommonAPI.UnsubscribeClient 'Pass these on to the channel
            Channel.UnsubscribeClient()
        End Sub
        ''' <summary>
        ''' Paging and ordering values go to the service untouched; sErr is filled by the service
        ''' through the ByRef argument.
        ''' </summary>
        Public Function FindDataObjects(t1 As XPEDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String) As List(Of BaseData) Implements IXPressEntrySDK.FindDataObjects
            Return Channel.FindDataObjects(t1, sFilters, iLimit, iOffset, sOrder, sErr)
        End Function
        Public Function GetDataObject(t As XPEDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As BaseData Implements IXPressEntrySDK.GetDataObject
            Return Channel.GetDataObject(t, iXPressEntryID, sErr)
        End Function
        Public Function GetDataObjectByExternalID(t As XPEDataTypes, sExternalID As String, ByRef sErr As String) As BaseData Implements IXPressEntrySDK.GetDataObjectByExternalID
            Return Channel.GetDataObjectByExternalID(t, sExternalID, sErr)
        End Function
        Public Function UpdateOrCreateDataObject(o As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntrySDK.UpdateOrCreateDataObject
            Return Channel.UpdateOrCreateDataObject(o, sErr)
        End Function
        Public Function DeleteDataObject(t As XPEDataTypes, sExternalID As String, ByRef sErr As String) As Boolean Implements IXPressEntrySDK.DeleteDataObject
            Return Channel.DeleteDataObject(t, sExternalID, sErr)
        End Function
        ''' <summary>
        ''' Overload by internal ID, unlike the one above, which deletes by external ID.
        ''' </summary>
        Public Function DeleteDataObject(t As XPEDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntrySDK.DeleteDataObject
            Return Channel.DeleteDataObject(t, iXPressEntryID, sErr)
        End Function
    End Class
    ''' <summary>
    ''' Each data call first ensures a connected client, so it may open and subscribe first, and it
    ''' throws when the service cannot be reached.
    ''' </summary>
    Public Function FindDataObjects(t1 As XPEDataTypes, sFilters As String, iLimit As Integer, iOffset As Integer, sOrder As String, ByRef sErr As String) As List(Of BaseData) Implements IXPressEntrySDK.FindDataObjects
        Return XPressEntrySDKInstance().FindDataObjects(t1, sFilters, iLimit, iOffset, sOrder, sErr)
    End Function
    Public Function GetDataObject(t As XPEDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As BaseData Implements IXPressEntrySDK.GetDataObject
        Return XPressEntrySDKInstance().GetDataObject(t, iXPressEntryID, sErr)
    End Function
    Public Function GetDataObjectByExternalID(t As XPEDataTypes, sExternalID As String, ByRef sErr As String) As BaseData Implements IXPressEntrySDK.GetDataObjectByExternalID
        Return XPressEntrySDKInstance().GetDataObjectByExternalID(t, sExternalID, sErr)
    End Function
    Public Function UpdateOrCreateDataObject(o As BaseData, ByRef sErr As String) As Boolean Implements IXPressEntrySDK.UpdateOrCreateDataObject
        Return XPressEntrySDKInstance().UpdateOrCreateDataObject(o, sErr)
    End Function
    ''' <summary>
    ''' Deletes by external ID; the next overload deletes by internal XPressEntry ID.
    ''' </summary>
    Public Function DeleteDataObject(t As XPEDataTypes, sExternalID As String, ByRef sErr As String) As Boolean Implements IXPressEntrySDK.DeleteDataObject
        Return XPressEntrySDKInstance().DeleteDataObject(t, sExternalID, sErr)
    End Function
    Public Function DeleteDataObject(t As XPEDataTypes, iXPressEntryID As Integer, ByRef sErr As String) As Boolean Implements IXPressEntrySDK.DeleteDataObject
        Return XPressEntrySDKInstance().DeleteDataObject(t, iXPressEntryID, sErr)
    End Function
End Class

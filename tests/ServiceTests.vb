Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description

<ServiceContract>
Public Interface IContextProbeService
    <OperationContract>
    Function Probe() As String
End Interface

''' <summary>
''' Tells what the operation sees of the request's context.
''' </summary>
Public Class ContextProbeService
    Implements IContextProbeService

    ''' <summary>
    ''' Joins what the operation sees: user, company, program and chunk size from R_BackGlobalVar,
    ''' the USER_ID in R_Context's internal context, and the thread culture's short date pattern,
    ''' which shows whether the caller's culture values were applied.
    ''' </summary>
    Public Function Probe() As String Implements IContextProbeService.Probe
        Return String.Join("|", R_BackGlobalVar.USER_ID, R_BackGlobalVar.COMPANY_ID, R_BackGlobalVar.PROGRAM_ID, R_BackGlobalVar.CHUNK_SIZE, CStr(R_Context._GetInternalContext("USER_ID")),
                           Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern)
    End Function
End Class

''' <summary>
''' Adds no operation of its own; Probe comes from the inherited contract.
''' </summary>
<ServiceContract>
Public Interface IConsoleService
    Inherits IContextProbeService
End Interface

''' <summary>
''' Named in the inspector's lists, so neither the token nor the seat lock is checked.
''' </summary>
Public Class ConsoleService
    Inherits ContextProbeService
    Implements IConsoleService
End Class

''' <summary>
''' Its contract IR_EmailEngineService matches the I-plus-class-name pattern that
''' HostUsesTheConfiguredBindingAndBehaviors checks.
''' </summary>
Public Class R_EmailEngineService
    Inherits EmailEngine.R_EmailEngineBack
End Class

''' <summary>
''' Implements no contract; hosting it is expected to fail with the EBC002 text.
''' </summary>
Public Class NoInterfaceService
End Class

''' <summary>
''' Has a contract through its base class but none named after itself; hosting it is expected to
''' fail with the EBC003 text.
''' </summary>
Public Class OtherNameService
    Inherits ContextProbeService
End Class

''' <summary>
''' Keeps the context header of the reply the client receives.
''' </summary>
Public Class ReplyContextReader
    Implements IEndpointBehavior, Dispatcher.IClientMessageInspector

    ''' <summary>
    ''' Set by AfterReceiveReply from the reply's InternalContextServer header; _Call reads USER_ID
    ''' from it after each call.
    ''' </summary>
    Public Context As Dictionary(Of String, Object)

    Public Sub AfterReceiveReply(ByRef reply As Message, correlationState As Object) Implements Dispatcher.IClientMessageInspector.AfterReceiveReply
        ' MessageHeaders.GetHeader throws when the header is absent, so a reply without it fails
        ' the call.
        Context = reply.Headers.GetHeader(Of Dictionary(Of String, Object))("InternalContextServer", "")
    End Sub

    Public Function BeforeSendRequest(ByRef request As Message, channel As IClientChannel) As Object Implements Dispatcher.IClientMessageInspector.BeforeSendRequest
        Return Nothing
    End Function

    Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As Dispatcher.ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
        ' Registering itself on the client runtime is what lets AfterReceiveReply see each reply
        ' on this factory's channels.
        clientRuntime.MessageInspectors.Add(Me)
    End Sub

    Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
    End Sub

    Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As Dispatcher.EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
    End Sub

    Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
    End Sub
End Class

Public Class ServiceHostTests
    ''' <summary>
    ''' Hosts the service on a free loopback port through the factory, as IIS would, for one test.
    ''' </summary>
    Private Shared Sub _Hosted(ByVal poFactory As ServiceHostFactory, ByVal poServiceType As Type, ByVal poTest As Action(Of ServiceHost, String))
        ' Port 0 lets the system pick a free port, and the listener is stopped at once so the host
        ' can bind that port.
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim lcAddress = "http://127.0.0.1:" & CType(loListener.LocalEndpoint, IPEndPoint).Port & "/"
        loListener.Stop()
        ' CreateServiceHost(Type, Uri()) is protected, so reflection reaches it with a lookup that
        ' matches that exact overload.
        Dim loCreate = GetType(ServiceHostFactory).GetMethod("CreateServiceHost", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(Type), GetType(Uri())}, Nothing)
        Dim loHost As ServiceHost
        Try
            loHost = CType(loCreate.Invoke(poFactory, {poServiceType, New Uri() {New Uri(lcAddress)}}), ServiceHost)
        Catch ex As TargetInvocationException
            ' Invoke wraps whatever the factory throws; rethrowing the inner exception lets tests
            ' match the factory's own message, as ServiceWithoutItsInterfaceIsRefused does.
            Throw ex.InnerException
        End Try
        ' Mono's ServiceHost.Open leaves an ambient transaction on the thread that opens it, which
        ' later database calls would enlist in; so another thread opens it.
        Dim loOpen As New Threading.Thread(Sub() loHost.Open())
        loOpen.Start()
        ' Join waits until Open finishes, so the host is listening before poTest runs.
        loOpen.Join()
        Try
            poTest(loHost, lcAddress)
        Finally
            ' Abort in Finally frees the port even when the test fails.
            loHost.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Calls the service with the context header and, when given, the ACCESS_TOKEN HTTP header;
    ''' returns what the call returned and the reply's context header.
    ''' </summary>
    Private Shared Function _Call(Of T)(ByVal pcAddress As String, ByVal poCall As Func(Of T, String), ByVal pcToken As String, Optional ByVal pcUserId As String = "U1",
                                        Optional ByVal pcComputerId As String = "PC1", Optional ByVal pcCompanyId As String = "C1") As String
        Dim loFactory As New ChannelFactory(Of T)(New BasicHttpBinding(), pcAddress)
        Dim loReply As New ReplyContextReader()
        loFactory.Endpoint.Behaviors.Add(loReply)
        Dim loChannel As T = loFactory.CreateChannel()
        Try
            ' The scope makes OperationContext.Current belong to this channel, so the header and
            ' property added next ride on the call made inside it.
            Using New OperationContextScope(CType(loChannel, IContextChannel))
                ' ShortDate "d-M-yyyy" and CHUNK_SIZE 4096 are the values Probe later echoes.
                Dim loContext As New Dictionary(Of String, Object) From {{"COMPANY_ID", pcCompanyId}, {"USER_ID", pcUserId}, {"PROGRAM_ID", "P1"}, {"COMPUTER_ID", pcComputerId}, {"CHUNK_SIZE", 4096},
                    {"CULTURE_FORMAT_DecimalSeparator", ","}, {"CULTURE_FORMAT_LongDate", "d MMMM yyyy"}, {"CULTURE_FORMAT_ShortDate", "d-M-yyyy"},
                    {"CULTURE_FORMAT_LongTime", "HH:mm:ss"}, {"CULTURE_FORMAT_ShortTime", "HH:mm"}}
                ' Sent as ContextServer in the empty namespace; the reply's context comes back
                ' under InternalContextServer.
                OperationContext.Current.OutgoingMessageHeaders.Add(MessageHeader.CreateHeader("ContextServer", "", loContext))
                If pcToken IsNot Nothing Then
                    Dim loHttp As New HttpRequestMessageProperty()
                    ' The token goes as an HTTP header, not a SOAP header; Nothing sends none,
                    ' which is the "Token Access not found" case.
                    loHttp.Headers("ACCESS_TOKEN") = pcToken
                    OperationContext.Current.OutgoingMessageProperties(HttpRequestMessageProperty.Name) = loHttp
                End If
                Dim lcResult = poCall(loChannel)
                ' Appends the reply's USER_ID, so every result ends in "|" plus that id.
                Return lcResult & "|" & CStr(loReply.Context("USER_ID"))
            End Using
        Finally
            ' Abort in Finally tears the factory down whether or not the call faulted.
            loFactory.Abort()
        End Try
    End Function

    Private Shared Function _Token(ByVal pnDays As Integer) As String
        ' Negative days yield a token that is already expired.
        Return R_TokenHelper.GenerateTokenAccess(New R_AuthenticationData With {.TokenType = R_TokenHelper.TOKEN_TYPE_INTERNAL, .UserID = "U1", .ExpiredDays = pnDays})
    End Function

    ''' <summary>
    ''' One CONCURRENT USER license with a single licensee for C1, so the first user to call holds
    ''' the only seat.
    ''' </summary>
    Public Sub New()
        TestDb.Reset()
        TestDb.Exec("insert into SAM_COMPANIES(CCOMPANY_ID, CSMTP_ID) values('C1', 'SMTP1')")
        TestDb.Exec("insert into GST_LICENSE(CCOMPANY_ID, CLICENSE_MODE, NLICENSEE, NTIMEOUT) values('C1', 'CONCURRENT USER', 1, 30)")
    End Sub

    <Fact>
    Public Sub HostUsesTheConfiguredBindingAndBehaviors()
        _Hosted(New R_StreamingServiceHostFactory(), GetType(R_EmailEngineService),
                Sub(poHost, pcAddress)
                    Dim loEndpoint = poHost.Description.Endpoints.Single()
                    Assert.Equal("IR_EmailEngineService", loEndpoint.Contract.ContractType.Name)
                    Assert.Equal(TransferMode.Streamed, CType(loEndpoint.Binding, BasicHttpBinding).TransferMode)
                    Assert.Contains(loEndpoint.Behaviors, Function(x) TypeOf x Is R_TokenContextBehavior)
                    ' 16 concurrent calls is the throttling limit the factory is expected to set.
                    Assert.Equal(16, poHost.Description.Behaviors.Find(Of ServiceThrottlingBehavior)().MaxConcurrentCalls)
                End Sub)
    End Sub

    <Fact>
    Public Sub ServiceWithoutItsInterfaceIsRefused()
        Assert.StartsWith(R_ExternalException.R_GetMessageError("EBC002"), Assert.ThrowsAny(Of Exception)(Sub() _Hosted(New R_RegularServiceHostFactory(), GetType(NoInterfaceService), Nothing)).Message)
        Assert.StartsWith(R_ExternalException.R_GetMessageError("EBC003"), Assert.ThrowsAny(Of Exception)(Sub() _Hosted(New R_RegularServiceHostFactory(), GetType(OtherNameService), Nothing)).Message)
    End Sub

    <Fact>
    Public Sub ContextReachesTheOperationAndTheSeatIsLocked()
        _Hosted(New R_RegularServiceHostFactory(), GetType(ContextProbeService),
                Sub(poHost, pcAddress)
                    ' Traced: U1, C1, P1 and 4096 come from the context header, then U1 from the
                    ' internal context, d-M-yyyy from the culture values, and the last U1 from the
                    ' reply header.
                    Assert.Equal("U1|C1|P1|4096|U1|d-M-yyyy|U1", _Call(Of IContextProbeService)(pcAddress, Function(x) x.Probe(), _Token(1)))
                    Assert.Equal("PC1", TestDb.Rows("select CCOMPUTER_ID from SAT_LOCKING where CUSER_ID = 'U1'")(0)(0))

                    ' Backdating the activity and then calling again shows that each call
                    ' refreshes DLAST_ACTIVITY_DATE.
                    TestDb.Exec("update SAT_LOCKING set DLAST_ACTIVITY_DATE = '2000-01-01 00:00:00'")
                    _Call(Of IContextProbeService)(pcAddress, Function(x) x.Probe(), _Token(1))
                    Assert.NotEqual("2000-01-01 00:00:00", TestDb.Rows("select DLAST_ACTIVITY_DATE from SAT_LOCKING")(0)(0).ToString())
                End Sub)
    End Sub

    <Fact>
    Public Sub CallsWithoutAValidTokenOrSeatAreRefused()
        _Hosted(New R_RegularServiceHostFactory(), GetType(ContextProbeService),
                Sub(poHost, pcAddress)
                    ' Each refusal reaches the client as a FaultException, and only its message is
                    ' compared.
                    Dim lfRefusal = Function(pcToken As String, pcUserId As String, pcComputerId As String, pcCompanyId As String) Assert.ThrowsAny(Of FaultException)(
                        Function() _Call(Of IContextProbeService)(pcAddress, Function(x) x.Probe(), pcToken, pcUserId, pcComputerId, pcCompanyId)).Message
                    Assert.Contains("Token Access not found", lfRefusal(Nothing, "U1", "PC1", "C1"))
                    Assert.Contains("Token Expired", lfRefusal(_Token(-1), "U1", "PC1", "C1"))
                    ' One extra character breaks the signature.
                    Assert.Contains("Signature", lfRefusal(_Token(1) & "x", "U1", "PC1", "C1"))
                    ' C9 has no license row.
                    Assert.Contains("License not found", lfRefusal(_Token(1), "U1", "PC1", "C9"))

                    ' U1 first takes the only seat from PC1, so U1 from PC2 is refused with PC1
                    ' named, and U2 finds the one licensee already used.
                    _Call(Of IContextProbeService)(pcAddress, Function(x) x.Probe(), _Token(1))
                    Assert.Contains("login with other computer (PC1)", lfRefusal(_Token(1), "U1", "PC2", "C1"))
                    Assert.Contains("concurrent users already exceed", lfRefusal(_Token(1), "U2", "PC2", "C1"))
                End Sub)
    End Sub

    <Fact>
    Public Sub ListedServicesSkipTheTokenAndSeatChecks()
        _Hosted(New R_RegularServiceHostFactory(), GetType(ConsoleService),
                Sub(poHost, pcAddress)
                    ' No token is sent, yet the call succeeds and no seat row is written.
                    Assert.Equal("U1|C1|P1|4096|U1|d-M-yyyy|U1", _Call(Of IConsoleService)(pcAddress, Function(x) x.Probe(), Nothing))
                    Assert.Equal(0, TestDb.Rows("select * from SAT_LOCKING").Count)
                End Sub)
    End Sub

    <Fact>
    Public Sub HostedEmailEngineQueuesAMessage()
        Dim loKey As New R_UploadAndProcessKey With {.COMPANY_ID = "C1", .USER_ID = "U1", .KEY_GUID = "ATT"}
        _Hosted(New R_RegularServiceHostFactory(), GetType(R_EmailEngineService),
                Sub(poHost, pcAddress)
                    _Call(Of IR_EmailEngineService)(pcAddress, Function(x)
                                                                   ' Loads one chunk; the empty return only satisfies
                                                                   ' _Call's string result.
                                                                   x.Svc_R_EmailEngineLoadData(New R_EmailEngineDataPar With {.Key = loKey, .SEQ_NO = 1, .DATA = {7, 8}})
                                                                   Return ""
                                                               End Function, _Token(1))
                    Dim lcResult = _Call(Of IR_EmailEngineService)(pcAddress, Function(x) x.Svc_R_EmailEngineProcessData(New R_EmailEngineCommandPar With {
                        .COMPANY_ID = "C1", .USER_ID = "U1", .PROGRAM_ID = "P1",
                        .Message = New R_EmailEngineMessage With {.EMAIL_FROM = "a@example.com", .EMAIL_TO = "b@example.com", .EMAIL_SUBJECT = "Hi", .EMAIL_BODY = "Hi"},
                        .Attachments = New List(Of R_EmailEngineFile) From {New R_EmailEngineFile With {.Key = loKey, .FileId = "F1", .FileName = "a", .FileExtension = "bin"}}}), _Token(1))
                    ' The part before "|" is the email id, and the rest is the reply's USER_ID.
                    Assert.Equal(lcResult.Split("|"c)(0), TestDb.Rows("select CEMAIL_ID from GST_EMAIL_ATTACHMENT")(0)(0))
                    Assert.Equal(New Byte() {7, 8}, TestDb.Rows("select OFILE from GST_EMAIL_ATTACHMENT")(0)(0))
                End Sub)
    End Sub
End Class

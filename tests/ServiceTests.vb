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

    Public Function Probe() As String Implements IContextProbeService.Probe
        Return String.Join("|", R_BackGlobalVar.USER_ID, R_BackGlobalVar.COMPANY_ID, R_BackGlobalVar.PROGRAM_ID, R_BackGlobalVar.CHUNK_SIZE, CStr(R_Context._GetInternalContext("USER_ID")))
    End Function
End Class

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

Public Class R_EmailEngineService
    Inherits EmailEngine.R_EmailEngineBack
End Class

Public Class NoInterfaceService
End Class

Public Class OtherNameService
    Inherits ContextProbeService
End Class

''' <summary>
''' Keeps the context header of the reply the client receives.
''' </summary>
Public Class ReplyContextReader
    Implements IEndpointBehavior, Dispatcher.IClientMessageInspector

    Public Context As Dictionary(Of String, Object)

    Public Sub AfterReceiveReply(ByRef reply As Message, correlationState As Object) Implements Dispatcher.IClientMessageInspector.AfterReceiveReply
        Context = reply.Headers.GetHeader(Of Dictionary(Of String, Object))("InternalContextServer", "")
    End Sub

    Public Function BeforeSendRequest(ByRef request As Message, channel As IClientChannel) As Object Implements Dispatcher.IClientMessageInspector.BeforeSendRequest
        Return Nothing
    End Function

    Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As Dispatcher.ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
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
    Private Shared Function _Open(ByVal poFactory As ServiceHostFactory, ByVal poServiceType As Type, ByRef pcAddress As String) As ServiceHost
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        pcAddress = "http://127.0.0.1:" & CType(loListener.LocalEndpoint, IPEndPoint).Port & "/"
        loListener.Stop()
        Dim loCreate = GetType(ServiceHostFactory).GetMethod("CreateServiceHost", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(Type), GetType(Uri())}, Nothing)
        Try
            Dim loHost = CType(loCreate.Invoke(poFactory, {poServiceType, New Uri() {New Uri(pcAddress)}}), ServiceHost)
            ' Mono's ServiceHost.Open leaves an ambient transaction on the thread that opens it,
            ' which later database calls would enlist in; so another thread opens it.
            Dim loOpen As New Threading.Thread(Sub() loHost.Open())
            loOpen.Start()
            loOpen.Join()
            Return loHost
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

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
            Using New OperationContextScope(CType(loChannel, IContextChannel))
                Dim loContext As New Dictionary(Of String, Object) From {{"COMPANY_ID", pcCompanyId}, {"USER_ID", pcUserId}, {"PROGRAM_ID", "P1"}, {"COMPUTER_ID", pcComputerId}, {"CHUNK_SIZE", 4096}}
                OperationContext.Current.OutgoingMessageHeaders.Add(MessageHeader.CreateHeader("ContextServer", "", loContext))
                If pcToken IsNot Nothing Then
                    Dim loHttp As New HttpRequestMessageProperty()
                    loHttp.Headers("ACCESS_TOKEN") = pcToken
                    OperationContext.Current.OutgoingMessageProperties(HttpRequestMessageProperty.Name) = loHttp
                End If
                Dim lcResult = poCall(loChannel)
                Return lcResult & "|" & CStr(loReply.Context("USER_ID"))
            End Using
        Finally
            loFactory.Abort()
        End Try
    End Function

    Private Shared Function _Token(ByVal pnDays As Integer) As String
        Return R_TokenHelper.GenerateTokenAccess(New R_AuthenticationData With {.TokenType = R_TokenHelper.TOKEN_TYPE_INTERNAL, .UserID = "U1", .ExpiredDays = pnDays})
    End Function

    Public Sub New()
        TestDb.Reset()
        TestDb.Exec("insert into SAM_COMPANIES(CCOMPANY_ID, CSMTP_ID) values('C1', 'SMTP1')")
        TestDb.Exec("insert into GST_LICENSE(CCOMPANY_ID, CLICENSE_MODE, NLICENSEE, NTIMEOUT) values('C1', 'CONCURRENT USER', 1, 30)")
    End Sub

    <Fact>
    Public Sub HostUsesTheConfiguredBindingAndBehaviors()
        Dim lcAddress As String = Nothing
        Dim loHost = _Open(New R_StreamingServiceHostFactory(), GetType(R_EmailEngineService), lcAddress)
        Try
            Dim loEndpoint = loHost.Description.Endpoints.Single()
            Assert.Equal("IR_EmailEngineService", loEndpoint.Contract.ContractType.Name)
            Assert.Equal(TransferMode.Streamed, CType(loEndpoint.Binding, BasicHttpBinding).TransferMode)
            Assert.Contains(loEndpoint.Behaviors, Function(x) TypeOf x Is R_TokenContextBehavior)
            Assert.Equal(16, loHost.Description.Behaviors.Find(Of ServiceThrottlingBehavior)().MaxConcurrentCalls)
        Finally
            loHost.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub ServiceWithoutItsInterfaceIsRefused()
        Dim lcAddress As String = Nothing
        Assert.StartsWith(R_ExternalException.R_GetMessageError("EBC002"), Assert.ThrowsAny(Of Exception)(Function() _Open(New R_RegularServiceHostFactory(), GetType(NoInterfaceService), lcAddress)).Message)
        Assert.StartsWith(R_ExternalException.R_GetMessageError("EBC003"), Assert.ThrowsAny(Of Exception)(Function() _Open(New R_RegularServiceHostFactory(), GetType(OtherNameService), lcAddress)).Message)
    End Sub

    <Fact>
    Public Sub ContextReachesTheOperationAndTheSeatIsLocked()
        Dim lcAddress As String = Nothing
        Dim loHost = _Open(New R_RegularServiceHostFactory(), GetType(ContextProbeService), lcAddress)
        Try
            Assert.Equal("U1|C1|P1|4096|U1|U1", _Call(Of IContextProbeService)(lcAddress, Function(x) x.Probe(), _Token(1)))
            Assert.Equal("PC1", TestDb.Rows("select CCOMPUTER_ID from SAT_LOCKING where CUSER_ID = 'U1'")(0)(0))

            TestDb.Exec("update SAT_LOCKING set DLAST_ACTIVITY_DATE = '2000-01-01 00:00:00'")
            _Call(Of IContextProbeService)(lcAddress, Function(x) x.Probe(), _Token(1))
            Assert.NotEqual("2000-01-01 00:00:00", TestDb.Rows("select DLAST_ACTIVITY_DATE from SAT_LOCKING")(0)(0).ToString())
        Finally
            loHost.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub CallsWithoutAValidTokenOrSeatAreRefused()
        Dim lcAddress As String = Nothing
        Dim loHost = _Open(New R_RegularServiceHostFactory(), GetType(ContextProbeService), lcAddress)
        Dim lfRefusal = Function(pcToken As String, pcUserId As String, pcComputerId As String, pcCompanyId As String) Assert.ThrowsAny(Of FaultException)(
            Function() _Call(Of IContextProbeService)(lcAddress, Function(x) x.Probe(), pcToken, pcUserId, pcComputerId, pcCompanyId)).Message
        Try
            Assert.Contains("Token Access not found", lfRefusal(Nothing, "U1", "PC1", "C1"))
            Assert.Contains("Token Expired", lfRefusal(_Token(-1), "U1", "PC1", "C1"))
            Assert.Contains("Signature", lfRefusal(_Token(1) & "x", "U1", "PC1", "C1"))
            Assert.Contains("License not found", lfRefusal(_Token(1), "U1", "PC1", "C9"))

            _Call(Of IContextProbeService)(lcAddress, Function(x) x.Probe(), _Token(1))
            Assert.Contains("login with other computer (PC1)", lfRefusal(_Token(1), "U1", "PC2", "C1"))
            Assert.Contains("concurrent users already exceed", lfRefusal(_Token(1), "U2", "PC2", "C1"))
        Finally
            loHost.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub ListedServicesSkipTheTokenAndSeatChecks()
        Dim lcAddress As String = Nothing
        Dim loHost = _Open(New R_RegularServiceHostFactory(), GetType(ConsoleService), lcAddress)
        Try
            Assert.Equal("U1|C1|P1|4096|U1|U1", _Call(Of IConsoleService)(lcAddress, Function(x) x.Probe(), Nothing))
            Assert.Equal(0, TestDb.Rows("select * from SAT_LOCKING").Count)
        Finally
            loHost.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub HostedEmailEngineQueuesAMessage()
        Dim lcAddress As String = Nothing
        Dim loHost = _Open(New R_RegularServiceHostFactory(), GetType(R_EmailEngineService), lcAddress)
        Dim loKey As New R_UploadAndProcessKey With {.COMPANY_ID = "C1", .USER_ID = "U1", .KEY_GUID = "ATT"}
        Try
            _Call(Of IR_EmailEngineService)(lcAddress, Function(x)
                                                            x.Svc_R_EmailEngineLoadData(New R_EmailEngineDataPar With {.Key = loKey, .SEQ_NO = 1, .DATA = {7, 8}})
                                                            Return ""
                                                        End Function, _Token(1))
            Dim lcResult = _Call(Of IR_EmailEngineService)(lcAddress, Function(x) x.Svc_R_EmailEngineProcessData(New R_EmailEngineCommandPar With {
                .COMPANY_ID = "C1", .USER_ID = "U1", .PROGRAM_ID = "P1",
                .Message = New R_EmailEngineMessage With {.EMAIL_FROM = "a@example.com", .EMAIL_TO = "b@example.com", .EMAIL_SUBJECT = "Hi", .EMAIL_BODY = "Hi"},
                .Attachments = New List(Of R_EmailEngineFile) From {New R_EmailEngineFile With {.Key = loKey, .FileId = "F1", .FileName = "a", .FileExtension = "bin"}}}), _Token(1))
            Assert.Equal(lcResult.Split("|"c)(0), TestDb.Rows("select CEMAIL_ID from GST_EMAIL_ATTACHMENT")(0)(0))
            Assert.Equal(New Byte() {7, 8}, TestDb.Rows("select OFILE from GST_EMAIL_ATTACHMENT")(0)(0))
        Finally
            loHost.Abort()
        End Try
    End Sub
End Class

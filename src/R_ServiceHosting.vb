Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.Data.Common
Imports System.Transactions
Imports System.Reflection
Imports R_Common
Imports System.ServiceModel.Configuration

''' <summary>
''' Builds the WCF host for a service type by hand: one BasicHttpBinding endpoint on the service's
''' own interface, plus service and endpoint behaviors taken from named configuration entries.
''' </summary>
Public Class R_RegularServiceHostFactory
    Inherits ServiceHostFactory
    ''' <summary>
    ''' These three names select entries from the service model configuration; the binding name is
    ''' the only one that differs from the streaming factory below.
    ''' </summary>
    Private Const BindingConfigName As String = "RegularBinding"
    Private Const ServiceBehaviorConfigName As String = "DefaultServiceBehavior"
    Private Const EndPointBehaviorConfigName As String = "DefaultEndPointBehavior"

    ''' <summary>
    ''' The host is built from the service type and base addresses that the caller passes in;
    ''' Program.Main reaches this protected override through reflection, as IIS would.
    ''' </summary>
    Protected Overrides Function CreateServiceHost(ByVal serviceType As Type, ByVal baseAddresses() As System.Uri) As ServiceHost
        Dim ServHost As ServiceHost = New ServiceHost(serviceType, baseAddresses)
        Dim serviceBehaviors As List(Of IServiceBehavior)
        Dim endpointBehaviors As List(Of IEndpointBehavior)

        Dim lbInterfaceExist As Boolean = False
        ' This constructor reads its settings from the basicHttpBinding entry named
        ' RegularBinding, so that entry has to be present in the configuration.
        Dim lbind As Binding = New BasicHttpBinding(BindingConfigName)
        Dim ltype As Type = Nothing

        ' GetInterfaces also lists interfaces implemented by base classes, so the contract can
        ' come from an inherited class, as with R_EmailEngineService.
        Dim interfaceCount As Integer = serviceType.GetInterfaces().Count

        ' A type with no interfaces at all fails at once with message EBC002 followed by the type
        ' name.
        If interfaceCount < 1 Then
            Throw New Exception(R_ExternalException.R_GetMessageError("EBC002") & " " & serviceType.Name)
        ElseIf interfaceCount >= 1 Then
            For Each intf As Type In serviceType.GetInterfaces()
                ' Only the short interface name is compared, with case ignored, and the first
                ' match wins; for example, service R_EmailEngineService matches
                ' IR_EmailEngineService or ir_emailengineservice, whatever their namespace.
                If intf.Name.Equals("I" & serviceType.Name, StringComparison.InvariantCultureIgnoreCase) = True Then
                    lbInterfaceExist = True
                    ltype = intf
                    Exit For
                End If
            Next
            ' If interfaces exist but none is named "I" plus the class name, EBC003 is thrown
            ' instead of guessing which interface to expose.
            If lbInterfaceExist = False Then
                Throw New Exception(R_ExternalException.R_GetMessageError("EBC003") & " " & serviceType.Name)
            End If
        Else
            ltype = serviceType.GetInterfaces().First()
        End If

        ' The empty relative address puts the endpoint at the base address itself; for example,
        ' Program passes one base address, and the endpoint listens exactly there.
        ServHost.AddServiceEndpoint(ltype, lbind, "")

        ' The behavior collection is keyed by type and rejects a second behavior of the same type.
        ' A type already on the host, whether ServiceHost added it or configuration did, is kept,
        ' and the configured instance is skipped.
        serviceBehaviors = R_Utility._GetServiceBehavior(ServiceBehaviorConfigName)
        For Each ServBehavior In serviceBehaviors
            If (Not ServHost.Description.Behaviors.Contains(ServBehavior.GetType())) Then
                ServHost.Description.Behaviors.Add(ServBehavior)
            End If
        Next

        ' This has to run after AddServiceEndpoint so that the new endpoint is in
        ' Description.Endpoints. The same behavior instances are added to every endpoint, with the
        ' same one-per-type check.
        endpointBehaviors = R_Utility._GetEndPointBehavior(EndPointBehaviorConfigName)
        For Each servEndpoint As ServiceEndpoint In ServHost.Description.Endpoints
            For Each endBehavior In endpointBehaviors
                If (Not servEndpoint.Behaviors.Contains(endBehavior.GetType())) Then
                    servEndpoint.Behaviors.Add(endBehavior)
                End If
            Next
        Next

        ' The host is returned unopened; the caller must call Open, as Program.Main does.
        Return ServHost
    End Function
End Class

''' <summary>
''' This class has the same steps as R_RegularServiceHostFactory and differs only in the binding
''' configuration name. A change to one class's CreateServiceHost does not carry over to the other.
''' </summary>
Public Class R_StreamingServiceHostFactory
    Inherits ServiceHostFactory
    Private Const BindingConfigName As String = "StreamingBinding"
    Private Const ServiceBehaviorConfigName As String = "DefaultServiceBehavior"
    Private Const EndPointBehaviorConfigName As String = "DefaultEndPointBehavior"

    Protected Overrides Function CreateServiceHost(ByVal serviceType As Type, ByVal baseAddresses() As System.Uri) As ServiceHost
        Dim ServHost As ServiceHost = New ServiceHost(serviceType, baseAddresses)
        Dim serviceBehaviors As List(Of IServiceBehavior)
        Dim endpointBehaviors As List(Of IEndpointBehavior)

        Dim lbInterfaceExist As Boolean = False
        ' Here the settings come from the basicHttpBinding entry named StreamingBinding, which
        ' must exist in the configuration.
        Dim lbind As Binding = New BasicHttpBinding(BindingConfigName)
        Dim ltype As Type = Nothing
        Dim interfaceCount As Integer = serviceType.GetInterfaces().Count

        If interfaceCount < 1 Then
            Throw New Exception(R_ExternalException.R_GetMessageError("EBC002") & " " & serviceType.Name)
        ElseIf interfaceCount >= 1 Then
            For Each intf As Type In serviceType.GetInterfaces()
                If intf.Name.Equals("I" & serviceType.Name, StringComparison.InvariantCultureIgnoreCase) = True Then
                    lbInterfaceExist = True
                    ltype = intf
                    Exit For
                End If
            Next
            If lbInterfaceExist = False Then
                Throw New Exception(R_ExternalException.R_GetMessageError("EBC003") & " " & serviceType.Name)
            End If
        Else
            ltype = serviceType.GetInterfaces().First()
        End If

        ServHost.AddServiceEndpoint(ltype, lbind, "")

        serviceBehaviors = R_Utility._GetServiceBehavior(ServiceBehaviorConfigName)
        For Each ServBehavior In serviceBehaviors
            If (Not ServHost.Description.Behaviors.Contains(ServBehavior.GetType())) Then
                ServHost.Description.Behaviors.Add(ServBehavior)
            End If
        Next

        endpointBehaviors = R_Utility._GetEndPointBehavior(EndPointBehaviorConfigName)
        For Each servEndpoint As ServiceEndpoint In ServHost.Description.Endpoints
            For Each endBehavior In endpointBehaviors
                If (Not servEndpoint.Behaviors.Contains(endBehavior.GetType())) Then
                    servEndpoint.Behaviors.Add(endBehavior)
                End If
            Next
        Next

        Return ServHost
    End Function
End Class

''' <summary>
''' Holds one shared logger for the request inspector, created once for the type. The private
''' constructor means it can only be reached through Log.
''' </summary>
Public Class R_ContextLogger
    Private Sub New()
    End Sub
    Private Shared loLogger As R_LoggerBase = New R_LoggerBase(GetType(R_ContextLogger))

    Public Shared ReadOnly Property Log As R_LoggerBase
        Get
            Return loLogger
        End Get
    End Property
End Class

''' <summary>
''' One class serves both as the configuration extension element and as the endpoint behavior.
''' Configuration gets the behavior through CreateBehavior, and BehaviorType must name the type that
''' CreateBehavior returns.
''' </summary>
Public Class R_TokenContextBehavior
    Inherits BehaviorExtensionElement
    Implements IEndpointBehavior

    ''' <summary>
    ''' Nothing is done on the client side; this behavior only affects service endpoints.
    ''' </summary>
    Public Sub ApplyClientBehavior(ByVal endpoint As System.ServiceModel.Description.ServiceEndpoint, clientRuntime As System.ServiceModel.Dispatcher.ClientRuntime) Implements System.ServiceModel.Description.IEndpointBehavior.ApplyClientBehavior
    End Sub

    ''' <summary>
    ''' Each endpoint dispatcher with this behavior gets its own inspector. That inspector then runs
    ''' AfterReceiveRequest on every incoming message before the operation is called.
    ''' </summary>
    Public Sub ApplyDispatchBehavior(ByVal endpoint As System.ServiceModel.Description.ServiceEndpoint, ByVal endpointDispatcher As System.ServiceModel.Dispatcher.EndpointDispatcher) Implements System.ServiceModel.Description.IEndpointBehavior.ApplyDispatchBehavior
        endpointDispatcher.DispatchRuntime.MessageInspectors.Add(New R_TokenContextInspector())
    End Sub

    Public Overrides ReadOnly Property BehaviorType As Type
        Get
            Return GetType(R_TokenContextBehavior)
        End Get
    End Property

    Protected Overrides Function CreateBehavior() As Object
        Return New R_TokenContextBehavior()
    End Function

    ''' <summary>
    ''' AddBindingParameters and Validate are required by IEndpointBehavior but add nothing and
    ''' check nothing here.
    ''' </summary>
    Public Sub AddBindingParameters(ByVal endpoint As ServiceEndpoint, ByVal bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters

    End Sub

    Public Sub Validate(ByVal endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate

    End Sub
End Class

Public Class R_TokenContextInspector
    Implements System.ServiceModel.Dispatcher.IDispatchMessageInspector

    Const COMP_ID As String = "COMP_ID"
    Const USER_ID As String = "USER_ID"

    ''' <summary>
    ''' The steps run in order: load the server context header and apply culture and global values
    ''' from it, then load the client and streaming contexts, then check the access token, then
    ''' record locking activity. Errors are collected in loEx and thrown only at the end, so an
    ''' error from any step reaches the caller as one exception.
    ''' </summary>
    Public Function AfterReceiveRequest(ByRef request As System.ServiceModel.Channels.Message, ByVal channel As System.ServiceModel.IClientChannel, ByVal instanceContext As System.ServiceModel.InstanceContext) As Object Implements System.ServiceModel.Dispatcher.IDispatchMessageInspector.AfterReceiveRequest
        Dim liContextIdx As Integer
        Dim loEx As New R_Exception
        Dim lcService As String

        ' This is the runtime class name of the service instance, not its interface. Both service
        ' lists below are matched against it.
        lcService = instanceContext.GetServiceInstance.GetType.Name.Trim
        '2019/07/17 get operation name-----------------
        Dim ContextMsgHdr As System.ServiceModel.Channels.MessageHeaders = System.ServiceModel.OperationContext.Current.IncomingMessageHeaders
        ' The action's last path segment is the operation name; an action ending in
        ' IR_EmailEngineService/Svc_R_EmailEngineLoadData gives Svc_R_EmailEngineLoadData. It is
        ' used only in the debug log line.
        Dim lcOperation As String = IO.Path.GetFileName(ContextMsgHdr.Action).Trim()

        Try
            R_ContextLogger.Log.Debug("call service " & lcService.Trim & " | " & lcOperation.Trim)

            ' FindHeader returns -1 when no header named ContextServer with an empty namespace
            ' exists. In that case none of the culture or R_BackGlobalVar settings in this block
            ' are touched for the request.
            liContextIdx = request.Headers.FindHeader(R_Common.R_Context.eContextType.ContextServer.ToString(), String.Empty)
            'Get Context Server
            If liContextIdx <> -1 Then
                Try
                    '2019/05/05 all dictionary compare by .net, not by dictionary c#------------
                    Dim info = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
                    ' The server context must be stored before any _GetInternalContext call below,
                    ' because every one of those reads comes from it.
                    R_Context._SetInternalContext(Of Dictionary(Of String, Object))(request.Headers.GetHeader(Of Dictionary(Of String, Object))(liContextIdx))
                    ' The presence of the DecimalSeparator key only switches this block on; the
                    ' separators set are always "." and ",". The four date and time pattern keys
                    ' need to be present too, because a pattern set to Nothing throws, and that
                    ' error ends up in loEx.
                    If (R_Common.R_Context._GetInternalContext("CULTURE_FORMAT_DecimalSeparator") IsNot Nothing) Then
                        Dim numberFormatInfo As System.Globalization.NumberFormatInfo = info.NumberFormat
                        numberFormatInfo.NumberDecimalSeparator = "."
                        numberFormatInfo.NumberGroupSeparator = ","
                        Dim dateFormatInfo As System.Globalization.DateTimeFormatInfo = info.DateTimeFormat
                        dateFormatInfo.LongDatePattern = R_Common.R_Context._GetInternalContext("CULTURE_FORMAT_LongDate")
                        dateFormatInfo.ShortDatePattern = R_Common.R_Context._GetInternalContext("CULTURE_FORMAT_ShortDate")
                        dateFormatInfo.LongTimePattern = R_Common.R_Context._GetInternalContext("CULTURE_FORMAT_LongTime")
                        dateFormatInfo.ShortTimePattern = R_Common.R_Context._GetInternalContext("CULTURE_FORMAT_ShortTime")
                        'After we specify the separator, we set numberFormatInfo to CurrentThread
                        System.Threading.Thread.CurrentThread.CurrentCulture = info
                        R_ContextLogger.Log.Debug("Decimal separator : " & R_Common.R_Context._GetInternalContext("CULTURE_FORMAT_DecimalSeparator"))
                        R_ContextLogger.Log.Debug("Current thread : " & System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    End If

                    ' Each value is reset to its default before being read, so a value left over
                    ' from an earlier request is not reused when this request's context lacks that
                    ' key.
                    R_BackGlobalVar._USER_ID = ""
                    R_BackGlobalVar._PROGRAM_ID = ""
                    R_BackGlobalVar._COMPANY_ID = ""
                    R_BackGlobalVar._AUTO_INCREMENT_IsAutoIncrement = False
                    R_BackGlobalVar._AUTO_INCREMENT_KeyGUID = ""
                    R_BackGlobalVar._CULTURE_MENU = 1
                    R_BackGlobalVar._CHUNK_SIZE = 131072
                    ' Each read has its own empty Catch, so a value that fails to convert leaves
                    ' only that variable at its default and the later reads still run. If(...)
                    ' uses the default when the key is missing.
                    Try
                        R_BackGlobalVar._USER_ID = CType(If(R_Common.R_Context._GetInternalContext(USER_ID), R_BackGlobalVar._USER_ID), String)
                    Catch ex As Exception
                    End Try
                    Try
                        R_BackGlobalVar._PROGRAM_ID = CType(If(R_Common.R_Context._GetInternalContext("PROGRAM_ID"), R_BackGlobalVar._PROGRAM_ID), String)
                    Catch ex As Exception
                    End Try
                    Try
                        R_BackGlobalVar._COMPANY_ID = CType(If(R_Common.R_Context._GetInternalContext("COMPANY_ID"), R_BackGlobalVar._COMPANY_ID), String)
                    Catch ex As Exception
                    End Try
                    Try
                        ' There is no fallback here: a missing key converts Nothing to False, and
                        ' a value such as "True" converts to True.
                        R_BackGlobalVar._AUTO_INCREMENT_IsAutoIncrement = CType(R_Common.R_Context._GetInternalContext("AUTO_INCREMENT_IsAutoIncrement"), Boolean)
                    Catch ex As Exception
                    End Try
                    Try
                        R_BackGlobalVar._AUTO_INCREMENT_KeyGUID = CType(If(R_Common.R_Context._GetInternalContext("AUTO_INCREMENT_KeyGUID"), R_BackGlobalVar._AUTO_INCREMENT_KeyGUID), String)
                    Catch ex As Exception
                    End Try
                    Try
                        R_BackGlobalVar._CULTURE_MENU = CType(If(R_Common.R_Context._GetInternalContext("CULTURE_MENU"), R_BackGlobalVar._CULTURE_MENU), String)
                    Catch ex As Exception
                    End Try
                    Try
                        ' A value of "65536" gives 65536. A value of "abc" throws
                        ' InvalidCastException, which the empty Catch swallows, leaving 131072.
                        R_BackGlobalVar._CHUNK_SIZE = CType(If(R_Common.R_Context._GetInternalContext("CHUNK_SIZE"), R_BackGlobalVar._CHUNK_SIZE), Integer)
                    Catch ex As Exception
                    End Try
                Catch ex As Exception
                    Throw ex
                End Try
            End If

            'Get Context
            liContextIdx = request.Headers.FindHeader(R_Common.R_Context.eContextType.Context.ToString(), String.Empty)
            ' The client and streaming contexts are set only when their headers are present;
            ' otherwise their setters are not called for this request.
            If liContextIdx <> -1 Then
                'Get Context
                R_Common.R_Context.R_SetContext(request.Headers.GetHeader(Of Dictionary(Of String, Object))(liContextIdx))
            End If

            'Get StreamingContext
            liContextIdx = request.Headers.FindHeader(R_Common.R_Context.eContextType.StreamingContext.ToString(), String.Empty)
            If liContextIdx <> -1 Then
                'Get StreamingContext
                R_Common.R_Context.R_SetStreamingContext(request.Headers.GetHeader(Of Dictionary(Of String, Object))(liContextIdx))
            End If

            ' Services named in this list skip the token check through the empty Then branch.
            ' Renaming one of these service classes removes it from the list, because the match is
            ' on the class name.
            If lcService.Equals("LoginService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("R_SecurityPolicyService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("R_LicenseActivationService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("AccessButtonService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
               lcService.Equals("R_ProcessAndUploadService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
               lcService.Equals("ConsoleService", StringComparison.InvariantCultureIgnoreCase) = True Then
            Else
                'Token Handling to DB----------------------------
                Dim loHttpContext As System.ServiceModel.Channels.HttpRequestMessageProperty

                ' Both a missing HTTP request property and a missing ACCESS_TOKEN header give
                ' error 01. Exit Try jumps straight to the final throw, so locking activity is
                ' never recorded for a rejected call.
                If request.Properties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name) Is Nothing Then
                    loEx.Add("01", "Token Access not found")
                    Exit Try
                End If

                loHttpContext = DirectCast(request.Properties(System.ServiceModel.Channels.HttpRequestMessageProperty.Name), System.ServiceModel.Channels.HttpRequestMessageProperty)
                If loHttpContext.Headers.Item("ACCESS_TOKEN") Is Nothing Then
                    loEx.Add("01", "Token Access not found")
                    Exit Try
                End If

                If Not R_TokenHelper.ValidateTokeAccess(loHttpContext.Headers.Item("ACCESS_TOKEN")) Then
                    loEx.Add("01", "Token Access not valid")
                    Exit Try
                End If
                'Token Handling to DB----------------------------
            End If

            ' This second list adds MenuService, MenuStreamingService and R_LockingService and
            ' drops nothing. For example, MenuService must pass the token check but does not
            ' update locking activity.
            If lcService.Equals("LoginService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("R_SecurityPolicyService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("R_LicenseActivationService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("MenuService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("MenuStreamingService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
               lcService.Equals("R_LockingService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                lcService.Equals("AccessButtonService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                 lcService.Equals("R_ProcessAndUploadService", StringComparison.InvariantCultureIgnoreCase) = True OrElse
                   lcService.Equals("ConsoleService", StringComparison.InvariantCultureIgnoreCase) = True Then
            Else
                'LOCKING MASTER
                Dim lcCoId As String = CType(R_Common.R_Context._GetInternalContext("COMPANY_ID"), String)
                ' Missing context values become "" because UpdateLockingActivity calls Trim on
                ' each argument, which would fail on Nothing.
                If String.IsNullOrEmpty(lcCoId) = True Then
                    lcCoId = ""
                End If

                Dim lcUserId As String = CType(R_Common.R_Context._GetInternalContext(USER_ID), String)
                If String.IsNullOrEmpty(lcUserId) = True Then
                    lcUserId = ""
                End If

                Dim lcComputer As String = CType(R_Common.R_Context._GetInternalContext("COMPUTER_ID"), String)
                If String.IsNullOrEmpty(lcComputer) = True Then
                    lcComputer = ""
                End If
                ' Errors from UpdateLockingActivity are thrown out of it, caught below, and added
                ' to loEx with the others.
                UpdateLockingActivity(lcCoId, lcUserId, lcComputer)
            End If

        Catch lex As Exception
            ' Every exception raised in the steps above is logged and collected here rather than
            ' thrown at once.
            loEx.Add(lex)
            R_ContextLogger.Log.Error(lex)
        End Try
        ' This is the only point where collected errors leave the inspector; throwing here stops
        ' the operation from running for this request.
        loEx.ConvertAndThrowToServiceExceptionIfErrors()
        ' Nothing is returned as the correlation state, and BeforeSendReply does not use it.
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the company's license, then the user's lock row. An existing row from the same
    ''' computer only has its activity time updated, while a row from another computer gives error
    ''' 02. With no row, concurrent-user licenses are checked against the seat count before a new
    ''' row is inserted. Errors are collected and thrown after the connection is closed.
    ''' </summary>
    Public Sub UpdateLockingActivity(ByVal pcCoId As String, ByVal pcUserId As String, ByVal pcComputerId As String)
        Dim lcQuery As String
        Dim lcComputerExisting As String
        Dim lcLicenseMode As String
        Dim lnNumberOfLic As Integer
        Dim lnTimeOut As Integer
        Dim lnUser As Integer
        Dim loDb As R_Db
        Dim loEx As New R_Exception
        Dim loConn As DbConnection
        Dim loRtn As DataTable

        loDb = New R_Db()

        Try
            loConn = loDb.GetConnection("")

            lcQuery = "Select CLICENSE_MODE, NLICENSEE, NTIMEOUT from GST_LICENSE WHERE CCOMPANY_ID='{0}'"
            ' Each single quote is doubled so that a value such as O'Brien stays inside the SQL
            ' literal as O''Brien.
            lcQuery = String.Format(lcQuery, pcCoId.Trim().Replace("'", "''"))
            loRtn = loDb.SqlExecQuery(lcQuery, loConn, False, 0)
            ' A company with no license row stops here with error 01, and nothing is read from or
            ' written to SAT_LOCKING.
            If loRtn.Rows.Count <= 0 Then
                loEx.Add("01", "License not found")
                Exit Try
            End If

            lcLicenseMode = loRtn.Rows(0).Item("CLICENSE_MODE").ToString.Trim
            ' A DBNull in NLICENSEE or NTIMEOUT makes CInt throw, and that exception is collected
            ' by the Catch below.
            lnNumberOfLic = CInt(loRtn.Rows(0).Item("NLICENSEE"))
            lnTimeOut = CInt(loRtn.Rows(0).Item("NTIMEOUT"))


            lcQuery = "Select CCOMPUTER_ID from SAT_LOCKING WHERE CCOMPANY_ID='{0}' AND CUSER_ID='{1}'"
            lcQuery = String.Format(lcQuery, pcCoId.Trim().Replace("'", "''"), pcUserId.Trim().Replace("'", "''"))
            loRtn = loDb.SqlExecQuery(lcQuery, loConn, False, 0)
            ' Only the first lock row for the company and user is examined.
            If loRtn.Rows.Count > 0 Then
                lcComputerExisting = loRtn.Rows(0).Item("CCOMPUTER_ID").ToString.Trim

                ' Computer IDs are compared after trimming and with case ignored, so "PC01" and
                ' "pc01 " count as the same computer.
                If lcComputerExisting.Equals(pcComputerId.Trim, StringComparison.InvariantCultureIgnoreCase) = False Then
                    'Make Error: Relogin into License
                    loEx.Add("02", "Please logout, you already inactive in " & lnTimeOut.ToString.Trim & " minutes and you already login with other computer (" & lcComputerExisting & ")")
                    Exit Try
                End If
                'If CCOMPUTER_ID = CCOMPUTER_IDnya then update time
                lcQuery = "UPDATE SAT_LOCKING SET DLAST_ACTIVITY_DATE=getdate() WHERE CCOMPANY_ID='{0}' AND CUSER_ID='{1}'"
                lcQuery = String.Format(lcQuery, pcCoId.Trim().Replace("'", "''"), pcUserId.Trim().Replace("'", "''"))
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
            Else

                ' Only the mode "CONCURRENT USER" (in any case) limits seats; any other mode
                ' inserts the row without counting.
                If lcLicenseMode.Equals("CONCURRENT USER", StringComparison.InvariantCultureIgnoreCase) = True Then
                    lcQuery = "Select JUMLAH=(count(CCOMPANY_ID)) from SAT_LOCKING WHERE CCOMPANY_ID='{0}'"
                    lcQuery = String.Format(lcQuery, pcCoId.Trim.Replace("'", "''"))
                    loRtn = loDb.SqlExecQuery(lcQuery, loConn, False, 0)
                    ' The count covers every lock row of the company for all users. With NLICENSEE
                    ' = 5, a fifth user already holding a row makes lnUser 5, and 5 >= 5 gives
                    ' error 03; with 4 rows the insert goes ahead.
                    lnUser = CInt(loRtn.Rows(0).Item("JUMLAH"))

                    If lnUser >= lnNumberOfLic Then
                        'Make Error: License already exceeded
                        loEx.Add("03", "Please logout, you already inactive in " & lnTimeOut.ToString.Trim & " minutes and concurrent users already exceed License number")
                        Exit Try
                    End If
                End If
                ' A new row starts with both the login time and the activity time set to the
                ' database's current time.
                lcQuery = "INSERT INTO SAT_LOCKING(CCOMPANY_ID, CUSER_ID, DLOGIN_DATE, DLAST_ACTIVITY_DATE, CCOMPUTER_ID) VALUES('{0}', '{1}', getdate(), getdate(),'{2}')"
                lcQuery = String.Format(lcQuery, pcCoId.Trim().Replace("'", "''"), pcUserId.Trim().Replace("'", "''"), pcComputerId.Trim.Replace("'", "''"))
                loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)

            End If
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            ' The Finally runs after Exit Try and after exceptions too. loConn is still Nothing if
            ' GetConnection itself failed, which is why it is checked first.
            If loConn IsNot Nothing Then
                If (loConn.State <> ConnectionState.Closed) Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try

        ' Collected errors are thrown only after the connection has been released.
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' The server context goes back under the name InternalContextServer, not ContextServer, and
    ''' the client context goes back under Context, both with an empty namespace. The streaming
    ''' context is not returned, and a context that is Nothing adds no header.
    ''' </summary>
    Public Sub BeforeSendReply(ByRef reply As System.ServiceModel.Channels.Message, ByVal correlationState As Object) Implements System.ServiceModel.Dispatcher.IDispatchMessageInspector.BeforeSendReply
        'Get Context Server
        If CType(R_Common.R_Context._GetServerContext, Dictionary(Of String, Object)) IsNot Nothing Then
            reply.Headers.Add(System.ServiceModel.Channels.MessageHeader.CreateHeader(R_Common.R_Context.eContextType.InternalContextServer.ToString(), String.Empty, CType(R_Common.R_Context._GetServerContext, Dictionary(Of String, Object))))
        End If

        'Get Context
        If CType(R_Common.R_Context.R_GetContext, Dictionary(Of String, Object)) IsNot Nothing Then
            reply.Headers.Add(System.ServiceModel.Channels.MessageHeader.CreateHeader(R_Common.R_Context.eContextType.Context.ToString(), String.Empty, CType(R_Common.R_Context.R_GetContext, Dictionary(Of String, Object))))
        End If
    End Sub
End Class

''' <summary>
''' This is a plain holder with no logic: the KEYWORD constants are fixed key strings, and the
''' properties keep their defaults (Nothing and 0) until set.
''' </summary>
Public Class R_AuthenticationData
    Public Const KEYWORD_TYPE As String = "TYPE"
    Public Const KEYWORD_USERID As String = "USERID"
    Public Const KEYWORD_PASSWORD As String = "PASSWORD"
    Public Const KEYWORD_EXPIRED As String = "EXPIRED"
    Public Property TokenType As String
    Public Property UserID As String
    Public Property Password As String
    Public Property ExpiredDays As Integer
End Class

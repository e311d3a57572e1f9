Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceModel.Activation

''' <summary>
''' The service class a caller writes over the library's e-mail engine; its interface
''' IR_EmailEngineService is I followed by its own name, as the host factories require.
''' </summary>
Public Class R_EmailEngineService
    Inherits EmailEngine.R_EmailEngineBack
End Class

''' <summary>
''' Does IIS's part: creates the ServiceHost through the library's factory, as IIS reaches it, and
''' keeps it open. Arguments: regular or streaming, and a loopback base address.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim loFactory As ServiceHostFactory = If(args(0) = "streaming", New R_StreamingServiceHostFactory(), CType(New R_RegularServiceHostFactory(), ServiceHostFactory))
        Dim loCreate = GetType(ServiceHostFactory).GetMethod("CreateServiceHost", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(Type), GetType(Uri())}, Nothing)
        Dim loHost = CType(loCreate.Invoke(loFactory, {GetType(R_EmailEngineService), New Uri() {New Uri(args(1))}}), ServiceHost)
        loHost.Open()
        Console.WriteLine("R_EmailEngineService listening at " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module

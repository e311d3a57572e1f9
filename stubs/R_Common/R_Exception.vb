' Stand-in for the maker's common library R_Common, which can't be had: only the members that
' R_BackEnd calls, each doing its real work.
Imports System.Runtime.Serialization
Imports System.ServiceModel

''' <summary>
''' Collects errors so that a method can raise them all at once as a single exception.
''' </summary>
Public Class R_Exception
    Inherits Exception

    Public ReadOnly Property ErrorList As New List(Of R_Error)

    Public Overrides ReadOnly Property Message As String
        Get
            Return String.Join(Environment.NewLine, ErrorList.Select(Function(x) x.ErrorId & " " & x.ErrorMessage))
        End Get
    End Property

    ''' <summary>
    ''' An R_Exception's errors are taken over one by one; any other exception becomes one error.
    ''' </summary>
    Public Sub Add(ByVal poException As Exception)
        If TypeOf poException Is R_Exception Then
            ErrorList.AddRange(DirectCast(poException, R_Exception).ErrorList)
        Else
            ErrorList.Add(New R_Error(poException.GetType().Name, poException.Message))
        End If
    End Sub

    Public Sub Add(ByVal pcErrorId As String, ByVal pcErrorMessage As String)
        ErrorList.Add(New R_Error(pcErrorId, pcErrorMessage))
    End Sub

    Public Sub Add(ByVal poError As R_Error)
        ErrorList.Add(poError)
    End Sub

    Public Sub ThrowExceptionIfErrors()
        If ErrorList.Count > 0 Then
            Throw Me
        End If
    End Sub

    ''' <summary>
    ''' Raises the errors as a WCF fault, so that a service's client receives them.
    ''' </summary>
    Public Sub ConvertAndThrowToServiceExceptionIfErrors()
        If ErrorList.Count > 0 Then
            Throw New FaultException(Of R_ServiceExceptions)(New R_ServiceExceptions With {.Errors = ErrorList}, New FaultReason(Message))
        End If
    End Sub
End Class

<DataContract>
Public Class R_Error
    <DataMember> Public Property ErrorId As String
    <DataMember> Public Property ErrorMessage As String
    <DataMember> Public Property ErrorDetails As New List(Of R_ErrorDetail)

    Public Sub New(ByVal pcErrorId As String, ByVal pcErrorMessage As String)
        ErrorId = pcErrorId
        ErrorMessage = pcErrorMessage
    End Sub
End Class

<DataContract>
Public Class R_ErrorDetail
    <DataMember> Public Property ErrorId As String
    <DataMember> Public Property ErrorMessage As String

    Public Sub New(ByVal pcErrorId As String, ByVal pcErrorMessage As String)
        ErrorId = pcErrorId
        ErrorMessage = pcErrorMessage
    End Sub
End Class

''' <summary>
''' The detail of the fault a service raises.
''' </summary>
<DataContract>
Public Class R_ServiceExceptions
    <DataMember> Public Property Errors As List(Of R_Error)
End Class

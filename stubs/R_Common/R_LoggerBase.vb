' Stand-in for the maker's common library R_Common, which can't be had: only the members that
' R_BackEnd calls, each doing its real work.

''' <summary>
''' Writes log lines for one class through System.Diagnostics.Trace.
''' </summary>
Public Class R_LoggerBase
    Private ReadOnly _Category As String

    Public Sub New(ByVal poType As Type)
        _Category = poType.FullName
    End Sub

    Public Sub Debug(ByVal pcMessage As String)
        Trace.WriteLine(pcMessage, _Category & " DEBUG")
    End Sub

    Public Sub Info(ByVal pcMessage As String)
        Trace.WriteLine(pcMessage, _Category & " INFO")
    End Sub

    Public Sub [Error](ByVal poException As Exception)
        Trace.WriteLine(poException.ToString(), _Category & " ERROR")
    End Sub
End Class

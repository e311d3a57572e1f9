' Stand-in for the maker's common library R_Common, which can't be had: only the members that
' R_BackEnd calls, each doing its real work.

''' <summary>
''' The context of the current call, held per thread: the server context (from the ContextServer
''' header), the client context and the streaming context.
''' </summary>
Public Class R_Context
    Public Enum eContextType
        ContextServer
        Context
        StreamingContext
        InternalContextServer
    End Enum

    <ThreadStatic> Private Shared _ServerContext As Dictionary(Of String, Object)
    <ThreadStatic> Private Shared _Context As Dictionary(Of String, Object)
    <ThreadStatic> Private Shared _StreamingContext As Dictionary(Of String, Object)

    Public Shared Sub _SetInternalContext(Of T)(ByVal poContext As T)
        _ServerContext = TryCast(poContext, Dictionary(Of String, Object))
    End Sub

    ''' <summary>
    ''' Nothing when there is no server context or it lacks the key.
    ''' </summary>
    Public Shared Function _GetInternalContext(ByVal pcKey As String) As Object
        Dim loValue As Object = Nothing
        If _ServerContext IsNot Nothing Then
            _ServerContext.TryGetValue(pcKey, loValue)
        End If
        Return loValue
    End Function

    Public Shared Function _GetServerContext() As Object
        Return _ServerContext
    End Function

    Public Shared Sub R_SetContext(ByVal poContext As Dictionary(Of String, Object))
        _Context = poContext
    End Sub

    Public Shared Function R_GetContext() As Object
        Return _Context
    End Function

    Public Shared Sub R_SetStreamingContext(ByVal poContext As Dictionary(Of String, Object))
        _StreamingContext = poContext
    End Sub
End Class

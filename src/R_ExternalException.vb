' Turns error codes into localized messages, collects errors that stored procedures record in a
' session temp table, and holds per-thread context values. R_GetMessageError and R_GetClassError
' look up the lowercased code in the project resources under the culture found in R_Context,
' falling back to English. Stored-procedure errors need a fixed order on one connection:
' R_SP_Init_Exception creates or empties #__SP_ERR_Table, the procedures then add rows, and
' R_SP_Get_Exception reads them into R_Error entries. R_BackGlobalVar exposes thread-local user,
' company, program and related values that only this assembly can set.
Imports System.Globalization
Imports R_Common

Public Class R_ExternalException

    ''' <summary>
    ''' Each constant's value is its own name. Lookups lowercase the code before reading the
    ''' resource.
    ''' </summary>
    Public Const EBC001 As String = "EBC001"
    Public Const EBC002 As String = "EBC002"
    Public Const EBC003 As String = "EBC003"
    Public Const EBC004 As String = "EBC004"
    Public Const EBC005 As String = "EBC005"
    Public Const EBC006 As String = "EBC006"
    Public Const EBC007 As String = "EBC007"
    Public Const EBC008 As String = "EBC008"
    Public Const EBC009 As String = "EBC009"
    Public Const EBC010 As String = "EBC010"
    Public Const EBC011 As String = "EBC011"

    Public Const EBCD001 As String = "EBCD001"

    ''' <summary>
    ''' Never throws on a lookup problem. A missing message gives N/A, and any exception during
    ''' lookup becomes the text Exception Error: followed by its message.
    ''' </summary>
    Friend Shared Function R_GetMessageError(pcClassErrNo As String) As String
        Dim lcMsgClassType As String = "MeldaFen" 'ngambil resource Project
        Dim lcString As String
        Dim loCultureInfo As CultureInfo

        Try

            ' With no CULTURE value in the context, messages come from the English resources. A
            ' culture name that CultureInfo rejects throws inside the Try and yields the Exception
            ' Error text.
            If R_Context._GetInternalContext("CULTURE") Is Nothing Then
                loCultureInfo = New CultureInfo("en")
            Else
                loCultureInfo = New CultureInfo(R_Context._GetInternalContext("CULTURE").ToString)
            End If

            lcString = R_Utility.R_GetMessage(GetType(R_ExternalException), pcClassErrNo.ToLower, loCultureInfo, lcMsgClassType)
            If String.IsNullOrEmpty(lcString) Then
                lcString = "N/A"
            End If

        Catch ex As Exception
            lcString = "Exception Error: " & ex.Message
        End Try

        Return lcString.Trim

    End Function

    ''' <summary>
    ''' Builds an R_Error whose code is the lowercased main code and whose text is prefix, message
    ''' and suffix joined by spaces and trimmed. For example, prefix File with message not found and
    ''' no suffix gives File not found. A detail code, when given, adds one R_ErrorDetail looked up
    ''' the same way. On any exception, the error keeps the code as passed, not lowercased, with N/A
    ''' as its text.
    ''' </summary>
    Friend Shared Function R_GetClassError(pcClassErrNo As String, Optional pcClassErrDtNo As String = "",
                                          Optional pcPrefix As String = "", Optional pcSufix As String = "") As R_Error

        Dim lcMsgClassType As String = "MeldaFen" 'ngambil resource Project
        Dim lcString As String
        Dim lcErrNo As String
        Dim loCultureInfo As CultureInfo
        Dim loError As R_Error

        Try

            If R_Context._GetInternalContext("CULTURE") Is Nothing Then
                loCultureInfo = New CultureInfo("en")
            Else
                loCultureInfo = New CultureInfo(R_Context._GetInternalContext("CULTURE").ToString)
            End If

            lcErrNo = pcClassErrNo.ToLower
            lcString = R_Utility.R_GetMessage(GetType(R_ExternalException), lcErrNo, loCultureInfo, lcMsgClassType)

            If String.IsNullOrEmpty(lcString) Then
                lcString = "N/A"
            End If

            lcString = pcPrefix.Trim & " " & lcString & " " & pcSufix.Trim
            loError = New R_Error(lcErrNo, lcString.Trim)

            If Not String.IsNullOrEmpty(pcClassErrDtNo) Then
                lcErrNo = pcClassErrDtNo.ToLower
                lcString = R_Utility.R_GetMessage(GetType(R_ExternalException), lcErrNo, loCultureInfo, lcMsgClassType)
                If String.IsNullOrEmpty(lcString) Then
                    lcString = "N/A"
                End If
                loError.ErrorDetails.Add(New R_ErrorDetail(lcErrNo, lcString.Trim))
            End If

        Catch ex As Exception
            lcString = "Exception Error: " & ex.Message
            loError = New R_Error(pcClassErrNo, "N/A")
        End Try

        Return loError
    End Function

    Public Shared Sub R_SP_Init_Exception(ByVal poDbConnection As System.Data.Common.DbConnection)
        Dim lcQuery As String
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()

        Try
            ' The temp table lives for the session of the connection. Init, the procedures that
            ' fill it, and R_SP_Get_Exception must all run on the same open connection.
            lcQuery = "IF (OBJECT_ID('tempdb..#__SP_ERR_Table') is null) BEGIN "
            ' The where 0=1 in the SELECT INTO creates the columns with no rows. Each '''' is a
            ' SQL string literal that only gives its column a type.
            lcQuery += "select SP_Name=cast('''' as varchar(50)), Err_Code=cast('''' as varchar(20)), Err_Detail=cast('''' as nvarchar(max)) "
            lcQuery += "into #__SP_ERR_Table where 0=1 "
            lcQuery += "end "
            lcQuery += "ELSE begin "
            lcQuery += "delete #__SP_ERR_Table "
            lcQuery += "end "

            loDb.SqlExecNonQuery(lcQuery, poDbConnection, False, 0)
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            loDb = Nothing
        End Try
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Returns the stored-procedure errors as a collection instead of throwing them. It throws only
    ''' if reading the table fails, such as when Init has not run on this connection.
    ''' </summary>
    Public Shared Function R_SP_Get_Exception(ByVal poDbConnection As System.Data.Common.DbConnection) As R_Exception
        Dim lcQuery As String
        Dim lcMessageFinal As String
        Dim lcMessageBuffer As String
        Dim laParam As String()
        Dim lnMax As Integer
        Dim lnCnt As Integer
        Dim loTable As DataTable
        Dim loEx As New R_Exception
        Dim loExDt As New R_Exception
        Dim loDb As New R_Db()
        Try
            lcQuery = "select * from #__SP_ERR_Table "
            loTable = loDb.SqlExecQuery(lcQuery, poDbConnection, False, 0)

            If loTable.Rows.Count > 0 Then
                For Each loRow As DataRow In loTable.Rows
                    ' Columns are read by position. Column 0 is the procedure name, which picks
                    ' the resource set named after it plus Resources; column 1 is the error code;
                    ' column 2 holds parameters.
                    lcMessageFinal = R_Utility.R_GetMessage(loRow(0).ToString().Trim & "Resources", loRow(1).ToString().Trim, Nothing, "")
                    lcMessageBuffer = loRow(2).ToString().Trim
                    If Not String.IsNullOrEmpty(lcMessageBuffer) Then
                        ' Parameters are split on |, and the n-th piece replaces {n}. For example,
                        ' detail A|7 turns Row {0} of {1} into Row A of 7, and any placeholder
                        ' with no matching piece stays in the text.
                        laParam = lcMessageBuffer.Split("|"c)
                        lnMax = laParam.Length
                        For lnCnt = 0 To lnMax - 1
                            lcMessageFinal = lcMessageFinal.Replace("{" & lnCnt.ToString().Trim & "}", laParam(lnCnt))
                        Next
                    End If
                    ' The error code is written as the procedure name followed by the code in
                    ' parentheses.
                    loExDt.Add(New R_Error(loRow(0).ToString().Trim & "(" & loRow(1).ToString().Trim & ")", lcMessageFinal))
                Next
            End If
        Catch ex As Exception
            loEx.Add(ex)
        Finally
            loDb = Nothing
        End Try
        loEx.ThrowExceptionIfErrors()
        Return loExDt
    End Function
End Class

''' <summary>
''' Each field is ThreadStatic, so every thread sees its own values. They start as Nothing, False or
''' 0 until code in this assembly sets them on that thread, and the public properties give read-only
''' access.
''' </summary>
Public Class R_BackGlobalVar

    <ThreadStatic()>
    Friend Shared _USER_ID As String
    <ThreadStatic()>
    Friend Shared _COMPANY_ID As String
    <ThreadStatic()>
    Friend Shared _PROGRAM_ID As String
    <ThreadStatic()>
    Friend Shared _AUTO_INCREMENT_IsAutoIncrement As Boolean
    <ThreadStatic()>
    Friend Shared _AUTO_INCREMENT_KeyGUID As String
    <ThreadStatic()>
    Friend Shared _CULTURE_MENU As String
    <ThreadStatic()>
    Friend Shared _CHUNK_SIZE As Integer

    Public Shared ReadOnly Property USER_ID As String
        Get
            Return _USER_ID
        End Get
    End Property

    Public Shared ReadOnly Property COMPANY_ID As String
        Get
            Return _COMPANY_ID
        End Get
    End Property

    Public Shared ReadOnly Property PROGRAM_ID As String
        Get
            Return _PROGRAM_ID
        End Get
    End Property

    Public Shared ReadOnly Property AUTO_INCREMENT_IsAutoIncrement As Boolean
        Get
            Return _AUTO_INCREMENT_IsAutoIncrement
        End Get
    End Property

    Public Shared ReadOnly Property AUTO_INCREMENT_KeyGUID As String
        Get
            Return _AUTO_INCREMENT_KeyGUID
        End Get
    End Property

    Public Shared ReadOnly Property CULTURE_MENU As String
        Get
            Return _CULTURE_MENU
        End Get
    End Property

    Public Shared ReadOnly Property CHUNK_SIZE As Integer
        Get
            Return _CHUNK_SIZE
        End Get
    End Property
End Class

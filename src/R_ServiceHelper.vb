' Issues and checks HS256-signed JWT access tokens, and declares a generic WCF service contract
' for record operations. GenerateTokenAccess puts the token type, the user ID and an expiry into a
' claims dictionary. The expiry is counted in minutes since the Unix epoch. ValidateTokeAccess
' decodes the token with signature verification and compares that expiry with the current minute
' count. Both methods use the shared configured signing key. Both collect failures in an
' R_Exception and pass them to ThrowExceptionIfErrors after the Try block.
Imports JWT
Imports System.ServiceModel
Public Class R_TokenHelper

    ''' <summary>
    ''' Both encoding and decoding use this key, read from the appSettings entry
    ''' R_TOKEN_SIGNING_KEY, so changing it invalidates every token already issued.
    ''' </summary>
    Private Shared ReadOnly SIGNING_KEY As String = System.Configuration.ConfigurationManager.AppSettings("R_TOKEN_SIGNING_KEY")
    Public Const TOKEN_TYPE_INTERNAL As String = "_INT_TOKEN"
    Private Const TOKEN_TYPE_THIRD_PARTY As String = "3PARTY"

    Public Shared Function GenerateTokenAccess(ByVal poData As R_AuthenticationData) As String
        Dim lcToken As String

        Dim llError As R_Common.R_Exception
        Dim loOutDictionary As New Dictionary(Of String, Object)
        Dim lnTotalExpired As Integer
        Dim ldExpired As Date
        Dim ldEpoch As Date

        llError = New R_Common.R_Exception()
        Try

            ldExpired = Date.UtcNow.AddDays(poData.ExpiredDays)
            ldEpoch = New Date(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
            ' The expiry is stored as whole minutes since the Unix epoch in UTC. For example, with
            ' ExpiredDays = 2 the claim is the current minute count plus 2880.
            lnTotalExpired = Math.Round((ldExpired - ldEpoch).TotalMinutes)

            loOutDictionary.Add(R_AuthenticationData.KEYWORD_TYPE, poData.TokenType)
            loOutDictionary.Add(R_AuthenticationData.KEYWORD_USERID, poData.UserID)
            loOutDictionary.Add(R_AuthenticationData.KEYWORD_EXPIRED, lnTotalExpired)

            lcToken = JWT.JsonWebToken.Encode(loOutDictionary, SIGNING_KEY, JwtHashAlgorithm.HS256)

        Catch ex As Exception
            llError.Add(ex)
        End Try

        ' Errors collected in the Catch go to ThrowExceptionIfErrors before lcToken is returned.
        llError.ThrowExceptionIfErrors()
        Return lcToken
    End Function

    Public Shared Function ValidateTokeAccess(ByVal pcToken As String) As Boolean
        Dim llError As R_Common.R_Exception
        Dim loOutDictionary As New Dictionary(Of String, Object)
        Dim lnTotalExpired As Integer
        Dim ldNow As Date
        Dim ldEpoch As Date

        llError = New R_Common.R_Exception()
        Try
            ValidateTokeAccess = False
            ' Passing True makes the decode check the signature against SIGNING_KEY, and the Catch
            ' records any exception the decode throws.
            loOutDictionary = JWT.JsonWebToken.DecodeToObject(pcToken, SIGNING_KEY, True)

            ldNow = Date.UtcNow
            ldEpoch = New Date(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
            lnTotalExpired = Math.Round((ldNow - ldEpoch).TotalMinutes)

            ' The expired check uses a strict less-than against the current minute count, so a
            ' token still passes during the minute its expiry names.
            If CInt(loOutDictionary(R_AuthenticationData.KEYWORD_EXPIRED)) < lnTotalExpired Then
                llError.Add("01", "Token Expired")
                Exit Try
            End If

            If loOutDictionary(R_AuthenticationData.KEYWORD_TYPE).ToString().Equals(TOKEN_TYPE_INTERNAL, StringComparison.InvariantCultureIgnoreCase) Then
                ValidateTokeAccess = True
                Exit Try
            End If

            ValidateTokeAccess = True

        Catch ex As Exception
            llError.Add(ex)
        End Try

        llError.ThrowExceptionIfErrors()
    End Function

End Class

Public Structure R_ConnectionAttribute
    Public ConnectionString As String
    Public Provider As String
End Structure

''' <summary>
''' Each operation declares R_ServiceExceptions as its fault contract, so WCF can send that type to
''' clients as a typed fault.
''' </summary>
<ServiceContract()>
Public Interface R_IServicebase(Of E As R_DTOBase)
    <OperationContract>
    <FaultContract(GetType(R_Common.R_ServiceExceptions))>
    Function Svc_R_GetRecord(ByVal poEntity As E) As E

    <OperationContract>
    <FaultContract(GetType(R_Common.R_ServiceExceptions))>
    Function Svc_R_Save(ByVal poEntity As E, ByVal poCRUDMode As R_Common.eCRUDMode) As E

    <OperationContract>
    <FaultContract(GetType(R_Common.R_ServiceExceptions))>
    Sub Svc_R_Delete(ByVal poEntity As E)


End Interface

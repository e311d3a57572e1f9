''' <summary>
''' Checks that R_TokenHelper issues signed tokens that ValidateTokeAccess accepts. It also checks
''' that a token with an altered payload or a past expiry is rejected with an R_Exception.
''' </summary>
Public Class TokenTests
    <Fact>
    Public Sub IssuedTokenValidates()
        Dim lcToken = R_TokenHelper.GenerateTokenAccess(New R_AuthenticationData With {.TokenType = R_TokenHelper.TOKEN_TYPE_INTERNAL, .UserID = "U01", .ExpiredDays = 1})
        Assert.True(R_TokenHelper.ValidateTokeAccess(lcToken))
        ' Signed with the configured key, so services sharing that setting accept it.
        Assert.Equal("U01", JWT.JsonWebToken.DecodeToObject(lcToken, Configuration.ConfigurationManager.AppSettings("R_TOKEN_SIGNING_KEY"), True)("USERID"))
    End Sub

    <Fact>
    Public Sub TamperedAndExpiredTokensAreRefused()
        Dim lcToken = R_TokenHelper.GenerateTokenAccess(New R_AuthenticationData With {.TokenType = "3PARTY", .UserID = "U01", .ExpiredDays = 1})
        Dim laParts = lcToken.Split("."c)
        ' Overwrites the payload's last two characters with "AA" while keeping the header and
        ' signature, so the signature no longer matches.
        Dim lcTampered = laParts(0) & "." & laParts(1).Substring(0, laParts(1).Length - 2) & "AA." & laParts(2)
        Assert.Throws(Of R_Exception)(Function() R_TokenHelper.ValidateTokeAccess(lcTampered))

        ' ExpiredDays -1 gives a token that is expired from the start, and the first error reads
        ' "Token Expired".
        Dim lcExpired = R_TokenHelper.GenerateTokenAccess(New R_AuthenticationData With {.TokenType = "3PARTY", .UserID = "U01", .ExpiredDays = -1})
        Dim loEx = Assert.Throws(Of R_Exception)(Function() R_TokenHelper.ValidateTokeAccess(lcExpired))
        Assert.Equal("Token Expired", loEx.ErrorList(0).ErrorMessage)
    End Sub
End Class

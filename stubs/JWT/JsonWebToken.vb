' Adapter: the served JWT package no longer has the static JsonWebToken API that R_BackEnd calls;
' these members hand on to its encoder and decoder.
Imports JWT.Algorithms
Imports JWT.Serializers

Public Enum JwtHashAlgorithm
    HS256
End Enum

Public NotInheritable Class JsonWebToken
    Private Shared ReadOnly _Serializer As New JsonNetSerializer()
    Private Shared ReadOnly _UrlEncoder As New JwtBase64UrlEncoder()

    Private Sub New()
    End Sub

    Public Shared Function Encode(ByVal poPayload As Object, ByVal pcKey As String, ByVal peAlgorithm As JwtHashAlgorithm) As String
        Return New JwtEncoder(New HMACSHA256Algorithm(), _Serializer, _UrlEncoder).Encode(poPayload, pcKey)
    End Function

    ''' <summary>
    ''' With plVerify the signature is checked against pcKey; a bad one throws.
    ''' </summary>
    Public Shared Function DecodeToObject(ByVal pcToken As String, ByVal pcKey As String, ByVal plVerify As Boolean) As Dictionary(Of String, Object)
        Dim loDecoder As New JwtDecoder(_Serializer, New JwtValidator(_Serializer, New UtcDateTimeProvider()), _UrlEncoder, New HMACSHAAlgorithmFactory())
        Return loDecoder.DecodeToObject(Of Dictionary(Of String, Object))(pcToken, pcKey, plVerify)
    End Function
End Class

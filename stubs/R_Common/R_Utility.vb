' Stand-in for the maker's common library R_Common, which can't be had: only the members that
' R_BackEnd calls, each doing its real work.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Security.Cryptography
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Description

Public Class R_Utility

#Region "Encryption"
    ''' <summary>
    ''' Decrypts a connection password written as hexadecimal text (which holds no "=").
    ''' </summary>
    Public Shared Function Decrypt(ByVal pcText As String, ByVal pcKey As String) As String
        If pcText.Length Mod 2 <> 0 Then
            Throw New FormatException("Encrypted text must be hexadecimal")
        End If
        Dim laData(pcText.Length \ 2 - 1) As Byte
        For lnIndex = 0 To laData.Length - 1
            laData(lnIndex) = Convert.ToByte(pcText.Substring(lnIndex * 2, 2), 16)
        Next
        Return _Decrypt(laData, pcKey)
    End Function

    Public Shared Function EncryptPbkdf2(ByVal pcText As String, ByVal pcKey As String) As String
        Dim laSalt(15) As Byte
        Using loRandom = RandomNumberGenerator.Create()
            loRandom.GetBytes(laSalt)
        End Using
        Using loAes = _CreateAes(pcKey, laSalt), loResult As New MemoryStream
            loResult.Write(laSalt, 0, laSalt.Length)
            Using loCrypto As New CryptoStream(loResult, loAes.CreateEncryptor(), CryptoStreamMode.Write)
                Dim laText = Text.Encoding.UTF8.GetBytes(pcText)
                loCrypto.Write(laText, 0, laText.Length)
            End Using
            Return Convert.ToBase64String(loResult.ToArray())
        End Using
    End Function

    Public Shared Function DecryptPbkdf2(ByVal pcText As String, ByVal pcKey As String) As String
        Return _Decrypt(Convert.FromBase64String(pcText), pcKey)
    End Function

    ''' <summary>
    ''' The data is a 16-byte salt followed by AES-CBC cipher text; key and IV come from PBKDF2
    ''' over the key text and that salt. A wrong key or damaged data throws.
    ''' </summary>
    Private Shared Function _Decrypt(ByVal paData As Byte(), ByVal pcKey As String) As String
        If paData.Length < 32 Then
            Throw New CryptographicException("Encrypted data is too short")
        End If
        Using loAes = _CreateAes(pcKey, paData.Take(16).ToArray()), loDecryptor = loAes.CreateDecryptor()
            Return Text.Encoding.UTF8.GetString(loDecryptor.TransformFinalBlock(paData, 16, paData.Length - 16))
        End Using
    End Function

    Private Shared Function _CreateAes(ByVal pcKey As String, ByVal paSalt As Byte()) As Aes
        Dim loAes = Aes.Create()
        Using loDerive As New Rfc2898DeriveBytes(pcKey, paSalt, 10000)
            loAes.Key = loDerive.GetBytes(32)
            loAes.IV = loDerive.GetBytes(16)
        End Using
        Return loAes
    End Function
#End Region

#Region "Resources"
    ''' <summary>
    ''' Reads a message from the resource "(namespace of poType).(pcClassType)" in poType's assembly.
    ''' </summary>
    Public Shared Function R_GetMessage(ByVal poType As Type, ByVal pcKey As String, ByVal poCulture As CultureInfo, ByVal pcClassType As String) As String
        Return New ResourceManager(poType.Namespace & "." & pcClassType, poType.Assembly).GetString(pcKey, poCulture)
    End Function

    ''' <summary>
    ''' Reads a message from the resource of that name in whichever loaded assembly holds it; "" when
    ''' none does.
    ''' </summary>
    Public Shared Function R_GetMessage(ByVal pcResourceName As String, ByVal pcKey As String, ByVal poCulture As CultureInfo, ByVal pcClassType As String) As String
        Dim lcFile As String = pcResourceName & ".resources"
        For Each loAssembly In AppDomain.CurrentDomain.GetAssemblies().Where(Function(x) Not x.IsDynamic)
            For Each lcName In loAssembly.GetManifestResourceNames()
                If lcName.Equals(lcFile, StringComparison.OrdinalIgnoreCase) OrElse lcName.EndsWith("." & lcFile, StringComparison.OrdinalIgnoreCase) Then
                    Return If(New ResourceManager(lcName.Substring(0, lcName.Length - ".resources".Length), loAssembly).GetString(pcKey, poCulture), "")
                End If
            Next
        Next
        Return ""
    End Function
#End Region

#Region "Service behaviors"
    ''' <summary>
    ''' The behaviors configured under that name in system.serviceModel/behaviors/serviceBehaviors.
    ''' </summary>
    Public Shared Function _GetServiceBehavior(ByVal pcName As String) As List(Of IServiceBehavior)
        Return _CreateBehaviors(Of IServiceBehavior)(_GetBehaviorsSection().ServiceBehaviors, pcName)
    End Function

    ''' <summary>
    ''' The behaviors configured under that name in system.serviceModel/behaviors/endpointBehaviors.
    ''' </summary>
    Public Shared Function _GetEndPointBehavior(ByVal pcName As String) As List(Of IEndpointBehavior)
        Return _CreateBehaviors(Of IEndpointBehavior)(_GetBehaviorsSection().EndpointBehaviors, pcName)
    End Function

    Private Shared Function _GetBehaviorsSection() As BehaviorsSection
        Return CType(ConfigurationManager.GetSection("system.serviceModel/behaviors"), BehaviorsSection)
    End Function

    Private Shared Function _CreateBehaviors(Of T)(ByVal poCollection As ConfigurationElementCollection, ByVal pcName As String) As List(Of T)
        Dim loResult As New List(Of T)
        ' Each configured element creates its behavior through BehaviorExtensionElement's
        ' protected CreateBehavior, as WCF does when it applies the configuration itself.
        Dim loCreate As MethodInfo = GetType(BehaviorExtensionElement).GetMethod("CreateBehavior", BindingFlags.Instance Or BindingFlags.NonPublic)
        For Each loBehaviors As ConfigurationElement In poCollection
            If CStr(loBehaviors.ElementInformation.Properties("name").Value) = pcName Then
                For Each loElement As BehaviorExtensionElement In CType(loBehaviors, IEnumerable)
                    loResult.Add(CType(loCreate.Invoke(loElement, Nothing), T))
                Next
            End If
        Next
        Return loResult
    End Function
#End Region

End Class

''' <summary>
''' Holds one activation record: company, server UID, encrypted activation code, start and expiry
''' dates, grace and warning days, and user.
''' </summary>
Public Class R_ActivationDTO
    Public Property CCOMPANY_ID As String
    Public Property CSERVER_UID As String
    Public Property CACTIVATION_CODE As String
    Public Property CSTART_DATE As String
    Public Property CEXPIRED_DATE As String
    Public Property NGRACE_DAYS As Integer
    Public Property NWARNING_DAYS As Integer
    Public Property CBY As String
End Class

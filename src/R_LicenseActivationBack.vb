' Validates a company's license and activation for an application. It reads encrypted codes from
' GST_LICENSE and GST_ACTIVATION, decrypts them with keys built from each row's server UID, and
' checks the pipe-separated fields against the caller's application ID, the company name and the
' SQL server's current date. Both checks fill in the caller's company ID from SAM_COMPANIES when
' it is empty. They report through an R_LicenseActivationResult, whose IsSuccess flag and
' Exception text carry the outcome. fCheckActivation also writes the encrypted current date back
' as the last login date, so calling it can change the table.
Imports System.Data.SqlClient
Imports R_Common

''' <summary>
''' Result type for both the GST_LICENSE row and the SAM_COMPANIES lookups, so only the columns a
''' given query selects are expected to be filled.
''' </summary>
Public Class LicenseDTO 'LicenseDTO
    Public Property CCOMPANY_ID As String
    Public Property CCOMPANY_NAME As String
    Public Property CSERVER_UID As String
    Public Property CLICENSE_CODE As String
    Public Property CLICENSE_MODE As String
    Public Property NLICENSEE As Integer
    Public Property CBY As String
End Class

''' <summary>
''' Result type for the GST_ACTIVATION row read by fCheckActivation; CACTIVATION_CODE and
''' CSERVER_UID are the fields that method uses.
''' </summary>
Public Class ActivationDTO 'ActivationDTO
    Public Property CCOMPANY_ID As String
    Public Property CSERVER_UID As String
    Public Property CACTIVATION_CODE As String
    Public Property CSTART_DATE As String
    Public Property CEXPIRED_DATE As String
    Public Property NGRACE_DAYS As Integer
    Public Property NWARNING_DAYS As Integer
    Public Property CBY As String
End Class

''' <summary>
''' Server-side license and activation checks; each method builds its own R_Db and R_Exception, so
''' calls share no state.
''' </summary>
Public Class R_LicenseActivationBack
    ''' <summary>
    ''' Passes only if a GST_LICENSE row exists, its decrypted code has exactly six fields, field 2
    ''' equals the caller's application ID, and field 1 matches the company name when the company
    ''' row is found.
    ''' </summary>
    Public Function fCheckLicense(poParameter As R_Common.R_LicenseActivationDTO) As R_Common.R_LicenseActivationResult
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim loResult As LicenseDTO
        Dim llRtn As New R_Common.R_LicenseActivationResult
        Dim lcCCOMPANY_ID As String
        Dim lcCAPPLICATION_ID As String
        Dim lcCAPPLICATION_NAME As String
        Dim llNLICENSEE As Integer
        Dim lcCLICENSE_MODE As String
        Dim lcArrConvert() As String
        Dim lcLicenseConvert As String
        Dim lnNumber As Integer
        Dim loResultItem As LicenseDTO
        Dim lcALRATEC_LICNSOU As String

        ' IsSuccess starts True, so any path that leaves the block without setting it to False
        ' counts as a pass; Exit Try skips straight to the error check and return.
        Try

            llRtn.IsSuccess = True
            With poParameter

                ' An empty company ID is replaced on the caller's own DTO, so later queries and
                ' messages use the first company that TOP 1 returns.
                If .CCOMPANY_ID = "" Then
                    loResultItem = New LicenseDTO

                    lcQuery = "SELECT TOP 1 CCOMPANY_ID "
                    lcQuery += "FROM "
                    lcQuery += "SAM_COMPANIES (NOLOCK) "

                    loResultItem = loDb.SqlExecObjectQuery(Of LicenseDTO)(lcQuery, True).FirstOrDefault()

                    .CCOMPANY_ID = loResultItem.CCOMPANY_ID

                End If


                lcQuery = "SELECT * "
                lcQuery += "FROM "
                lcQuery += "GST_LICENSE (NOLOCK) "
                lcQuery += "WHERE CCOMPANY_ID = '{0}' "

                ' Doubling single quotes keeps a quote in the company ID from ending the SQL
                ' string literal.
                lcQuery = String.Format(lcQuery, Replace(CStr(.CCOMPANY_ID), "'", "''"))

                loResult = loDb.SqlExecObjectQuery(Of LicenseDTO)(lcQuery, True).FirstOrDefault()

                ' No license row for the company is a normal failure with a message, not an
                ' exception.
                If loResult Is Nothing Then
                    llRtn.IsSuccess = False
                    llRtn.Exception = "Please maintain license for company " + poParameter.CCOMPANY_ID
                    Exit Try
                End If

                ' The decryption key is the row's own server UID plus a fixed suffix, so a code
                ' only decrypts with the server UID it was stored with.
                lcLicenseConvert = R_Utility.DecryptPbkdf2(loResult.CLICENSE_CODE, loResult.CSERVER_UID + "<LICENSE_KEY_SUFFIX>")
                lcArrConvert = lcLicenseConvert.Split("|")

                If lcArrConvert IsNot Nothing Then
                    ' The layout must be exactly six pipe-separated fields; for example,
                    ' "A|B|C|D|5|E" splits into 6 and passes, while a missing field gives 5 and
                    ' fails.
                    If lcArrConvert.Count <> 6 Then
                        llRtn.IsSuccess = False
                        llRtn.Exception = "NC - Invalid License code"
                        Exit Try
                    End If
                Else
                    llRtn.IsSuccess = False
                    llRtn.Exception = "NC - Invalid License code"
                    Exit Try
                End If

                lcCCOMPANY_ID = ""
                lcCAPPLICATION_NAME = ""
                lcCAPPLICATION_ID = ""
                lcALRATEC_LICNSOU = ""
                llNLICENSEE = 0
                lcCLICENSE_MODE = ""

                lnNumber = 0

                ' Fields map by position: 0 company ID, 1 company name, 2 application ID, 3 stored
                ' as-is, 4 licensee count, 5 license mode.
                For Each item As String In lcArrConvert
                    Select Case lnNumber
                        Case 0
                            lcCCOMPANY_ID = item
                        Case 1
                            lcCAPPLICATION_NAME = item
                        Case 2
                            lcCAPPLICATION_ID = item
                        Case 3
                            lcALRATEC_LICNSOU = item
                        Case 4
                            ' A non-numeric field 4 makes CInt throw, which lands in the Catch
                            ' below instead of returning a failed result.
                            llNLICENSEE = CInt(item)
                        Case 5
                            lcCLICENSE_MODE = item
                    End Select
                    lnNumber += 1
                Next

                ' Exact, case-sensitive comparison with the caller's application ID.
                If lcCAPPLICATION_ID <> poParameter.CAPPLICATION_ID Then
                    llRtn.IsSuccess = False
                    llRtn.Exception = "AID - Invalid License Code"
                    Exit Try
                End If

                loResultItem = New LicenseDTO

                lcQuery = "SELECT CCOMPANY_ID, CCOMPANY_NAME "
                lcQuery += "FROM "
                lcQuery += "SAM_COMPANIES (NOLOCK) "
                lcQuery += "WHERE CCOMPANY_ID = '{0}' "

                lcQuery = String.Format(lcQuery, Replace(CStr(.CCOMPANY_ID), "'", "''"))

                loResultItem = loDb.SqlExecObjectQuery(Of LicenseDTO)(lcQuery, True).FirstOrDefault

                ' If the company row is missing, the name check is skipped and the license still
                ' passes.
                If loResultItem IsNot Nothing Then
                    ' The comparison ignores case and surrounding spaces, so " Acme " matches
                    ' "ACME".
                    If loResultItem.CCOMPANY_NAME.ToString().Trim().ToUpper() <> lcCAPPLICATION_NAME.ToString.Trim.ToUpper Then
                        llRtn.IsSuccess = False
                        llRtn.Exception = "CCNm - Invalid License Code"
                        Exit Try
                    End If
                End If

            End With

        Catch ex As Exception
            ' Exceptions are collected rather than rethrown here, so ThrowExceptionIfErrors below
            ' is the single point where they surface.
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return llRtn
    End Function

    ''' <summary>
    ''' Decrypts the seven-field activation code, checks the application ID, compares the server's
    ''' date against the code's start date, stored last login and expiry, records today as the last
    ''' login, and returns a warning, grace or blocked result.
    ''' </summary>
    Public Function fCheckActivation(poParameter As R_Common.R_LicenseActivationDTO) As R_Common.R_LicenseActivationResult
        Dim lcQuery As String
        Dim loDb As New R_Db()
        Dim loEx As New R_Exception
        Dim loResult As ActivationDTO
        Dim llRtn As New R_Common.R_LicenseActivationResult
        Dim lcCCOMPANY_ID As String
        Dim lcCAPPLICATION_ID As String
        Dim lcCAPPLICATION_NAME As String
        Dim lnNGRACE_DAYS As Integer
        Dim lnNWARNING_DAYS As Integer
        Dim lcArrConvert() As String
        Dim lcLicenseConvert As String
        Dim lnCounter As Integer
        Dim lcCSTART_DATE As String
        Dim lcCEXPIRED_DATE As String
        Dim lcSTART_DATE As Date
        Dim lcEXPIRED_DATE As Date
        Dim lcLAST_LOGIN_DATE As String
        Dim lcCLAST_LOGIN_DATE As String
        Dim loLastLoginDT As DataTable
        Dim loGetDT As DataTable
        Dim lcCurrentDate As String
        Dim lcLAST_LOGIN_DATE1 As Date
        Dim lcCLAST_LOGIN_DATE1 As Date

        Try

            llRtn.IsSuccess = True
            With poParameter

                ' Same fallback as in fCheckLicense: the first company returned replaces an empty
                ' ID on the caller's DTO.
                If .CCOMPANY_ID = "" Then
                    Dim loResultItem As New LicenseDTO

                    lcQuery = "SELECT TOP 1 CCOMPANY_ID "
                    lcQuery += "FROM "
                    lcQuery += "SAM_COMPANIES (NOLOCK) "

                    loResultItem = loDb.SqlExecObjectQuery(Of LicenseDTO)(lcQuery, True).FirstOrDefault()

                    .CCOMPANY_ID = loResultItem.CCOMPANY_ID

                End If

                lcQuery = "SELECT * "
                lcQuery += "FROM "
                lcQuery += "GST_ACTIVATION (NOLOCK) "
                lcQuery += "WHERE CCOMPANY_ID = '{0}' "

                lcQuery = String.Format(lcQuery, Replace(CStr(.CCOMPANY_ID), "'", "''"))

                loResult = loDb.SqlExecObjectQuery(Of ActivationDTO)(lcQuery).FirstOrDefault()

                If loResult Is Nothing Then
                    llRtn.IsSuccess = False
                    llRtn.Exception = "Please maintain activation for company " + poParameter.CCOMPANY_ID
                    Exit Try
                End If

                lcCCOMPANY_ID = ""
                lcCAPPLICATION_NAME = ""
                lcCAPPLICATION_ID = ""
                lcCSTART_DATE = ""
                lcCEXPIRED_DATE = ""
                lnNGRACE_DAYS = 0
                lnNWARNING_DAYS = 0
                lcCLAST_LOGIN_DATE = ""
                lnCounter = 0

                'decrypt activation code
                lcLicenseConvert = R_Utility.DecryptPbkdf2(loResult.CACTIVATION_CODE, loResult.CSERVER_UID + "<ACTIVATION_KEY_SUFFIX>")
                ' Uses a different key suffix from the license code, so a license code cannot be
                ' decrypted as an activation code.
                lcArrConvert = lcLicenseConvert.Split("|")

                If lcArrConvert IsNot Nothing Then
                    If lcArrConvert.Count <> 7 Then
                        llRtn.IsSuccess = False
                        llRtn.Exception = "NC - Invalid activation code"
                        Exit Try
                    End If
                Else
                    llRtn.IsSuccess = False
                    llRtn.Exception = "NC - Invalid activation code"
                    Exit Try
                End If

                ' Fields map by position: 0 company, 1 application ID, 2 start date, 3 expiry
                ' date, 4 grace days, 5 warning days, 6 a date string.
                For Each item As String In lcArrConvert
                    Select Case lnCounter
                        Case 0
                            lcCCOMPANY_ID = item
                        Case 1
                            lcCAPPLICATION_ID = item
                        Case 2
                            lcCSTART_DATE = item
                        Case 3
                            lcCEXPIRED_DATE = item
                        Case 4
                            lnNGRACE_DAYS = CInt(item)
                        Case 5
                            ' The warning count is stored negated so that DateAdd below moves back
                            ' from expiry; a field of 30 becomes -30.
                            lnNWARNING_DAYS = CInt("-" + item)
                        Case 6
                            lcCLAST_LOGIN_DATE = item
                    End Select
                    lnCounter = lnCounter + 1
                Next

                If lcCAPPLICATION_ID <> poParameter.CAPPLICATION_ID Then
                    llRtn.IsSuccess = False
                    llRtn.Exception = "AID - Invalid Activation Code"
                    Exit Try
                End If

                ''check activation
                lcQuery = "SELECT CLAST_LOGIN_DATE "
                lcQuery += "FROM "
                lcQuery += "GST_ACTIVATION (NOLOCK) "
                lcQuery += "WHERE CCOMPANY_ID = '{0}' "

                lcQuery = String.Format(lcQuery, Replace(CStr(.CCOMPANY_ID), "'", "''"))

                loLastLoginDT = New DataTable
                ' One row is expected, since the earlier query already found a GST_ACTIVATION row
                ' for this company.
                loLastLoginDT = loDb.SqlExecQuery(lcQuery, Nothing, True, 0)

                ' The stored last login date is encrypted separately with its own key suffix and
                ' decrypts to a yyyyMMdd string.
                lcLAST_LOGIN_DATE = R_Utility.DecryptPbkdf2(CStr(loLastLoginDT.Rows(0)(0)), loResult.CSERVER_UID + "<ACTIVATION_DATE_KEY_SUFFIX>")

                ' Style 112 formats the database server's date as yyyyMMdd, so "today" comes from
                ' the SQL server rather than the application host.
                lcQuery = "SELECT CONVERT(VARCHAR(8), GETDATE(), 112) "

                loGetDT = New DataTable
                loGetDT = loDb.SqlExecQuery(lcQuery, Nothing, True, 0)

                lcCurrentDate = CStr(loGetDT.Rows(0)(0))

                ' Despite its name, lcSTART_DATE holds today's server date; lcCLAST_LOGIN_DATE1
                ' holds the code's start date (field 2).
                lcSTART_DATE = Date.ParseExact(lcCurrentDate, "yyyyMMdd", Nothing)
                lcCLAST_LOGIN_DATE1 = Date.ParseExact(lcCSTART_DATE, "yyyyMMdd", Nothing)
                lcEXPIRED_DATE = Date.ParseExact(lcCEXPIRED_DATE, "yyyyMMdd", Nothing)
                lcLAST_LOGIN_DATE1 = Date.ParseExact(lcLAST_LOGIN_DATE, "yyyyMMdd", Nothing)

                ' Before the code's start date, nothing is checked or written and the result stays
                ' a success with no message.
                If lcSTART_DATE < lcCLAST_LOGIN_DATE1 Then

                Else
                    ' A stored last login later than today's server date fails, and the stored
                    ' date is left unchanged.
                    If lcLAST_LOGIN_DATE1 > lcSTART_DATE Then
                        llRtn.IsSuccess = False
                        llRtn.Exception = "CDGtLLD - Invalid operation"
                        Exit Try
                    End If

                    ' Today's date is stored before the expiry checks run, so it is recorded even
                    ' when the result below is "cannot use".
                    lcQuery = "UPDATE GST_ACTIVATION "
                    lcQuery += "SET "
                    lcQuery += "CLAST_LOGIN_DATE = '{0}', "
                    lcQuery += "CUPDATE_BY = 'SYSTEM', "
                    lcQuery += "DUPDATE_DATE = GETDATE(), "
                    lcQuery += "CCREATE_BY = 'SYSTEM', "
                    lcQuery += "DCREATE_DATE = GETDATE() "
                    lcQuery += "WHERE CCOMPANY_ID = '{1}' "

                    ' Argument {0} is the encrypted current date and {1} the quote-escaped company
                    ' ID.
                    lcQuery = String.Format(lcQuery, R_Utility.EncryptPbkdf2(lcCurrentDate, loResult.CSERVER_UID + "<ACTIVATION_DATE_KEY_SUFFIX>"), Replace(CStr(.CCOMPANY_ID), "'", "''"))

                    loDb.SqlExecNonQuery(lcQuery, Nothing, True, 0)

                    ' Warning window: with expiry on day E and warning 30, days E-30 through E-1
                    ' succeed with a countdown, for example "renewal in 10 days" on E-10.
                    If lcSTART_DATE < lcEXPIRED_DATE Then
                        If lcSTART_DATE >= DateAdd("d", lnNWARNING_DAYS, lcEXPIRED_DATE) Then
                            llRtn.IsSuccess = True
                            llRtn.Exception = "Your must do license's renewal in " + DateDiff("d", lcSTART_DATE, lcEXPIRED_DATE).ToString() + " days"
                            Exit Try
                        End If
                    End If

                    ' On the expiry day itself the condition E >= E-warning holds for any
                    ' non-negative warning count, so the last-day message is shown.
                    If lcSTART_DATE = lcEXPIRED_DATE Then
                        If lcSTART_DATE >= DateAdd("d", lnNWARNING_DAYS, lcEXPIRED_DATE) Then
                            llRtn.IsSuccess = True
                            llRtn.Exception = "This is the last day to renew your license"
                            Exit Try
                        End If
                    End If

                    ' Grace end = expiry + grace days; with a grace of 7 days after day E, days
                    ' E+1 to E+7 succeed with an end-date message and E+8 onward fail.
                    Dim llGRACE_DAYS As Date = DateAdd("d", lnNGRACE_DAYS, lcEXPIRED_DATE)
                    ' The grace end is printed as day, month and year numbers separated by spaces.
                    If lcSTART_DATE > lcEXPIRED_DATE AndAlso lcSTART_DATE <= llGRACE_DAYS Then
                        llRtn.IsSuccess = True
                        llRtn.Exception = "05 This application is unsupported and can be used until " + llGRACE_DAYS.Day.ToString() + " " + llGRACE_DAYS.Month.ToString() + " " + llGRACE_DAYS.Year.ToString()
                        Exit Try
                    End If

                    ' Past the grace end is the only expiry outcome that sets IsSuccess to False;
                    ' dates before the warning window fall through and pass with no message.
                    If lcSTART_DATE > llGRACE_DAYS Then
                        llRtn.IsSuccess = False
                        llRtn.Exception = "You cannot use this application"
                        Exit Try
                    End If
                End If

            End With

        Catch ex As Exception
            ' Parse failures from ParseExact or CInt, and database errors, end up here and are
            ' raised by ThrowExceptionIfErrors.
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return llRtn
    End Function
End Class

''' <summary>
''' Holds the same license columns as LicenseDTO, without the company name.
''' </summary>
Public Class R_LicenseDTO
    Public Property CCOMPANY_ID As String
    Public Property CSERVER_UID As String
    Public Property CLICENSE_CODE As String
    Public Property CLICENSE_MODE As String
    Public Property NLICENSEE As Integer
    Public Property CBY As String
End Class

''' <summary>
''' Exercises the license, record-locking, mail-merge and pivot-template back ends against a freshly
''' rebuilt database. The license tests start from one company, C1, with no license or activation
''' row: a missing row comes back as a failed result with a message, while codes that fail to
''' decrypt raise an R_Exception. A lock is keyed by company, program, table and key value, and only
''' its holder can release it. Mail-merge templates are listed per company and program with their
''' bytes fetched one at a time, and pivot templates are saved, listed per user, loaded and deleted.
''' </summary>
Public Class LicenseActivationTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every Fact here starts from this database with
    ''' C1 only.
    ''' </summary>
    Public Sub New()
        TestDb.Reset()
        TestDb.Exec("insert into SAM_COMPANIES(CCOMPANY_ID, CCOMPANY_NAME) values('C1', 'First')")
    End Sub

    <Fact>
    Public Sub LicenseIsRequiredForTheCompany()
        Dim loResult = New R_LicenseActivationBack().fCheckLicense(New R_LicenseActivationDTO With {.CCOMPANY_ID = "C1", .CAPPLICATION_ID = "APP"})
        Assert.False(loResult.IsSuccess)
        Assert.Equal("Please maintain license for company C1", loResult.Exception)
    End Sub

    <Fact>
    Public Sub ActivationIsRequiredForTheFirstCompanyWhenNoneIsGiven()
        ' An empty company id falls back to a company on its own; C1 is the only one, so the
        ' message names it.
        Dim loParameter As New R_LicenseActivationDTO With {.CCOMPANY_ID = "", .CAPPLICATION_ID = "APP"}
        Dim loResult = New R_LicenseActivationBack().fCheckActivation(loParameter)
        Assert.False(loResult.IsSuccess)
        Assert.Equal("Please maintain activation for company C1", loResult.Exception)
    End Sub

    <Fact>
    Public Sub CodesThatDoNotDecryptAreRefused()
        ' Both rows exist, so the check goes past the missing-row result; the activation code is
        ' not even Base64, and each check must throw rather than return IsSuccess False.
        TestDb.Exec("insert into GST_LICENSE(CCOMPANY_ID, CSERVER_UID, CLICENSE_CODE) values('C1', 'SRV', @p0)", "bm90IGEgbGljZW5jZSBjb2RlIGF0IGFsbA==")
        TestDb.Exec("insert into GST_ACTIVATION(CCOMPANY_ID, CSERVER_UID, CACTIVATION_CODE) values('C1', 'SRV', 'not base64')")
        Dim loParameter As New R_LicenseActivationDTO With {.CCOMPANY_ID = "C1", .CAPPLICATION_ID = "APP"}
        Assert.Throws(Of R_Exception)(Function() New R_LicenseActivationBack().fCheckLicense(loParameter))
        Assert.Throws(Of R_Exception)(Function() New R_LicenseActivationBack().fCheckActivation(loParameter))
    End Sub
End Class

Public Class LockingTests
    Private Shared Function _Par(ByVal pcUserId As String) As R_UnlockPar
        ' The key value holds a single quote, so quoting in the lock statements is exercised too.
        Return New R_UnlockPar With {.Company_Id = "C1", .User_Id = pcUserId, .Program_Id = "P1", .Table_Name = "ORDERS", .Key_Value = "O'1"}
    End Function

    <Fact>
    Public Sub RecordIsLockedByItsHolderUntilTheHolderUnlocksIt()
        TestDb.Reset()
        Assert.True(R_LockingBack.R_Lock(_Par("U1")).IsSuccess)
        ' Lower case plus a trailing space still counts as the holder: the second lock succeeds
        ' and no second row appears.
        Assert.True(R_LockingBack.R_Lock(_Par("u1 ")).IsSuccess)
        Assert.Equal(1, TestDb.Rows("select * from SAM_USER_LOCKING").Count)

        Dim loRefused = R_LockingBack.R_Lock(_Par("U2"))
        Assert.False(loRefused.IsSuccess)
        Assert.Equal("U1", loRefused.LockBy)
        ' The refusal text is the EBC006 message followed by the holder, company and program.
        Assert.Equal(R_ExternalException.R_GetMessageError("EBC006") & "U1 (Company C1 ProgId P1)", loRefused.Message)
        Assert.Equal("U1", R_LockingBack.R_GetLockBy(_Par("U2")).LockBy)

        ' Unlocking by another user reports success yet leaves U1's lock in place.
        Assert.True(R_LockingBack.R_Unlock(_Par("U2")).IsSuccess)
        Assert.Equal("U1", R_LockingBack.R_GetLockBy(_Par("U2")).LockBy)
        Assert.True(R_LockingBack.R_Unlock(_Par("U1")).IsSuccess)
        Assert.Equal("", R_LockingBack.R_GetLockBy(_Par("U1")).LockBy)
    End Sub
End Class

Public Class MailMergeTests
    <Fact>
    Public Sub TemplatesAreListedWithoutBytesAndLoadedOneByOne()
        TestDb.Reset()
        TestDb.Exec("insert into SAM_MAIL_MERGE_TEMPLATE values('C1', 'P1', 'T1', 'Letter', @p0)", New Byte() {1, 2, 3})
        TestDb.Exec("insert into SAM_MAIL_MERGE_TEMPLATE values('C1', 'P1', 'T2', 'Invoice', @p0)", New Byte() {4})
        TestDb.Exec("insert into SAM_MAIL_MERGE_TEMPLATE values('C1', 'P2', 'T3', 'Other', @p0)", New Byte() {5})
        Dim loBack As New R_MailMergeBack()

        Dim loList = loBack.R_LoadMailMergeTemplateList(New R_MailMergePar With {.CCOMPANY_ID = "C1", .CPROGRAM_ID = "P1"})
        ' T3 belongs to P2 and is left out; sorting here keeps the check independent of list
        ' order.
        Assert.Equal({"Invoice", "Letter"}, loList.Select(Function(x) x.CTEMPLATE_NAME).OrderBy(Function(x) x))
        Assert.All(loList, Sub(x) Assert.Null(x.OTEMPLATE_DATA))

        ' Spaces around the id are ignored, and an unknown id gives Nothing rather than an error.
        Assert.Equal(New Byte() {1, 2, 3}, loBack.R_LoadMailMergeDoc(New R_MailMergePar With {.CCOMPANY_ID = "C1", .CPROGRAM_ID = "P1", .CTEMPLATE_ID = " T1 "}))
        Assert.Null(loBack.R_LoadMailMergeDoc(New R_MailMergePar With {.CCOMPANY_ID = "C1", .CPROGRAM_ID = "P1", .CTEMPLATE_ID = "T9"}))
    End Sub
End Class

Public Class PivotTests
    Private Shared Function _Par(ByVal pcUserId As String, ByVal pcTemplateId As String, Optional ByVal plBroadcast As Boolean = False, Optional ByVal pcData As String = Nothing) As R_PivotPar
        Return New R_PivotPar With {.CCOMPANY_ID = "C1", .CUSER_ID = pcUserId, .CPROGRAM_ID = "P1", .CTEMPLATE_ID = pcTemplateId, .CBY = pcUserId,
                                    .LTEMPLATE_BROADCAST = plBroadcast, .OTEMPLATE_DATA = If(pcData Is Nothing, Nothing, Text.Encoding.UTF8.GetBytes(pcData))}
    End Function

    <Fact>
    Public Sub TemplatesAreSavedListedLoadedAndDeleted()
        TestDb.Reset()
        Dim loBack As New R_PivotBack()
        ' Saving with INITPIVOT under SYSTEM and an empty template id is later listed as SYSTEM
        ' DEFAULT and broadcast.
        loBack.R_SavePivotTemplate(_Par("SYSTEM", "", pcData:="system"), "INITPIVOT")
        loBack.R_SavePivotTemplate(_Par("U1", "OWN", True, "first"), "ADD")
        ' EDIT replaces OWN: its data becomes "second" and its broadcast flag False.
        loBack.R_SavePivotTemplate(_Par("U1", "OWN", False, "second"), "EDIT")
        loBack.R_SavePivotTemplate(_Par("U1", "OWN2"), "ADD")
        loBack.R_SavePivotTemplate(_Par("U2", "SHARED", True), "ADD")
        loBack.R_SavePivotTemplate(_Par("U2", "PRIVATE", False), "ADD")

        ' U1 sees the system default, both of U1's own templates and U2's broadcast one, but not
        ' U2's PRIVATE.
        Dim loList = loBack.R_LoadPivotTemplateList(_Par("U1", ""))
        Assert.Equal({"SYSTEM DEFAULT True", "U1 OWN False", "U1 OWN2 False", "U2 SHARED True"},
                     loList.Select(Function(x) x.CUSER_ID & " " & x.CTEMPLATE_ID & " " & x.LTEMPLATE_BROADCAST.ToString()).OrderBy(Function(x) x))

        Assert.Equal("second", Text.Encoding.UTF8.GetString(loBack.R_LoadPivotTemplate(_Par("U1", "OWN")).OTEMPLATE_DATA))
        Assert.Equal("system", Text.Encoding.UTF8.GetString(loBack.R_LoadPivotTemplate(_Par("SYSTEM", "")).OTEMPLATE_DATA))

        loBack.R_DeletePivotTemplate(_Par("U1", "OWN"))
        Assert.Null(loBack.R_LoadPivotTemplate(_Par("U1", "OWN")))
    End Sub
End Class

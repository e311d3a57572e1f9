Imports R_BackEnd.EmailEngine

Public Class EmailEngineTests
    ''' <summary>
    ''' Both files share company and user; only KEY_GUID keeps the attachment's chunks apart from
    ''' the embedded file's.
    ''' </summary>
    Private Shared Function _Key(ByVal pcGuid As String) As R_UploadAndProcessKey
        Return New R_UploadAndProcessKey With {.COMPANY_ID = "C1", .USER_ID = "U1", .KEY_GUID = pcGuid}
    End Function

    Private Shared Function _Command(ByVal pcCompanyId As String) As R_EmailEngineCommandPar
        Return New R_EmailEngineCommandPar With {
            .COMPANY_ID = pcCompanyId, .USER_ID = "U1", .PROGRAM_ID = "P1",
            .Message = New R_EmailEngineMessage With {.EMAIL_FROM = "a@example.com", .EMAIL_TO = "b@example.com", .EMAIL_SUBJECT = "Report", .EMAIL_BODY = "<p>Hi</p>", .FLAG_HTML = True},
            .Attachments = New List(Of R_EmailEngineFile) From {New R_EmailEngineFile With {.Key = _Key("ATT"), .FileId = "F1", .FileName = "report", .FileExtension = "txt"}},
            .Embeddeds = New List(Of R_EmailEngineFile) From {New R_EmailEngineFile With {.Key = _Key("EMB"), .FileId = "F2", .FileName = "logo", .FileExtension = "png"}}}
    End Function

    ''' <summary>
    ''' The attachment's second chunk is sent first, so the "Hello" checked later shows the chunks
    ''' are joined by SEQ_NO ("Hel" then "lo") and not by arrival; the embedded file has one chunk
    ''' under its own key.
    ''' </summary>
    Private Shared Sub _LoadChunks(ByVal poBack As R_EmailEngineBack)
        poBack.Svc_R_EmailEngineLoadData(New R_EmailEngineDataPar With {.Key = _Key("ATT"), .SEQ_NO = 2, .DATA = Text.Encoding.UTF8.GetBytes("lo")})
        poBack.Svc_R_EmailEngineLoadData(New R_EmailEngineDataPar With {.Key = _Key("ATT"), .SEQ_NO = 1, .DATA = Text.Encoding.UTF8.GetBytes("Hel")})
        poBack.Svc_R_EmailEngineLoadData(New R_EmailEngineDataPar With {.Key = _Key("EMB"), .SEQ_NO = 1, .DATA = Text.Encoding.UTF8.GetBytes("img")})
    End Sub

    <Fact>
    Public Sub MessageIsQueuedWithFilesBuiltFromTheChunks()
        TestDb.Reset()
        ' The company row supplies the SMTP id that the outbox row is expected to carry.
        TestDb.Exec("insert into SAM_COMPANIES(CCOMPANY_ID, CSMTP_ID) values('C1', 'SMTP1')")
        Dim loBack As New R_EmailEngineBack()
        _LoadChunks(loBack)

        ' The returned id is the CEMAIL_ID of the single outbox row.
        Dim lcEmailId = loBack.Svc_R_EmailEngineProcessData(_Command("C1"))

        Dim loOutbox = TestDb.Rows("select * from GST_EMAIL_OUTBOX").Cast(Of DataRow).Single()
        Assert.Equal(lcEmailId, loOutbox("CEMAIL_ID"))
        Assert.Equal("SMTP1", loOutbox("CSMTP_ID"))
        Assert.Equal("b@example.com", loOutbox("CEMAIL_TO"))
        Assert.Equal("Hello", Text.Encoding.UTF8.GetString(TestDb.Rows("select OFILE from GST_EMAIL_ATTACHMENT where CFILE_NAME = 'report'")(0)(0)))
        Assert.Equal("img", Text.Encoding.UTF8.GetString(TestDb.Rows("select OFILE from GST_EMAIL_EMBEDDED where CFILE_ID = 'F2'")(0)(0)))
        ' Every uploaded chunk is gone once the message is queued.
        Assert.Equal(0, TestDb.Rows("select * from GST_SPLIT_UPLOAD").Count)
    End Sub

    <Fact>
    Public Sub UnknownCompanyIsRefusedAndItsChunksRemoved()
        ' No company row exists, so C9 is refused with EBC009; nothing is queued, yet the chunks
        ' are still removed.
        TestDb.Reset()
        Dim loBack As New R_EmailEngineBack()
        _LoadChunks(loBack)

        Dim loEx = Assert.Throws(Of R_Exception)(Function() loBack.Svc_R_EmailEngineProcessData(_Command("C9")))
        Assert.Equal("EBC009", loEx.ErrorList.Single().ErrorId)
        Assert.Equal(0, TestDb.Rows("select * from GST_EMAIL_OUTBOX").Count)
        Assert.Equal(0, TestDb.Rows("select * from GST_SPLIT_UPLOAD").Count)
    End Sub
End Class

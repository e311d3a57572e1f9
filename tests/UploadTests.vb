Imports System.IO

''' <summary>
''' The handler R_ProcessAndUploadBack loads from R_BackEndTests.dll; it leaves what it was given
''' in the AppDomain's data, which every load of this assembly shares.
''' </summary>
Public Class UploadHandler
    Implements R_IAttachFile, R_IBatchProcess, R_IProcessFile

    ''' <summary>
    ''' Each handler overwrites the same UploadHandler slot with its type word, the name it was
    ''' given and the joined content.
    ''' </summary>
    Public Sub R_AttachFile(poAttachFilePar As R_AttachFilePar) Implements R_IAttachFile.R_AttachFile
        AppDomain.CurrentDomain.SetData("UploadHandler", "attach " & poAttachFilePar.File.FileName & " " & Text.Encoding.UTF8.GetString(poAttachFilePar.BigObject))
    End Sub

    Public Sub R_BatchProcess(poBatchProcessPar As R_BatchProcessPar) Implements R_IBatchProcess.R_BatchProcess
        AppDomain.CurrentDomain.SetData("UploadHandler", "batch " & poBatchProcessPar.UserParameters("RUN").ToString() & " " & Text.Encoding.UTF8.GetString(poBatchProcessPar.BigObject))
    End Sub

    Public Sub R_ProcessFile(poProcessFilePar As R_ProcessFilePar) Implements R_IProcessFile.R_ProcessFile
        ' This handler gets a path rather than bytes, so it reads the file it was pointed to.
        AppDomain.CurrentDomain.SetData("UploadHandler", "file " & Path.GetFileName(poProcessFilePar.FilePath) & " " & File.ReadAllText(poProcessFilePar.FilePath))
    End Sub
End Class

Public Class UploadTests
    Public Sub New()
        TestDb.Reset()
        ' Creates sqltemp under the working directory; CreateDirectory leaves an existing folder
        ' as it is.
        Directory.CreateDirectory("sqltemp")
    End Sub

    Private Shared Function _Key(ByVal pcGuid As String) As R_UploadAndProcessKey
        Return New R_UploadAndProcessKey With {.COMPANY_ID = "C1", .USER_ID = "U1", .KEY_GUID = pcGuid}
    End Function

    Private Shared Sub _Upload(ByVal pcGuid As String)
        ' Chunk 2 goes first; processing joins by SEQ_NO, giving "a,1;" + "b,2" = "a,1;b,2".
        R_ProcessAndUploadBack.R_UploadData(New R_UploadData With {.Key = _Key(pcGuid), .SEQ_NO = 2, .DATA = Text.Encoding.UTF8.GetBytes("b,2")})
        R_ProcessAndUploadBack.R_UploadData(New R_UploadData With {.Key = _Key(pcGuid), .SEQ_NO = 1, .DATA = Text.Encoding.UTF8.GetBytes("a,1;")})
    End Sub

    Private Shared Function _Process(ByVal peType As eUploadType, ByVal pcGuid As String, Optional ByVal pcClassName As String = "R_BackEndTests.UploadHandler") As String
        ' Clearing the slot first keeps a result left by an earlier call from passing for this
        ' one; the return is Nothing if no handler ran.
        AppDomain.CurrentDomain.SetData("UploadHandler", Nothing)
        R_ProcessAndUploadBack.R_ProcessData(New R_UploadCommand With {.UploadType = peType, .Key = _Key(pcGuid), .ClassName = pcClassName,
                                                                      .File = New R_UploadFile With {.FileName = "data", .FileExtension = "csv"},
                                                                      .UserParameters = New Dictionary(Of String, Object) From {{"RUN", 7}}})
        Return CStr(AppDomain.CurrentDomain.GetData("UploadHandler"))
    End Function

    <Fact>
    Public Sub EachUploadTypeReachesItsHandlerAndThePiecesAreRemoved()
        ' For AttachFile the chunks are stored under G1_1 while the command names G1; the other
        ' two types use the same guid for both.
        _Upload("G1_1")
        Assert.Equal("attach data a,1;b,2", _Process(eUploadType.AttachFile, "G1"))
        _Upload("G2")
        Assert.Equal("batch 7 a,1;b,2", _Process(eUploadType.BatchProcess, "G2"))
        _Upload("G3")
        ' The file name is user id, underscore, guid and extension: U1_G3.csv.
        Assert.Equal("file U1_G3.csv a,1;b,2", _Process(eUploadType.ProcessFile, "G3"))
        Assert.Equal(0, TestDb.Rows("select * from GST_SPLIT_UPLOAD").Count)
    End Sub

    <Fact>
    Public Sub PiecesAreDeletedByKey()
        _Upload("G1")
        _Upload("G2")
        ' Only G1's two rows go, and G2's two remain.
        R_ProcessAndUploadBack.R_DeleteUpload(New R_UploadData With {.Key = _Key("G1")})
        Assert.Equal(2, TestDb.Rows("select * from GST_SPLIT_UPLOAD where CKEY_GUID = 'G2'").Count)
        Assert.Equal(2, TestDb.Rows("select * from GST_SPLIT_UPLOAD").Count)
    End Sub

    <Fact>
    Public Sub ProcessFileStaysInsideTheTempFolderAndNeedsIt()
        _Upload("G3")
        ' The guid ends up in the file path, so "x/../../G3" would leave the temp folder and is
        ' refused.
        Dim loEx = Assert.Throws(Of R_Exception)(Function() _Process(eUploadType.ProcessFile, "x/../../G3"))
        Assert.Contains("outside R_SQL_TEMP_DIR", loEx.ErrorList.Single().ErrorMessage)

        ' Without the setting: the same call in a domain whose config lacks R_SQL_TEMP_DIR.
        Dim lcConfig As String = Path.GetFullPath("NoTempDir.config")
        ' Copies this domain's config with the setting's key renamed, so R_SQL_TEMP_DIR is no
        ' longer found.
        File.WriteAllText(lcConfig, File.ReadAllText(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile).Replace("R_SQL_TEMP_DIR", "NO_SETTING"))
        ' The same base directory lets the test assemblies load, but with the altered config.
        Dim loDomain = AppDomain.CreateDomain("NoTempDir", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = lcConfig})
        Try
            ' DoCallBack runs the shared method inside the new domain; its error id comes back
            ' through that domain's data and is expected to be "01".
            loDomain.DoCallBack(AddressOf _ProcessFileWithoutTempDir)
            Assert.Equal("01", loDomain.GetData("ErrorId"))
        Finally
            AppDomain.Unload(loDomain)
        End Try
    End Sub

    Private Shared Sub _ProcessFileWithoutTempDir()
        Try
            _Process(eUploadType.ProcessFile, "G3")
        Catch ex As R_Exception
            ' Stores the id where the calling domain reads it with GetData.
            AppDomain.CurrentDomain.SetData("ErrorId", ex.ErrorList.Single().ErrorId)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownHandlerClassIsRefused()
        _Upload("G2")
        ' A handler class name that cannot be found is refused with EBC006.
        Assert.Equal("EBC006", Assert.Throws(Of R_Exception)(Function() _Process(eUploadType.BatchProcess, "G2", "R_BackEndTests.NoSuchHandler")).ErrorList.Single().ErrorId)
    End Sub

    <Fact>
    Public Sub ErrorListIsCountedAndPaged()
        For lnSeq = 1 To 5
            TestDb.Exec("insert into GST_UPLOAD_ERROR_STATUS values('C1', 'U1', 'G1', @p0, @p1)", lnSeq, "error " & lnSeq)
        Next
        ' The key reads guid|start|count: start 0 returns one entry whose SeqNo is the total, 5
        ' here, while "G1|2|2" skips two rows and returns the next two, "error 3" and "error 4".
        Assert.Equal(5, R_ProcessAndUploadBack.R_GetErrorProcess(_Key("G1|0|2")).Single().SeqNo)
        Assert.Equal({"error 3", "error 4"}, R_ProcessAndUploadBack.R_GetErrorProcess(_Key("G1|2|2")).Select(Function(x) x.ErrorMessage))
    End Sub

    <Fact>
    Public Sub MonitorReadsTheStatusRowOrStepZero()
        ' Step 3, status "Saving" and finish flag 1, with the flag read back as lFinish True.
        TestDb.Exec("insert into GST_UPLOAD_PROCESS_STATUS values('C1', 'U1', 'G1', 3, 'Saving', 1)")
        Dim loStatus = R_ProcessAndUploadBack.R_MonitoringProcess(_Key("G1"))
        Assert.Equal(3, loStatus.IStep)
        Assert.Equal("Saving", loStatus.ProcessStatus)
        Assert.True(loStatus.lFinish)
        ' No status row for G2 gives step 0.
        Assert.Equal(0, R_ProcessAndUploadBack.R_MonitoringProcess(_Key("G2")).IStep)
    End Sub
End Class

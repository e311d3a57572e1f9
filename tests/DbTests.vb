''' <summary>
''' Checks R_Db and R_ExternalException against the database file that TestDb.Reset rebuilds.
''' Connection settings are read by name, and a name whose password is missing or unusable raises an
''' R_Exception with its own error id. Error ids turn into message text, with "N/A" for an unknown
''' id, and R_GetClassError places that text between strings the caller gives. Statements run
''' through R_Db return affected counts, tables or mapped objects. Stored-procedure errors are
''' written to a temporary table and read back on the same connection that wrote them.
''' </summary>
Public Class ConnectionSettingsTests
    <Fact>
    Public Sub NamedConnectionIsReadAndItsPasswordDecrypted()
        Dim loDb As New R_Db()
        ' The expected Data Source is the same file that TestDb.Reset deletes and rebuilds.
        Dim loAttribute = loDb.GetConnectionAttribute("")
        Assert.Equal("Data Source=R_BackEndTests.db;Password=standin", loAttribute.ConnectionString)
        Assert.Equal("R_SqlStandIn", loAttribute.Provider)
        Assert.Equal(30, loDb.GetCommandTimeoutDefault())
    End Sub

    <Fact>
    Public Sub MissingOrUndecryptablePasswordIsRefused()
        Dim loDb As New R_Db()
        ' EBC010's text, shown in ClassErrorIsFramedAndCarriesItsDetail, is about a missing
        ' Password keyword; the two cases are told apart by error id, not by message.
        Assert.Equal("EBC010", Assert.Throws(Of R_Exception)(Function() loDb.GetConnectionAttribute("NoPassword")).ErrorList(0).ErrorId)
        Assert.Equal("EBC011", Assert.Throws(Of R_Exception)(Function() loDb.GetConnectionAttribute("WrongPassword")).ErrorList(0).ErrorId)
    End Sub
End Class

Public Class MessageTests
    <Fact>
    Public Sub MessageComesFromMeldaFenOrIsNA()
        Assert.Equal("Company not found, no SMTP for the e-mail", R_ExternalException.R_GetMessageError("EBC009"))
        Assert.Equal("N/A", R_ExternalException.R_GetMessageError("EBC999"))
    End Sub

    <Fact>
    Public Sub ClassErrorIsFramedAndCarriesItsDetail()
        ' The first id gives the lower-cased ErrorId and the text placed between "Before" and
        ' "After" with single spaces; the second id becomes the one detail, here "N/A" since
        ' EBC999 has no text.
        Dim loError = R_ExternalException.R_GetClassError("EBC010", "EBC999", "Before", "After")
        Assert.Equal("ebc010", loError.ErrorId)
        Assert.Equal("Before Password keyword not found in the connection string After", loError.ErrorMessage)
        Assert.Equal("N/A", loError.ErrorDetails.Single().ErrorMessage)
    End Sub
End Class

Public Class SqlExecTests
    <Fact>
    Public Sub StatementsRunThroughTheConfiguredProvider()
        TestDb.Reset()
        Dim loDb As New R_Db()
        Assert.Equal(1, loDb.SqlExecNonQuery("insert into SAM_COMPANIES(CCOMPANY_ID, CCOMPANY_NAME, CSMTP_ID) values('C1', 'First', 'S1')"))
        Assert.Equal(1, loDb.SqlExecNonQuery("insert into SAM_COMPANIES(CCOMPANY_ID, CCOMPANY_NAME, CSMTP_ID) values('C2', 'Second', 'S2')"))
        ' There is no where clause, so both rows left after Reset change and 2 comes back.
        Assert.Equal(2, loDb.SqlExecNonQuery("update SAM_COMPANIES set CSMTP_ID = 'S0'"))

        Assert.Equal(2, loDb.SqlExecQuery("select * from SAM_COMPANIES (NOLOCK)").Rows.Count)
        Dim loCompany = loDb.SqlExecObjectQuery(Of LicenseDTO)("select CCOMPANY_ID, CCOMPANY_NAME from SAM_COMPANIES where CCOMPANY_ID = {0}", "C2").Single()
        Assert.Equal("Second", loCompany.CCOMPANY_NAME)
    End Sub

    <Fact>
    Public Sub FailingStatementGivesOneExceptionWithTheCommand()
        Dim loEx = Assert.Throws(Of R_Exception)(Function() New R_Db().SqlExecQuery("select * from NO_SUCH_TABLE"))
        Assert.Equal("Sql Command=select * from NO_SUCH_TABLE", loEx.ErrorList.Single().ErrorDetails.Single().ErrorMessage)
    End Sub
End Class

Public Class StoredProcedureErrorTests
    <Fact>
    Public Sub ErrorRowsComeBackAsMessagesFromTheProcedureResource()
        Dim loDb As New R_Db()
        Using loConnection = loDb.GetConnection()
            R_ExternalException.R_SP_Init_Exception(loConnection)
            ' The third value splits on "|" to fill the procedure's message in order: "A|B" gives
            ' "Value A is not allowed for B".
            loDb.SqlExecNonQuery("insert into #__SP_ERR_Table values('RSP_Test', 'ERR01', 'A|B')", loConnection, False)
            Dim loError = R_ExternalException.R_SP_Get_Exception(loConnection).ErrorList.Single()
            Assert.Equal("RSP_Test(ERR01)", loError.ErrorId)
            Assert.Equal("Value A is not allowed for B", loError.ErrorMessage)

            R_ExternalException.R_SP_Init_Exception(loConnection)
            Assert.Empty(R_ExternalException.R_SP_Get_Exception(loConnection).ErrorList)
        End Using
    End Sub
End Class

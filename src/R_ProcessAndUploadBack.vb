' Stores uploaded data as numbered chunks in GST_SPLIT_UPLOAD, keyed by company, user and key
' guid, and later reassembles them for a handler class loaded by name from a DLL. R_UploadData is
' called once per chunk, then R_ProcessData picks one of three paths by upload type: the chunks
' are combined in SQL either into a byte array or into a file under R_SQL_TEMP_DIR, handed to the
' loaded class, and deleted only after that class returns. R_MonitoringProcess and
' R_GetErrorProcess read back status and error rows for the same key. Most methods collect
' failures into an R_Exception and rethrow them after their cleanup has run. A generated resource
' class exposes the ebc/err message strings.
Imports System.IO
Imports R_Common

Public Class R_ProcessAndUploadBack
    ''' <summary>
    ''' Deletes every chunk row for the key, whatever its sequence number; each value has quotes
    ''' doubled so it stays inside its SQL string literal.
    ''' </summary>
    Public Shared Sub R_DeleteUpload(ByVal poData As R_UploadData)
        Dim cSql As String
        Dim loEx As New R_Exception
        Dim loDb As New R_Db

        Try
            cSql = "DELETE GST_SPLIT_UPLOAD WHERE CCOMPANY_ID='{0}' AND CUSER_ID='{1}' AND CKEY_GUID='{2}'"
            cSql = String.Format(cSql, poData.Key.COMPANY_ID.Trim.Replace("'", "''"), poData.Key.USER_ID.Trim.Replace("'", "''"), poData.Key.KEY_GUID.Trim.Replace("'", "''"))
            loDb.SqlExecNonQuery(cSql, Nothing, True, 0)

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub


    Public Shared Sub R_UploadData(ByVal poData As R_UploadData)
        Dim cSql As String
        Dim loEx As New R_Exception
        Dim loDb As New R_Db
        Dim loCmd As Common.DbCommand

        Try
            loCmd = loDb.GetCommand("", 0)

            cSql = "insert into GST_SPLIT_UPLOAD(CCOMPANY_ID,CUSER_ID,CKEY_GUID,ISEQ_NO,ODATA) VALUES('{0}','{1}','{2}',{3},@Data)"
            ' SEQ_NO is numeric, so it is formatted in without quotes; a second insert with the
            ' same key and sequence number is left to the table's constraints.
            cSql = String.Format(cSql, poData.Key.COMPANY_ID.Trim.Replace("'", "''"), poData.Key.USER_ID.Trim.Replace("'", "''"), poData.Key.KEY_GUID.Trim.Replace("'", "''"), poData.SEQ_NO.ToString.Trim)
            loCmd.CommandText = cSql

            Dim loPar As Common.DbParameter
            loPar = loDb.GetParameter("")
            With loPar
                .ParameterName = "@Data"
                .DbType = DbType.Binary
                ' A Nothing payload is stored as SQL NULL instead of being passed as a null
                ' parameter value.
                .Value = IIf(poData.DATA Is Nothing, DBNull.Value, poData.DATA)
            End With
            loCmd.Parameters.Add(loPar)

            loDb.SqlExecNonQuery(loDb.GetConnection(""), loCmd, True)

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            ' Cleanup runs whether or not the insert failed; loCmd is still Nothing here if
            ' GetCommand threw, hence the check.
            If loCmd IsNot Nothing Then
                loCmd.Parameters.Clear()
                loCmd.Connection = Nothing
                loCmd.Dispose()
                loCmd = Nothing
            End If
            If loDb IsNot Nothing Then
                loDb = Nothing
            End If
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Dispatches on UploadType; a value outside the three cases does nothing and raises no error.
    ''' </summary>
    Public Shared Sub R_ProcessData(ByVal podata As R_UploadCommand)
        Dim loEx As New R_Exception()

        Try
            Select Case podata.UploadType
                Case eUploadType.AttachFile
                    _AttachFile(podata)
                Case eUploadType.BatchProcess
                    _BatchProcess(podata)
                Case eUploadType.ProcessFile
                    _ProcessFile(podata)
            End Select

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Combines all chunks stored under the key into one byte array and passes it to the named
    ''' class through R_IBatchProcess.
    ''' </summary>
    Private Shared Sub _BatchProcess(ByVal podata As R_UploadCommand)
        Dim loEx As New R_Exception()
        Dim loParBatch As R_BatchProcessPar
        Dim loObj As Object

        Try
            loParBatch.Key = podata.Key
            loParBatch.BigObject = _CombineSQLByte(loParBatch.Key)
            loParBatch.UserParameters = podata.UserParameters

            loObj = _InstantiateClass(podata.ClassName)
            ' A class that does not implement R_IBatchProcess fails this cast, and the error is
            ' rethrown below.
            CType(loObj, R_IBatchProcess).R_BatchProcess(loParBatch)

            Dim loData As New R_UploadData
            loData.Key = podata.Key
            ' Chunks are deleted only after the handler returns; if it throws, this line is
            ' skipped and the rows stay for a retry.
            R_DeleteUpload(loData)

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            loObj = Nothing
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub
    ''' <summary>
    ''' Passes the file description and the combined bytes to the named class through R_IAttachFile,
    ''' then deletes both chunk sets.
    ''' </summary>
    Private Shared Sub _AttachFile(ByVal podata As R_UploadCommand)
        Dim loEx As New R_Exception()
        Dim loParAttach As R_AttachFilePar
        Dim loObj As Object

        Try
            Dim loKey As New R_UploadAndProcessKey
            loKey = podata.Key
            ' The byte data is read from a second key whose guid gets "_1" appended, e.g. " abc "
            ' becomes "abc_1".
            loKey.KEY_GUID = podata.Key.KEY_GUID.Trim & "_1"

            loParAttach.Key = podata.Key
            loParAttach.File = podata.File
            loParAttach.BigObject = _CombineSQLByte(loKey)
            loParAttach.UserParameters = podata.UserParameters

            loObj = _InstantiateClass(podata.ClassName)
            CType(loObj, R_IAttachFile).R_AttachFile(loParAttach)

            Dim loData As New R_UploadData
            loData.Key = podata.Key
            R_DeleteUpload(loData)

            ' The suffixed key holds its own chunk rows, so it needs a separate delete.
            loData.Key = loKey
            R_DeleteUpload(loData)

        Catch ex As Exception
            loEx.Add(ex)
        Finally
            loObj = Nothing
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Has the database write the combined chunks to a file in R_SQL_TEMP_DIR and gives that path
    ''' to the named class through R_IProcessFile.
    ''' </summary>
    Private Shared Sub _ProcessFile(ByVal podata As R_UploadCommand)
        Dim cPath As String
        Dim cFilePath As String
        Dim loEx As New R_Exception()
        Dim loParProses As R_ProcessFilePar
        Dim loObjek As Object

        Try
            cPath = System.Configuration.ConfigurationManager.AppSettings("R_SQL_TEMP_DIR")
            If String.IsNullOrEmpty(cPath) = True Then
                loEx.Add("01", "Setting for R_SQL_TEMP_DIR not found at web.config")
                ' Exit Try skips the rest, and the recorded error is thrown at the end of the
                ' method.
                Exit Try
            End If
            ' The name is user_guid plus extension, adding a dot only when missing: user "u1",
            ' guid "g" and extension "csv" or ".csv" both give "u1_g.csv".
            cFilePath = System.IO.Path.Combine(cPath, podata.Key.USER_ID.Trim & "_" & podata.Key.KEY_GUID.Trim _
                                                      & IIf(podata.File.FileExtension.Trim.StartsWith("."), "", ".") _
                                                      & podata.File.FileExtension)
            ' User id, guid or extension could hold separators or "..", so the resolved path must
            ' still lie under the temp folder before anything is written.
            If _IsInsideFolder(cPath, cFilePath) = False Then
                Throw New ArgumentException("File path is outside R_SQL_TEMP_DIR")
            End If

            _CombineAndCreateFile(podata.Key, cFilePath)

            loParProses.Key = podata.Key
            loParProses.FilePath = cFilePath
            loParProses.UserParameters = podata.UserParameters

            loObjek = _InstantiateClass(podata.ClassName)
            CType(loObjek, R_IProcessFile).R_ProcessFile(loParProses)

            Dim loProcData As New R_UploadData
            loProcData.Key = podata.Key
            ' Only the chunk rows are deleted; the file written at cFilePath is not removed here.
            R_DeleteUpload(loProcData)


        Catch ex As Exception
            loEx.Add(ex)
        Finally
            loObjek = Nothing
        End Try

        loEx.ThrowExceptionIfErrors()

    End Sub

    ''' <summary>
    ''' Property names must match the selected columns ISEQ_NO and CERROR_MESSAGE for
    ''' SqlExecObjectQuery to fill them.
    ''' </summary>
    Private Class _ErrorStatus
        Public Property ISEQ_NO As Integer
        Public Property CERROR_MESSAGE As String
    End Class

    ''' <summary>
    ''' KEY_GUID must hold "guid|page|pageSize". Page 0 returns a single item whose SeqNo is the
    ''' total error count and whose message is empty; any other page returns that page of error rows
    ''' ordered by ISEQ_NO.
    ''' </summary>
    Public Shared Function R_GetErrorProcess(ByVal poErrorStatusParam As R_UploadAndProcessKey) As List(Of R_ErrorStatusReturn)
        Dim loEx As New R_Exception()
        Dim cSql As String
        Dim loResult As List(Of R_ErrorStatusReturn)
        Dim loDb As New R_Db
        Dim lcGuid As String
        Dim lnCurrFrom As Integer
        Dim lnCurrCount As Integer

        Dim lcArrKey As String()
        Dim loCountTable As DataTable

        Try
            lcArrKey = poErrorStatusParam.KEY_GUID.Split("|"c)

            lcGuid = lcArrKey(0).Trim
            ' The parts are converted to Integer implicitly; a non-numeric part or fewer than
            ' three parts throws, and the error is rethrown below.
            lnCurrFrom = lcArrKey(1)
            lnCurrCount = lcArrKey(2)

            If lnCurrFrom = 0 Then
                cSql = "Select Jumlah=count(*) From GST_UPLOAD_ERROR_STATUS (NOLOCK) WHERE CCOMPANY_ID='{0}' AND CUSER_ID='{1}' AND CKEY_GUID='{2}'"

                cSql = String.Format(cSql, poErrorStatusParam.COMPANY_ID.Trim.Replace("'", "''"), poErrorStatusParam.USER_ID.Trim.Replace("'", "''"),
                                     lcGuid.Replace("'", "''"))

                loCountTable = loDb.SqlExecQuery(cSql, Nothing, True, 0)

                Dim loCountItem As R_ErrorStatusReturn

                ' count(*) always yields one row, so Rows(0) exists even when there are no errors.
                loCountItem.SeqNo = CInt(loCountTable.Rows(0)(0))
                loCountItem.ErrorMessage = ""

                loResult = New List(Of R_ErrorStatusReturn)
                loResult.Add(loCountItem)
            Else
                ' Top(page * size) then resultNum > (page - 1) * size selects one page: "g|2|50"
                ' takes the first 100 rows and keeps rows 51 to 100.
                cSql = "With SQLPaging As ( " & _
                       "Select Top({3} * {4}) ROW_NUMBER() OVER (ORDER BY ISEQ_NO asc) as resultNum, ISEQ_NO, CERROR_MESSAGE " & _
                       "From GST_UPLOAD_ERROR_STATUS WHERE CCOMPANY_ID='{0}' AND CUSER_ID='{1}' AND CKEY_GUID='{2}') "

                cSql = cSql & "select ISEQ_NO, CERROR_MESSAGE from SQLPaging with (nolock) where resultNum > (({3} - 1) * {4})"

                cSql = String.Format(cSql, poErrorStatusParam.COMPANY_ID.Trim.Replace("'", "''"), poErrorStatusParam.USER_ID.Trim.Replace("'", "''"),
                                     lcGuid.Replace("'", "''"), lnCurrFrom, lnCurrCount)

                loResult = (From x As _ErrorStatus In loDb.SqlExecObjectQuery(Of _ErrorStatus)(cSql)
                            Select New R_ErrorStatusReturn With {.SeqNo = x.ISEQ_NO,
                                                                 .ErrorMessage = x.CERROR_MESSAGE}).ToList()
            End If


        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    ''' <summary>
    ''' Property names must match ISTEP, CPROCESS_STATUS and IFINISH in the monitoring query.
    ''' </summary>
    Private Class _ProcessStatus
        Public Property ISTEP As Integer
        Public Property CPROCESS_STATUS As String
        Public Property IFINISH As Integer
    End Class

    ''' <summary>
    ''' Reads the status row for the key; when there is none, returns step 0, finish 0 and an empty
    ''' status.
    ''' </summary>
    Public Shared Function R_MonitoringProcess(ByVal poMonitorParam As R_Common.R_UploadAndProcessKey) As R_MonitoringReturn
        Dim loEx As New R_Exception()
        Dim cSql As String
        Dim loDb As New R_Db
        Dim loItem As _ProcessStatus
        Dim loResult As R_MonitoringReturn

        Try
            cSql = "Select ISTEP, CPROCESS_STATUS, IFINISH From GST_UPLOAD_PROCESS_STATUS (NOLOCK) WHERE CCOMPANY_ID='{0}' AND CUSER_ID='{1}' AND CKEY_GUID='{2}'"
            cSql = String.Format(cSql, poMonitorParam.COMPANY_ID.Trim.Replace("'", "''"), poMonitorParam.USER_ID.Trim.Replace("'", "''"), poMonitorParam.KEY_GUID.Trim.Replace("'", "''"))
            ' SingleOrDefault throws if the key has more than one status row, and that error is
            ' rethrown below.
            loItem = loDb.SqlExecObjectQuery(Of _ProcessStatus)(cSql).SingleOrDefault()
            If loItem IsNot Nothing Then
                loResult.IStep = loItem.ISTEP
                loResult.lFinish = loItem.IFINISH
                loResult.ProcessStatus = loItem.CPROCESS_STATUS
            Else
                loResult.IStep = 0
                loResult.lFinish = 0
                loResult.ProcessStatus = ""
            End If

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
        Return loResult
    End Function

    ''' <summary>
    ''' Passes the key and the target path to RSP_CombineAndConvertByteToFile; _ProcessFile then
    ''' gives that same path to the handler.
    ''' </summary>
    Private Shared Sub _CombineAndCreateFile(ByVal poKey As R_UploadAndProcessKey, ByVal pcFilePath As String)
        Dim loEx As New R_Exception()
        Dim cSql As String
        Dim loDb As New R_Db

        Try
            cSql = "exec dbo.RSP_CombineAndConvertByteToFile '" + poKey.COMPANY_ID.Trim.Replace("'", "''") + "','" + poKey.USER_ID.Trim.Replace("'", "''") + "','" + poKey.KEY_GUID.Trim.Replace("'", "''") + "','" + pcFilePath.Trim.Replace("'", "''") + "' "
            loDb.SqlExecNonQuery(cSql, Nothing, True, 0)

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Hasil must match the "as Hasil" alias in _CombineSQLByte's query; renaming one means
    ''' renaming the other.
    ''' </summary>
    Private Class ResultClass
        Public Property Hasil As Byte()
    End Class

    ''' <summary>
    ''' Returns the bytes from RFN_CombineByte for the key, or Nothing when the query yields no row.
    ''' </summary>
    Private Shared Function _CombineSQLByte(ByVal poKey As R_UploadAndProcessKey) As Byte()
        Dim loEx As New R_Exception()
        Dim cSql As String
        Dim loDb As New R_Db
        Dim loResult As ResultClass
        Dim lbyData As Byte()

        Try
            cSql = "Select dbo.RFN_CombineByte('" + poKey.COMPANY_ID.Trim.Replace("'", "''") + "','" + poKey.USER_ID.Trim.Replace("'", "''") + "','" + poKey.KEY_GUID.Trim.Replace("'", "''") + "') as Hasil "
            loResult = loDb.SqlExecObjectQuery(Of ResultClass)(cSql).SingleOrDefault()

            lbyData = Nothing
            If loResult IsNot Nothing Then
                lbyData = loResult.Hasil
            End If

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()
        Return lbyData
    End Function

    ''' <summary>
    ''' Resolves both paths and adds a trailing separator to the base, so "C:\tmp2\f" is not counted
    ''' as inside "C:\tmp"; the comparison ignores case.
    ''' </summary>
    Private Shared Function _IsInsideFolder(ByVal pcBase As String, ByVal pcPath As String) As Boolean
        Dim lcBase As String = Path.GetFullPath(pcBase).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim lcFull As String = Path.GetFullPath(pcPath)
        Return lcFull.StartsWith(lcBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the R_SQL_TEMP_DIR setting trimmed; when the setting is missing, Trim throws instead
    ''' of returning an empty string.
    ''' </summary>
    Private Shared Function _GetSQLTempDir() As String
        Dim tempDir As String
        tempDir = System.Configuration.ConfigurationManager.AppSettings("R_SQL_TEMP_DIR").Trim()
        Return tempDir
    End Function

    ''' <summary>
    ''' Loads the DLL named by the text before the first dot of the class name, e.g. "Foo.Bar.Baz"
    ''' needs Foo.dll, looking in bin first and then in the application folder.
    ''' </summary>
    Private Shared Function _InstantiateClass(ByVal pcCompleteClass As String) As Object
        Dim loObject As Object
        Dim lcPath As String
        Dim lcBasePath As String
        Dim loAssembly As System.Reflection.Assembly
        Dim callType As Type
        Dim loEx As New R_Exception
        Try
            lcBasePath = AppDomain.CurrentDomain.BaseDirectory.Trim
            ' Only the first dot-separated segment is used, so that segment cannot contain dots.
            lcPath = Path.Combine(lcBasePath, "bin/" & pcCompleteClass.Split("."c)(0).Trim & ".dll")
            If File.Exists(lcPath) = False Then
                lcPath = Path.Combine(lcBasePath, pcCompleteClass.Split("."c)(0).Trim & ".dll")
                If File.Exists(lcPath) = False Then
                    loEx.Add("EBC006A", "File " & lcPath & " not found")
                    Exit Try
                End If
            End If

            ' Refuses a DLL path that resolves outside the application folder.
            If _IsInsideFolder(lcBasePath, lcPath) = False Then
                loEx.Add("EBC006", R_ExternalException.R_GetMessageError("EBC006").Trim)
                Exit Try
            End If

            loAssembly = System.Reflection.Assembly.LoadFile(lcPath)
            ' The lookup ignores case and returns Nothing instead of throwing when the type is not
            ' found.
            callType = loAssembly.GetType(pcCompleteClass.Trim, False, True)

            If callType Is Nothing Then
                loEx.Add("EBC006", R_ExternalException.R_GetMessageError("EBC006").Trim)
                Exit Try
            End If

            ' CreateInstance needs a public parameterless constructor; otherwise it throws, and
            ' the error is rethrown below.
            loObject = Activator.CreateInstance(callType)
            If loObject Is Nothing Then
                loEx.Add("EBC006B", "Loading fail for Class " & pcCompleteClass)
                Exit Try
            End If

        Catch ex As Exception
            loEx.Add(ex)
        End Try

        loEx.ThrowExceptionIfErrors()

        Return loObject
    End Function

End Class


Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class MeldaFen

        ''' <summary>
        ''' Created on first use of ResourceManager and then reused for every lookup.
        ''' </summary>
        Private Shared resourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' Stays Nothing unless Culture is set, and GetString then uses the current UI culture.
        ''' </summary>
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    ' The base name must match the embedded resource name, or every lookup fails
                    ' with a missing-resource error.
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("R_BackEnd.MeldaFen", GetType(MeldaFen).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property ebc001() As String
            Get
                ' GetString returns Nothing when the key is absent from the resource.
                Return ResourceManager.GetString("ebc001", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc002() As String
            Get
                Return ResourceManager.GetString("ebc002", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc003() As String
            Get
                Return ResourceManager.GetString("ebc003", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc004() As String
            Get
                Return ResourceManager.GetString("ebc004", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc005() As String
            Get
                Return ResourceManager.GetString("ebc005", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc006() As String
            Get
                Return ResourceManager.GetString("ebc006", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc007() As String
            Get
                Return ResourceManager.GetString("ebc007", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc008() As String
            Get
                Return ResourceManager.GetString("ebc008", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc009() As String
            Get
                Return ResourceManager.GetString("ebc009", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc010() As String
            Get
                Return ResourceManager.GetString("ebc010", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebc011() As String
            Get
                Return ResourceManager.GetString("ebc011", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EBC012() As String
            Get
                ' Lookups are case-sensitive, so this key must be stored in upper case, unlike the
                ' others.
                Return ResourceManager.GetString("EBC012", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ebcd001() As String
            Get
                Return ResourceManager.GetString("ebcd001", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property err001() As String
            Get
                Return ResourceManager.GetString("err001", resourceCulture)
            End Get
        End Property
    End Class
End Namespace

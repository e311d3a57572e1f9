' Stores outgoing email requests in database tables. Callers first send file content in numbered
' chunks through Svc_R_EmailEngineLoadData, which writes each chunk as a row in GST_SPLIT_UPLOAD
' keyed by company, user and GUID. They then call Svc_R_EmailEngineProcessData, which writes one
' GST_EMAIL_OUTBOX row under a fresh key and adds attachment and embedded rows whose content is
' built in the database from those chunk keys. It then deletes the chunk rows through _DeleteData.
' Text values reach the SQL through _EscapeSql, while addresses, body and chunk bytes go in as
' parameters. Errors are gathered in an R_Exception, logged through the shared
' R_EmailEngineLogger, and thrown only after cleanup has run.
Imports R_Common
Namespace EmailEngine
Public Class R_EmailEngineBack
    Implements IR_EmailEngineService

#Region "Data upload"
    ''' <summary>
    ''' Each call inserts a single chunk, and SEQ_NO is written exactly as given. The caller numbers
    ''' the chunks, and the code does no check for a number already used under the same key.
    ''' </summary>
    Public Sub Svc_R_EmailEngineLoadData(ByVal poData As R_Common.R_EmailEngineDataPar) Implements R_Common.IR_EmailEngineService.Svc_R_EmailEngineLoadData
        Dim lcQuery As String
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loCmd As Common.DbCommand
        Dim loPar As Common.DbParameter

        Try
            R_EmailEngineLogger.Log.Info("Start Sub R_EmailEngineLoadData")
            R_EmailEngineLogger.Log.Debug("Prepare Command for insert split table")
            loCmd = loDb.GetCommand("", 0)

            'Siapkan insert 
            lcQuery = "insert into GST_SPLIT_UPLOAD(CCOMPANY_ID,CUSER_ID,CKEY_GUID,ISEQ_NO,ODATA) VALUES('{0}','{1}','{2}',{3},@Data)"
            ' A value with a quote, such as a'b, becomes a''b so it stays inside the literal.
            ' SEQ_NO is numeric and goes in unquoted.
            lcQuery = String.Format(lcQuery, _EscapeSql(poData.Key.COMPANY_ID.Trim), _EscapeSql(poData.Key.USER_ID.Trim), _EscapeSql(poData.Key.KEY_GUID.Trim), poData.SEQ_NO.ToString.Trim)
            loCmd.CommandText = lcQuery

            loPar = loDb.GetParameter("")
            With loPar
                .ParameterName = "@Data"
                .DbType = DbType.Binary
                ' A missing chunk is stored as a database null rather than failing the parameter.
                .Value = IIf(poData.DATA Is Nothing, DBNull.Value, poData.DATA)
            End With
            loCmd.Parameters.Add(loPar)

            R_EmailEngineLogger.Log.Debug("Insert Split Table")
            ' This sub takes its own connection from GetConnection. Svc_R_EmailEngineProcessData
            ' instead shares one connection across all its statements.
            loDb.SqlExecNonQuery(loDb.GetConnection(""), loCmd, True)

        Catch ex As Exception
            loEx.Add(ex)
            R_EmailEngineLogger.Log.Error(ex)
        Finally
            ' Runs whether or not the insert failed. The error waits in loEx and is thrown only
            ' after the end log line is written.
            If Not loCmd Is Nothing Then
                loCmd.Parameters.Clear()
                loCmd.Connection = Nothing
                loCmd.Dispose()
                loCmd = Nothing
            End If
            If Not loDb Is Nothing Then
                loDb = Nothing
            End If
        End Try
        R_EmailEngineLogger.Log.Info("End Sub R_EmailEngineLoadData")
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Returns the new 32-character GUID in N format, with no hyphens, which identifies the outbox
    ''' row and its attachments. Any attachments and embedded files must already have been uploaded
    ''' as chunks under their keys.
    ''' </summary>
    Public Function Svc_R_EmailEngineProcessData(ByVal podata As R_Common.R_EmailEngineCommandPar) As String Implements R_Common.IR_EmailEngineService.Svc_R_EmailEngineProcessData
        Dim lcSMTP As String
        Dim lcKey As String
        Dim lcQuery As String
        Dim loCmd As Data.Common.DbCommand
        Dim loConn As Data.Common.DbConnection
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()
        Dim loPar As Common.DbParameter
        Dim loResult As System.Data.DataTable
        Dim loParDel As R_Common.R_EmailEngineDataPar

        Try
            R_EmailEngineLogger.Log.Info("Start Sub R_EmailEngineProcessData")

            R_EmailEngineLogger.Log.Debug("Get Connection and Command")
            ' One connection is taken here and passed to every query below, including the chunk
            ' deletions. It is closed only in Finally.
            loConn = loDb.GetConnection("")
            loCmd = loDb.GetCommand("", 0)
            Try

                R_EmailEngineLogger.Log.Debug("Get SMTP ID")
                lcQuery = "Select CSMTP_ID From SAM_COMPANIES Where CCOMPANY_ID='{0}'"
                lcQuery = String.Format(lcQuery, _EscapeSql(podata.COMPANY_ID.Trim))
                loResult = loDb.SqlExecQuery(lcQuery, loConn, False, 0)
                ' A company with no SAM_COMPANIES row records EBC009 and jumps to EndJob. No
                ' outbox row is written, but the uploaded chunks are still deleted before the
                ' error is thrown.
                If loResult.Rows.Count <= 0 Then
                    loEx.Add("EBC009", R_ExternalException.R_GetMessageError("EBC009"))
                    GoTo EndJob
                Else
                    lcSMTP = loResult.Rows(0)(0).ToString.Trim
                End If

                'Get Key
                lcKey = Guid.NewGuid.ToString("N")

                ' The key is created here rather than taken from the caller, so each call creates
                ' a new outbox entry even for identical input.
                R_EmailEngineLogger.Log.Debug("Prepare Insert email outbox")
                'Siapkan insert 
                lcQuery = "Insert into GST_EMAIL_OUTBOX(CEMAIL_FROM, CEMAIL_TO, CEMAIL_CC, CEMAIL_BCC, CEMAIL_SUBJECT, CEMAIL_BODY, LFLAG_PRIORITY, CVALID_UNTIL, CSTATUS, LFLAG_HTML, CCOMPANY_ID, CUSER_ID, CPROGRAM_ID, CEMAIL_ID, CSMTP_ID, LFLAG_ACTIVE) "
                lcQuery += "values('{0}',@TO,@CC,@BCC,'{1}',@BODY,{2},'{3}','{4}',{5},'{6}','{7}','{8}','{9}','{10}',{11})"
                ' Priority, valid-until, status and active flag are fixed literals ({2}, {3}, {4},
                ' {11}). The key needs no escaping because a GUID in N format holds only hex
                ' digits.
                lcQuery = String.Format(lcQuery, _EscapeSql(podata.Message.EMAIL_FROM.Trim), _
                                        _EscapeSql(podata.Message.EMAIL_SUBJECT.Trim), _
                                        "1", _
                                        "", _
                                        "00", _
                                        If(podata.Message.FLAG_HTML, "1", "0"), _
                                        _EscapeSql(podata.COMPANY_ID.Trim), _
                                        _EscapeSql(podata.USER_ID.Trim), _
                                        _EscapeSql(podata.PROGRAM_ID.Trim), _
                                        lcKey.Trim, _
                                        _EscapeSql(lcSMTP.Trim), _
                                        "0")
                loCmd.CommandText = lcQuery

                ' Recipients and body are parameters, so they are neither escaped nor trimmed, and
                ' their values are passed as they are.
                loPar = loDb.GetParameter("")
                With loPar
                    .ParameterName = "@TO"
                    .DbType = DbType.String
                    .Value = podata.Message.EMAIL_TO
                End With
                loCmd.Parameters.Add(loPar)

                loPar = loDb.GetParameter("")
                With loPar
                    .ParameterName = "@CC"
                    .DbType = DbType.String
                    .Value = podata.Message.EMAIL_CC
                End With
                loCmd.Parameters.Add(loPar)

                loPar = loDb.GetParameter("")
                With loPar
                    .ParameterName = "@BCC"
                    .DbType = DbType.String
                    .Value = podata.Message.EMAIL_BCC
                End With
                loCmd.Parameters.Add(loPar)

                loPar = loDb.GetParameter("")
                With loPar
                    .ParameterName = "@BODY"
                    .DbType = DbType.String
                    .Value = podata.Message.EMAIL_BODY
                End With
                loCmd.Parameters.Add(loPar)
                R_EmailEngineLogger.Log.Debug("Insert email outbox")
                loDb.SqlExecNonQuery(loConn, loCmd, False)

                If Not podata.Attachments Is Nothing Then
                    ' Each attachment row reuses the outbox key as CEMAIL_ID. Its file column is
                    ' filled by dbo.RFN_CombineByte from the company, user and GUID triple under
                    ' which Svc_R_EmailEngineLoadData stored that file's chunks, so those chunks
                    ' must exist before this call.
                    For Each loEmailAtt In podata.Attachments
                        R_EmailEngineLogger.Log.Debug("Insert email attachment " & loEmailAtt.FileName.Trim)
                        'Siapkan insert 
                        lcQuery = "insert into GST_EMAIL_ATTACHMENT(CEMAIL_ID,CFILE_EXTENSION, CFILE_ID,CFILE_NAME,OFILE) "
                        lcQuery += "values('{0}','{1}','{2}','{3}',dbo.RFN_CombineByte('{4}','{5}','{6}'))"

                        lcQuery = String.Format(lcQuery, lcKey.Trim, _
                                            _EscapeSql(loEmailAtt.FileExtension.Trim), _
                                            _EscapeSql(loEmailAtt.FileId.Trim), _
                                            _EscapeSql(loEmailAtt.FileName.Trim), _
                                            _EscapeSql(loEmailAtt.Key.COMPANY_ID.Trim), _
                                            _EscapeSql(loEmailAtt.Key.USER_ID.Trim), _
                                            _EscapeSql(loEmailAtt.Key.KEY_GUID.Trim))
                        loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                    Next
                End If

                ' Embedded files take the same path as attachments but store no file name.
                If Not podata.Embeddeds Is Nothing Then
                    For Each loEmailEmbed In podata.Embeddeds
                        R_EmailEngineLogger.Log.Debug("Insert email Embedded " & loEmailEmbed.FileName.Trim)
                        'Siapkan insert 
                        lcQuery = "insert into GST_EMAIL_EMBEDDED(CEMAIL_ID,CFILE_EXTENSION, CFILE_ID,  OFILE) "
                        lcQuery += "values('{0}','{1}','{2}',dbo.RFN_CombineByte('{3}','{4}','{5}'))"
                        lcQuery = String.Format(lcQuery, lcKey.Trim, _
                                            _EscapeSql(loEmailEmbed.FileExtension.Trim), _
                                            _EscapeSql(loEmailEmbed.FileId.Trim), _
                                            _EscapeSql(loEmailEmbed.Key.COMPANY_ID.Trim), _
                                            _EscapeSql(loEmailEmbed.Key.USER_ID.Trim), _
                                            _EscapeSql(loEmailEmbed.Key.KEY_GUID.Trim))
                        loDb.SqlExecNonQuery(lcQuery, loConn, False, 0)
                    Next
                End If
            Catch ex As Exception
                ' Rethrowing sends any insert failure straight to the outer Catch, which skips
                ' EndJob. After a failed insert, the chunk rows therefore stay in
                ' GST_SPLIT_UPLOAD.
                Throw ex
            End Try


' Reached both after a normal run and after the missing-SMTP jump. Each attachment and embedded
' key gets its own delete on the shared connection.
EndJob:
            R_EmailEngineLogger.Log.Debug("Delete Attachment")
            If Not podata.Attachments Is Nothing Then

                For Each loEmailAttach In podata.Attachments
                    loParDel.Key = loEmailAttach.Key
                    _DeleteData(loConn, loParDel)
                Next
            End If

            R_EmailEngineLogger.Log.Debug("Delete Embedded")
            If Not podata.Embeddeds Is Nothing Then
                For Each loEmailEmbed In podata.Embeddeds
                    loParDel.Key = loEmailEmbed.Key
                    _DeleteData(loConn, loParDel)
                Next
            End If

        Catch ex As Exception
            loEx.Add(ex)
            R_EmailEngineLogger.Log.Error(ex)
        Finally
            If Not loCmd Is Nothing Then
                loCmd.Parameters.Clear()
                loCmd.Connection = Nothing
                loCmd.Dispose()
                loCmd = Nothing
            End If
            ' The connection is closed only if it is still open, then disposed, since it was taken
            ' once for the whole method.
            If Not loConn Is Nothing Then
                If loConn.State <> ConnectionState.Closed Then
                    loConn.Close()
                End If
                loConn.Dispose()
                loConn = Nothing
            End If
            If Not loDb Is Nothing Then
                loDb = Nothing
            End If
        End Try
        R_EmailEngineLogger.Log.Info("End Sub R_EmailEngineProcessData")
        ' The gathered errors are thrown before the return, so a caller that receives a key knows
        ' every step succeeded.
        loEx.ThrowExceptionIfErrors()

        Return lcKey

    End Function

    ''' <summary>
    ''' Removes every chunk row for one company, user and GUID key, whatever its sequence number. A
    ''' failure is logged and rethrown through loEx, which ends the caller's loop and lands in its
    ''' outer Catch.
    ''' </summary>
    Private Sub _DeleteData(ByVal poConn As Common.DbConnection, ByVal poData As R_Common.R_EmailEngineDataPar)
        Dim lcQuery As String
        Dim loEx As New R_Exception
        Dim loDb As New R_Db()

        Try
            R_EmailEngineLogger.Log.Debug("Start sub _DeleteData")

            R_EmailEngineLogger.Log.Debug("Delete record Split Table")
            lcQuery = "Delete GST_SPLIT_UPLOAD " &
                                " where CCOMPANY_ID='" & _EscapeSql(poData.Key.COMPANY_ID.Trim) & "' "
            lcQuery = lcQuery & "And CUSER_ID='" & _EscapeSql(poData.Key.USER_ID.Trim) & "' "
            lcQuery = lcQuery & "And CKEY_GUID='" & _EscapeSql(poData.Key.KEY_GUID.Trim) & "' "
            loDb.SqlExecNonQuery(lcQuery, poConn, False, 0)
        Catch ex As Exception
            loEx.Add(ex)
            R_EmailEngineLogger.Log.Error(ex)
        End Try
        R_EmailEngineLogger.Log.Debug("End sub _DeleteData")
        loEx.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' Only doubles single quotes, so it's becomes it''s. The value must not be Nothing, because
    ''' Replace is called on it.
    ''' </summary>
    Private Shared Function _EscapeSql(ByVal pcValue As String) As String
        Return pcValue.Replace("'", "''")
    End Function
#End Region
End Class

''' <summary>
''' Holds one logger for the whole engine. The private constructor blocks instances, and the shared
''' constructor builds the logger once, before the first use of Log.
''' </summary>
Public Class R_EmailEngineLogger
    Private Shared loLogger As R_Common.R_LoggerBase

    Private Sub New()

    End Sub
    Public Shared ReadOnly Property Log() As R_Common.R_LoggerBase
        Get
            Return loLogger
        End Get
    End Property
    Shared Sub New()
        loLogger = New R_Common.R_LoggerBase(GetType(R_EmailEngineLogger))
    End Sub

End Class
End Namespace

' Maintains row-level edit locks in the SAM_USER_LOCKING table, where a row for a table name and
' key value records the company, user and program holding it. R_Lock and R_Unlock each run a
' read-then-write inside an ambient TransactionScope on one connection, so the existence check and
' the insert or delete are committed together, while R_GetLockBy only reads. All three build their
' SQL by formatting trimmed, quote-escaped values into literals through EscapeSqlText. Errors are
' collected into an R_Exception and raised after cleanup, so callers receive either a filled
' R_StructureLockResult or an exception.
Imports R_Common
Imports R_Db

Public Class R_LockingBack
    ''' <summary>
    ''' Takes the lock when no row exists for the table and key, or re-confirms it when the existing
    ''' row already belongs to the same company, user and program; otherwise it reports failure and
    ''' who holds it. Only the first returned row is examined.
    ''' </summary>
    Public Shared Function R_Lock(ByVal poLockPar As R_LockPar) As R_StructureLockResult
        Dim lcQuery As String
        Dim loException As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As System.Data.Common.DbConnection
        Dim loRtn As New R_StructureLockResult
        Dim loTable As DataTable

        Try
            ' Complete is reached only when every step succeeded; if anything throws, the scope is
            ' disposed without it and the insert is rolled back.
            Using loTransScope As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Required)
                loConn = loDb.GetConnection()
                lcQuery = "Select * from SAM_USER_LOCKING WHERE CTABLE_NAME='{0}' AND CKEY_VALUE='{1}'"
                lcQuery = String.Format(lcQuery, EscapeSqlText(poLockPar.Table_Name.Trim), EscapeSqlText(poLockPar.Key_Value.Trim))

                loTable = loDb.SqlExecQuery(lcQuery, loConn, False)

                If loTable.Rows.Count <= 0 Then
                    lcQuery = "insert into SAM_USER_LOCKING(CCOMPANY_ID,CUSER_ID,CPROGRAM_ID,CTABLE_NAME,CKEY_VALUE) VALUES('{0}','{1}','{2}','{3}','{4}')"
                    lcQuery = String.Format(lcQuery, EscapeSqlText(poLockPar.Company_Id.Trim), EscapeSqlText(poLockPar.User_Id.Trim), EscapeSqlText(poLockPar.Program_Id.Trim), EscapeSqlText(poLockPar.Table_Name.Trim), EscapeSqlText(poLockPar.Key_Value.Trim))
                    loDb.SqlExecNonQuery(lcQuery, loConn, False)
                    loRtn.IsSuccess = True
                    loRtn.LockBy = ""
                    loRtn.Message = ""
                Else
                    ' Both sides are trimmed and case is ignored, so a stored ' u01' matches a
                    ' caller's 'U01' and the call succeeds without inserting a second row.
                    If loTable.Rows(0).Item("CCOMPANY_ID").ToString().Trim().Equals(poLockPar.Company_Id.Trim, StringComparison.InvariantCultureIgnoreCase) AndAlso
                    loTable.Rows(0).Item("CUSER_ID").ToString().Trim().Equals(poLockPar.User_Id.Trim, StringComparison.InvariantCultureIgnoreCase) AndAlso
                    loTable.Rows(0).Item("CPROGRAM_ID").ToString().Trim().Equals(poLockPar.Program_Id.Trim, StringComparison.InvariantCultureIgnoreCase) Then
                        loRtn.IsSuccess = True
                        loRtn.LockBy = ""
                        loRtn.Message = ""
                    Else
                        loRtn.IsSuccess = False
                        loRtn.LockBy = loTable.Rows(0).Item("CUSER_ID").ToString().Trim()
                        ' The message is the EBC006 text followed by the holder's details; for
                        ' example, holder U01 in company C01 and program P01 adds 'U01 (Company
                        ' C01 ProgId P01)'.
                        loRtn.Message = R_ExternalException.R_GetMessageError("EBC006").Trim + loTable.Rows(0).Item("CUSER_ID").ToString().Trim + " (Company " + loTable.Rows(0).Item("CCOMPANY_ID").ToString().Trim + " ProgId " + loTable.Rows(0).Item("CPROGRAM_ID").ToString().Trim + ")"
                    End If
                End If
                loTransScope.Complete()
            End Using
        Catch ex As Exception
            loException.Add(ex)
        Finally
            ' loConn stays Nothing if GetConnection failed, so this check keeps cleanup from
            ' throwing and hiding the original error.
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
        ' Runs after the Finally block, so any collected error surfaces only after the connection
        ' has been closed and disposed.
        loException.ThrowExceptionIfErrors()
        Return loRtn
    End Function
    ''' <summary>
    ''' Removes the lock row only when it belongs to the caller's company, user and program. A row
    ''' held by someone else is left in place and a missing row is ignored; in both cases, as after
    ''' a delete, IsSuccess is True and LockBy is empty, so a success result does not prove the row
    ''' is gone.
    ''' </summary>
    Public Shared Function R_Unlock(ByVal poUnlockPar As R_UnlockPar) As R_StructureLockResult
        Dim lcQuery As String
        Dim loException As New R_Exception
        Dim loDb As New R_Db()
        Dim loConn As System.Data.Common.DbConnection
        Dim loRtn As New R_StructureLockResult
        Dim loTable As DataTable

        Try
            Using loTransScope As New Transactions.TransactionScope(Transactions.TransactionScopeOption.Required)
                loConn = loDb.GetConnection()
                lcQuery = "Select * from SAM_USER_LOCKING WHERE CTABLE_NAME='{0}' AND CKEY_VALUE='{1}'"
                lcQuery = String.Format(lcQuery, EscapeSqlText(poUnlockPar.Table_Name.Trim), EscapeSqlText(poUnlockPar.Key_Value.Trim))

                loTable = loDb.SqlExecQuery(lcQuery, loConn, False)

                If loTable.Rows.Count > 0 Then
                    ' Because of the Not, this first branch is the mismatch case, and the delete
                    ' sits in the Else branch for an exact owner match.
                    If Not (loTable.Rows(0).Item("CCOMPANY_ID").ToString().Trim().Equals(poUnlockPar.Company_Id.Trim, StringComparison.InvariantCultureIgnoreCase) AndAlso
                    loTable.Rows(0).Item("CUSER_ID").ToString().Trim().Equals(poUnlockPar.User_Id.Trim, StringComparison.InvariantCultureIgnoreCase) AndAlso
                    loTable.Rows(0).Item("CPROGRAM_ID").ToString().Trim().Equals(poUnlockPar.Program_Id.Trim, StringComparison.InvariantCultureIgnoreCase)) Then
                        loRtn.IsSuccess = True
                        loRtn.LockBy = ""
                        loRtn.Message = ""
                    Else
                        lcQuery = "DELETE SAM_USER_LOCKING WHERE CTABLE_NAME='{0}' AND CKEY_VALUE='{1}'"
                        lcQuery = String.Format(lcQuery, EscapeSqlText(poUnlockPar.Table_Name.Trim), EscapeSqlText(poUnlockPar.Key_Value.Trim))
                        loDb.SqlExecNonQuery(lcQuery, loConn, False)
                        loRtn.IsSuccess = True
                        loRtn.LockBy = ""
                        loRtn.Message = ""
                    End If

                Else
                    loRtn.IsSuccess = True
                    loRtn.LockBy = ""
                    loRtn.Message = ""
                End If
                loTransScope.Complete()
            End Using
        Catch ex As Exception
            loException.Add(ex)
        Finally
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
        loException.ThrowExceptionIfErrors()
        Return loRtn
    End Function
    ''' <summary>
    ''' Reads the current holder without a transaction scope or explicit connection. IsSuccess is
    ''' always True; LockBy is the first row's CUSER_ID, or empty when the record is unlocked.
    ''' Message is not assigned here.
    ''' </summary>
    Public Shared Function R_GetLockBy(ByVal poUnlockPar As R_UnlockPar) As R_StructureLockResult
        Dim lcQuery As String
        Dim loException As New R_Exception
        Dim loDb As New R_Db()
        Dim loRtn As New R_StructureLockResult
        Try

            lcQuery = "Select * from SAM_USER_LOCKING WHERE CTABLE_NAME='{0}' AND CKEY_VALUE='{1}'"
            lcQuery = String.Format(lcQuery, EscapeSqlText(poUnlockPar.Table_Name.Trim), EscapeSqlText(poUnlockPar.Key_Value.Trim))
            Dim loTable As DataTable
            loTable = loDb.SqlExecQuery(lcQuery, Nothing, True)
            If loTable.Rows.Count() <= 0 Then
                loRtn.IsSuccess = True
                loRtn.LockBy = ""
            Else
                loRtn.IsSuccess = True
                loRtn.LockBy = loTable.Rows(0).Item("CUSER_ID").ToString().Trim()
            End If
        Catch ex As Exception
            loException.Add(ex)
        End Try
        loException.ThrowExceptionIfErrors()
        Return loRtn
    End Function

    ''' <summary>
    ''' Doubles each single quote so a value stays inside its SQL literal, e.g. AB'C becomes AB''C;
    ''' Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal pcValue As String) As String
        If pcValue Is Nothing Then
            Return pcValue
        End If
        Return pcValue.Replace("'", "''")
    End Function
End Class

' Stores and retrieves pivot layout templates. A program's shared default lives in SAM_TEMPLATE,
' keyed only by program, while per-user templates live in SAM_USER_COMPANY_PROGRAM_TEMPLATE, keyed
' by company, user, program and template id. The list query presents the default as a row with
' user SYSTEM and template DEFAULT, which R_LoadPivotTemplate recognises in order to read it back
' from SAM_TEMPLATE. Saving uses a command with a binary @Param for the template bytes, while
' every other value is an escaped literal in the SQL text.
Imports R_Common
Imports R_Db

Public Class R_PivotBack

#Region "Pivot Template"
    ''' <summary>
    ''' Returns Nothing when no row matches, since FirstOrDefault replaces the pre-built loRtn; only
    ''' OTEMPLATE_DATA is selected, so that is the only column the mapped row receives.
    ''' </summary>
    Public Function R_LoadPivotTemplate(ByVal poPivotPar As R_PivotPar) As R_PivotPar
        Dim loRtn As R_PivotPar = New R_PivotPar
        Dim lcQuery As String
        Dim loDB As R_Db = New R_Db
        Dim loException As R_Exception = New R_Exception

        Try
            ' This is an exact, case-sensitive match on the untrimmed id: 'SYSTEM' reads the
            ' program default, while 'system' or 'SYSTEM ' fall through to the per-user query.
            If poPivotPar.CUSER_ID = "SYSTEM" Then
                lcQuery = "SELECT OTEMPLATE_DATA FROM SAM_TEMPLATE "
                lcQuery += "WHERE CPROGRAM_ID = '{0}'"
                lcQuery = String.Format(lcQuery, EscapeSqlText(poPivotPar.CPROGRAM_ID))
            Else
                lcQuery = "SELECT OTEMPLATE_DATA "
                lcQuery += "FROM SAM_USER_COMPANY_PROGRAM_TEMPLATE "
                lcQuery += "WHERE CCOMPANY_ID = '{0}' AND "
                lcQuery += "CUSER_ID = '{1}' AND "
                lcQuery += "CPROGRAM_ID = '{2}' AND "
                lcQuery += "CTEMPLATE_ID = '{3}' "
                lcQuery = String.Format(lcQuery, _
                                        EscapeSqlText(poPivotPar.CCOMPANY_ID.Trim), _
                                        EscapeSqlText(poPivotPar.CUSER_ID.Trim), _
                                        EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim), _
                                        EscapeSqlText(poPivotPar.CTEMPLATE_ID.Trim))
            End If

            loRtn = loDB.SqlExecObjectQuery(Of R_PivotPar)(lcQuery).FirstOrDefault

        Catch ex As Exception
            loException.Add(ex)
        End Try

        loException.ThrowExceptionIfErrors()
        Return loRtn
    End Function


    ''' <summary>
    ''' Builds the template list for a user from three UNION ALL parts: the program default, the
    ''' user's own templates, and other users' templates in the same company and program that are
    ''' flagged for broadcast. No ORDER BY is given, so row order is left to the database.
    ''' </summary>
    Public Function R_LoadPivotTemplateList(ByVal poPivotPar As R_PivotPar) As List(Of R_PivotPar)
        Dim loRtn As List(Of R_PivotPar) = New List(Of R_PivotPar)
        Dim lcQuery As String
        Dim loDb As R_Db = New R_Db
        Dim loException As R_Exception = New R_Exception

        Try
            lcQuery = "SELECT "
            ' The default row is labelled with the caller's company, user SYSTEM, template DEFAULT
            ' and broadcast '1', so it looks like any other entry; each SAM_TEMPLATE row for the
            ' program yields one such entry.
            lcQuery += "       [CCOMPANY_ID] = '" & EscapeSqlText(poPivotPar.CCOMPANY_ID.Trim) & "', "
            lcQuery += "       [CUSER_ID] = 'SYSTEM', "
            lcQuery += "       [CPROGRAM_ID], "
            lcQuery += "       [CTEMPLATE_ID]= 'DEFAULT', "
            lcQuery += "       [LTEMPLATE_BROADCAST]  = '1' "
            lcQuery += " FROM [SAM_TEMPLATE] "
            lcQuery += " WHERE "
            lcQuery += "       [CPROGRAM_ID]           = '" & EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim) & "' "
            lcQuery += " UNION ALL "
            lcQuery += " SELECT "
            lcQuery += "       [CCOMPANY_ID], "
            lcQuery += "       [CUSER_ID], "
            lcQuery += "       [CPROGRAM_ID], "
            lcQuery += "       [CTEMPLATE_ID], "
            lcQuery += "       [LTEMPLATE_BROADCAST] "
            lcQuery += " FROM [SAM_USER_COMPANY_PROGRAM_TEMPLATE] "
            lcQuery += " WHERE "
            lcQuery += "       [CCOMPANY_ID]           = '" & EscapeSqlText(poPivotPar.CCOMPANY_ID.Trim) & "' AND  "
            lcQuery += "       [CUSER_ID]              = '" & EscapeSqlText(poPivotPar.CUSER_ID.Trim) & "' AND "
            lcQuery += "       [CPROGRAM_ID]           = '" & EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim) & "' "
            lcQuery += " UNION ALL "
            lcQuery += " SELECT "
            lcQuery += "       [CCOMPANY_ID], "
            lcQuery += "       [CUSER_ID], "
            lcQuery += "       [CPROGRAM_ID], "
            lcQuery += "       [CTEMPLATE_ID], "
            lcQuery += "       [LTEMPLATE_BROADCAST] "
            lcQuery += " FROM [SAM_USER_COMPANY_PROGRAM_TEMPLATE] "
            lcQuery += " WHERE "
            lcQuery += "       [CCOMPANY_ID]           = '" & EscapeSqlText(poPivotPar.CCOMPANY_ID.Trim) & "' AND  "
            ' The <> on the user keeps the caller's own templates from appearing twice, since the
            ' second part already returned them.
            lcQuery += "       [CUSER_ID]              <> '" & EscapeSqlText(poPivotPar.CUSER_ID.Trim) & "' AND "
            lcQuery += "       [CPROGRAM_ID]           = '" & EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim) & "' AND "
            lcQuery += "       [LTEMPLATE_BROADCAST]   = '1' "

            loRtn = loDb.SqlExecObjectQuery(Of R_PivotPar)(lcQuery)

        Catch ex As Exception
            loException.Add(ex)
        End Try

        loException.ThrowExceptionIfErrors()
        Return loRtn
    End Function

    ''' <summary>
    ''' Deletes one per-user template by all four keys; the program default in SAM_TEMPLATE is never
    ''' touched here.
    ''' </summary>
    Public Sub R_DeletePivotTemplate(ByVal poPivotPar As R_PivotPar)
        Dim lcQuery As String
        Dim loDb As R_Db = New R_Db
        Dim loException As R_Exception = New R_Exception

        Try
            lcQuery = "DELETE [SAM_USER_COMPANY_PROGRAM_TEMPLATE] "
            lcQuery += " WHERE "
            lcQuery += "       [CCOMPANY_ID]           = '" & EscapeSqlText(poPivotPar.CCOMPANY_ID.Trim) & "' AND "
            lcQuery += "       [CUSER_ID]              = '" & EscapeSqlText(poPivotPar.CUSER_ID.Trim) & "' AND "
            lcQuery += "       [CPROGRAM_ID]           = '" & EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim) & "' AND "
            lcQuery += "       [CTEMPLATE_ID]          = '" & EscapeSqlText(poPivotPar.CTEMPLATE_ID.Trim) & "' "

            loDb.SqlExecNonQuery(lcQuery, Nothing, True)
        Catch ex As Exception
            loException.Add(ex)
        End Try

        loException.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' pcMode picks the statement. ADD inserts a user template; EDIT rewrites the broadcast flag,
    ''' bytes and update stamp of an existing one, found by its four keys; INITPIVOT inserts the
    ''' program default into SAM_TEMPLATE with type PIVOT and creator SYSTEM. Mode strings are
    ''' compared case-sensitively.
    ''' </summary>
    Public Sub R_SavePivotTemplate(ByVal poPivotPar As R_PivotPar, ByVal pcMode As String)
        Dim loCmd As Common.DbCommand
        Dim lcQuery As String = ""
        Dim loDb As New R_Db()
        Dim loException As New R_Exception()

        Try
            loCmd = loDb.GetCommand()
            If pcMode = "ADD" Then
                lcQuery = "INSERT INTO [SAM_USER_COMPANY_PROGRAM_TEMPLATE] "
                lcQuery += " ( "
                lcQuery += "       [CCOMPANY_ID], "
                lcQuery += "       [CUSER_ID], "
                lcQuery += "       [CPROGRAM_ID], "
                lcQuery += "       [CTEMPLATE_ID], "
                lcQuery += "       [LTEMPLATE_BROADCAST], "
                lcQuery += "       [OTEMPLATE_DATA], "
                lcQuery += "       [CCREATE_BY], "
                lcQuery += "       [DCREATE_DATE] "
                lcQuery += " ) "
                lcQuery += " VALUES "
                lcQuery += " ( "
                lcQuery += " '" & EscapeSqlText(poPivotPar.CCOMPANY_ID.Trim()) & "', "
                lcQuery += " '" & EscapeSqlText(poPivotPar.CUSER_ID.Trim()) & "', "
                lcQuery += " '" & EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim()) & "', "
                lcQuery += " '" & EscapeSqlText(poPivotPar.CTEMPLATE_ID.Trim()) & "', "
                ' The Boolean becomes the quoted text '1' or '0', e.g. True gives '1'.
                lcQuery += " '" & IIf(poPivotPar.LTEMPLATE_BROADCAST = True, 1, 0).ToString.Trim & "', "
                lcQuery += "  @Param, "
                lcQuery += " '" & EscapeSqlText(poPivotPar.CBY.Trim()) & "', "
                ' Create and update stamps come from GETDATE() on the database server, not from
                ' the client clock.
                lcQuery += " GETDATE() "
                lcQuery += " ) "
            ElseIf pcMode = "EDIT" Then
                lcQuery = "UPDATE [SAM_USER_COMPANY_PROGRAM_TEMPLATE] "
                lcQuery += " SET "
                lcQuery += "       [LTEMPLATE_BROADCAST]   = '" & IIf(poPivotPar.LTEMPLATE_BROADCAST = True, 1, 0).ToString.Trim & "', "
                lcQuery += "       [OTEMPLATE_DATA]        = @Param, "
                lcQuery += "       [CUPDATE_BY]            = '" & EscapeSqlText(poPivotPar.CBY.Trim()) & "', "
                lcQuery += "       [DUPDATE_DATE]          = GETDATE() "
                lcQuery += " WHERE "
                lcQuery += "       [CCOMPANY_ID]           = '" & EscapeSqlText(poPivotPar.CCOMPANY_ID.Trim) & "' AND "
                lcQuery += "       [CUSER_ID]              = '" & EscapeSqlText(poPivotPar.CUSER_ID.Trim) & "' AND "
                lcQuery += "       [CPROGRAM_ID]           = '" & EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim) & "' AND "
                lcQuery += "       [CTEMPLATE_ID]          = '" & EscapeSqlText(poPivotPar.CTEMPLATE_ID.Trim) & "' "
            ElseIf pcMode = "INITPIVOT" Then
                lcQuery = "INSERT INTO [SAM_TEMPLATE] "
                lcQuery += " ( "
                lcQuery += "       [CPROGRAM_ID], "
                lcQuery += "       [CTEMPLATE_TYPE], "
                lcQuery += "       [OTEMPLATE_DATA], "
                lcQuery += "       [CCREATE_BY], "
                lcQuery += "       [DCREATE_DATE] "
                lcQuery += " ) "
                lcQuery += " VALUES "
                lcQuery += " ( "
                lcQuery += " '" & EscapeSqlText(poPivotPar.CPROGRAM_ID.Trim()) & "', "
                lcQuery += " 'PIVOT', "
                lcQuery += "  @Param, "
                lcQuery += " 'SYSTEM', "
                lcQuery += " GETDATE() "
                lcQuery += " ) "
            End If

            loCmd.CommandText = lcQuery
            loCmd.CommandType = CommandType.Text

            ' The template bytes go through a typed binary parameter instead of the SQL text, so
            ' all three statements share the one @Param placeholder.
            Dim loPar As Common.DbParameter
            loPar = loDb.GetParameter()
            With loPar
                .ParameterName = "@Param"
                .DbType = DbType.Binary
                ' A Nothing array is sent as DBNull, which stores NULL in OTEMPLATE_DATA.
                .Value = IIf(poPivotPar.OTEMPLATE_DATA Is Nothing, DBNull.Value, poPivotPar.OTEMPLATE_DATA)
            End With
            loCmd.Parameters.Add(loPar)

            loDb.SqlExecNonQuery(loDb.GetConnection, loCmd, True)
        Catch ex As Exception
            loException.Add(ex)
        End Try

        loException.ThrowExceptionIfErrors()
    End Sub
#End Region

    ''' <summary>
    ''' Uses the same quote doubling as the other back classes: each ' becomes '' so the value stays
    ''' inside its literal.
    ''' </summary>
    Private Shared Function EscapeSqlText(ByVal pcValue As String) As String
        If pcValue Is Nothing Then
            Return pcValue
        End If
        Return pcValue.Replace("'", "''")
    End Function

End Class

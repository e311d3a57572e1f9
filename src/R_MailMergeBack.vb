' Reads mail-merge templates from SAM_MAIL_MERGE_TEMPLATE: one call lists the templates of a
' company and program, the other fetches a single template's stored document bytes. Both format
' escaped literals into the SQL and map rows onto R_MailMergePar through SqlExecObjectQuery.
Imports R_Common
Imports R_Db

Public Class R_MailMergeBack

    Public Function R_LoadMailMergeTemplateList(ByVal poMailMergePar As R_MailMergePar) As List(Of R_MailMergePar)
        Dim lcQuery As String
        Dim loDb As R_Db = New R_Db
        Dim loException As R_Exception = New R_Exception

        Try
            lcQuery = "SELECT A.CCOMPANY_ID, A.CPROGRAM_ID, A.CTEMPLATE_ID, A.CTEMPLATE_NAME "
            ' NOLOCK lets the read proceed without waiting on shared locks, at the cost of
            ' possibly seeing uncommitted rows.
            lcQuery += "FROM SAM_MAIL_MERGE_TEMPLATE A (NOLOCK) "
            lcQuery += "WHERE A.CCOMPANY_ID = '{0}' AND A.CPROGRAM_ID = '{1}'"
            lcQuery = String.Format(lcQuery, EscapeSqlText(poMailMergePar.CCOMPANY_ID), EscapeSqlText(poMailMergePar.CPROGRAM_ID))

            R_LoadMailMergeTemplateList = loDb.SqlExecObjectQuery(Of R_MailMergePar)(lcQuery)
        Catch ex As Exception
            loException.Add(ex)
        End Try

        loException.ThrowExceptionIfErrors()
    End Function

    Public Function R_LoadMailMergeDoc(ByVal poMailMergePar As R_MailMergePar) As Byte()
        Dim lcQuery As String
        Dim loDb As R_Db = New R_Db
        Dim loException As R_Exception = New R_Exception

        Try
            lcQuery = "SELECT A.CCOMPANY_ID, A.CPROGRAM_ID, A.CTEMPLATE_ID, A.CTEMPLATE_NAME, A.OTEMPLATE_DATA "
            lcQuery += "FROM SAM_MAIL_MERGE_TEMPLATE A (NOLOCK) "
            lcQuery += "WHERE A.CCOMPANY_ID = '{0}' AND A.CPROGRAM_ID = '{1}' AND A.CTEMPLATE_ID = '{2}'"
            lcQuery = String.Format(lcQuery, EscapeSqlText(poMailMergePar.CCOMPANY_ID), EscapeSqlText(poMailMergePar.CPROGRAM_ID), EscapeSqlText(poMailMergePar.CTEMPLATE_ID.Trim()))

            ' Only OTEMPLATE_DATA of the first matching row is used; when no template matches, the
            ' function result is never assigned, so the caller receives Nothing rather than an
            ' empty array.
            Dim loMailMergePar = loDb.SqlExecObjectQuery(Of R_MailMergePar)(lcQuery).FirstOrDefault
            If loMailMergePar IsNot Nothing Then
                R_LoadMailMergeDoc = loMailMergePar.OTEMPLATE_DATA
            End If
        Catch ex As Exception
            loException.Add(ex)
        End Try

        loException.ThrowExceptionIfErrors()
    End Function

    Private Shared Function EscapeSqlText(ByVal pcValue As String) As String
        If pcValue Is Nothing Then
            Return pcValue
        End If
        Return pcValue.Replace("'", "''")
    End Function

End Class

' Stand-in for SQL Server, which can't be had here: the command rewrites each SQL Server
' statement into SQLite's dialect just before it runs.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class R_SqlStandInCommand
    Inherits DbCommand

    ''' <summary>A string literal, set aside while the statement is rewritten.</summary>
    Private Const LITERAL As String = "\x01(\d+)\x01"
    Private Shared ReadOnly _Select As New Regex("\bSELECT\b", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _Top As New Regex("\bTOP\s*(\([^()]*\)|\d+)", RegexOptions.IgnoreCase)
    Private Shared ReadOnly _SelectListEnd As New Regex("\G(?:FROM|INTO|WHERE|UNION|GROUP|ORDER|HAVING|LIMIT)\b", RegexOptions.IgnoreCase)

    Private ReadOnly _Command As New SqliteCommand()
    Private _Connection As R_SqlStandInConnection

    Public Overrides Property CommandText As String
    Public Overrides Property DesignTimeVisible As Boolean

    Public Overrides Property CommandTimeout As Integer
        Get
            Return _Command.CommandTimeout
        End Get
        Set(value As Integer)
            _Command.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return _Command.CommandType
        End Get
        Set(value As CommandType)
            _Command.CommandType = value
        End Set
    End Property

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return _Command.UpdatedRowSource
        End Get
        Set(value As UpdateRowSource)
            _Command.UpdatedRowSource = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _Connection
        End Get
        Set(value As DbConnection)
            _Connection = DirectCast(value, R_SqlStandInConnection)
            _Command.Connection = _Connection?.Connection
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _Command.Parameters
        End Get
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _Command.Transaction
        End Get
        Set(value As DbTransaction)
            _Command.Transaction = DirectCast(value, SqliteTransaction)
        End Set
    End Property

    Public Overrides Sub Cancel()
        _Command.Cancel()
    End Sub

    ''' <summary>
    ''' Does nothing here, whereas SqlCommand.Prepare creates a prepared version of the command on
    ''' the server; this command is instead rewritten and run afresh on every execute.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return _Command.CreateParameter()
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return _Execute(Function() _Command.ExecuteNonQuery())
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return _Execute(Function() _Command.ExecuteScalar())
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return New R_SqlStandInReader(_Execute(Function() _Command.ExecuteReader(behavior)))
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            _Command.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Function _Execute(Of T)(ByVal poRun As Func(Of T)) As T
        Dim loAdded As New List(Of SqliteParameter)
        Try
            ' CommandText is kept as SQL Server text and rewritten on every execute, whereas
            ' SqlCommand sends its text unchanged. The @__RFN parameters that the rewrite adds are
            ' taken out again in the Finally, so they do not stay in Parameters after the run.
            _Command.CommandText = _Translate(CommandText, loAdded)
            Return poRun()
        Finally
            For Each loParameter In loAdded
                _Command.Parameters.Remove(loParameter)
            Next
        End Try
    End Function

    ''' <summary>
    ''' Rewrites one SQL Server statement for SQLite. A statement that only SQL Server's own objects
    ''' can answer (the OBJECT_ID test, RFN_CombineByte, RSP_CombineAndConvertByteToFile) is
    ''' answered here on the same connection.
    ''' </summary>
    Private Function _Translate(ByVal pcSql As String, ByVal poAdded As List(Of SqliteParameter)) As String
        Const NO_OPERATION As String = "SELECT 0 WHERE 0"
        Dim laLiterals As New List(Of String)
        Dim lcSql As String = Regex.Replace(pcSql, "'(?:[^']|'')*'", Function(m)
                                                                         laLiterals.Add(m.Value)
                                                                         Return ChrW(1) & (laLiterals.Count - 1).ToString() & ChrW(1)
                                                                     End Function)
        Dim lfValue As Func(Of Group, String) = Function(g) laLiterals(CInt(g.Value)).Substring(1, laLiterals(CInt(g.Value)).Length - 2).Replace("''", "'")
        Dim lcThreeLiterals As String = "\(\s*" & LITERAL & "\s*,\s*" & LITERAL & "\s*,\s*" & LITERAL & "\s*\)"

        ' exec dbo.RSP_CombineAndConvertByteToFile 'company','user','guid','path' writes the
        ' joined chunks to that file.
        Dim loMatch As Match = Regex.Match(lcSql, "^\s*exec\s+dbo\.RSP_CombineAndConvertByteToFile\s+" & LITERAL & "\s*,\s*" & LITERAL & "\s*,\s*" & LITERAL & "\s*,\s*" & LITERAL & "\s*$", RegexOptions.IgnoreCase)
        If loMatch.Success Then
            Dim loData As Object = _CombineByte(lfValue(loMatch.Groups(1)), lfValue(loMatch.Groups(2)), lfValue(loMatch.Groups(3)))
            File.WriteAllBytes(lfValue(loMatch.Groups(4)), If(TryCast(loData, Byte()), New Byte() {}))
            Return NO_OPERATION
        End If

        ' IF (OBJECT_ID('tempdb..#t') is null) A, or ... BEGIN A END ELSE BEGIN B END: the test
        ' is made here and only the chosen branch runs.
        loMatch = Regex.Match(lcSql, "^\s*IF\s*\(\s*OBJECT_ID\(\s*" & LITERAL & "\s*\)\s+is\s+null\s*\)\s*(?:BEGIN\s+(.*?)\s*END\s+ELSE\s+BEGIN\s+(.*?)\s*END|(.*?))\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If loMatch.Success Then
            Dim llMissing As Boolean
            ' OBJECT_ID is answered here by counting rows in sqlite_temp_master on this
            ' connection, with the tempdb.. prefix dropped, whereas SQL Server evaluates OBJECT_ID
            ' itself. For example, 'tempdb..#t' is looked up as #t.
            Using loCommand As New SqliteCommand("SELECT count(*) FROM sqlite_temp_master WHERE name = @name", _Connection.Connection)
                loCommand.Parameters.AddWithValue("@name", lfValue(loMatch.Groups(1)).Replace("tempdb..", ""))
                llMissing = CLng(loCommand.ExecuteScalar()) = 0
            End Using
            If loMatch.Groups(4).Success Then
                lcSql = If(llMissing, loMatch.Groups(4).Value, "")
            Else
                lcSql = If(llMissing, loMatch.Groups(2).Value, loMatch.Groups(3).Value)
            End If
            If String.IsNullOrWhiteSpace(lcSql) Then
                Return NO_OPERATION
            End If
        End If

        ' dbo.RFN_CombineByte('company','user','guid') becomes a parameter holding the joined chunks.
        lcSql = Regex.Replace(lcSql, "dbo\.RFN_CombineByte\s*" & lcThreeLiterals, Function(m)
                                                                                    Dim loParameter As New SqliteParameter("@__RFN" & poAdded.Count.ToString(), DbType.Binary) With {
                                                                                        .Value = _CombineByte(lfValue(m.Groups(1)), lfValue(m.Groups(2)), lfValue(m.Groups(3)))}
                                                                                    _Command.Parameters.Add(loParameter)
                                                                                    poAdded.Add(loParameter)
                                                                                    Return loParameter.ParameterName
                                                                                End Function, RegexOptions.IgnoreCase)
        ' The NOLOCK hint is removed, so the read uses SQLite's usual locking rather than the
        ' read-uncommitted behaviour that the hint gives on SQL Server.
        lcSql = Regex.Replace(lcSql, "(\bwith\s*)?\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        lcSql = Regex.Replace(lcSql, "\bCONVERT\s*\(\s*VARCHAR\s*\(\s*8\s*\)\s*,\s*GETDATE\s*\(\s*\)\s*,\s*112\s*\)", "strftime('%Y%m%d','now','localtime')", RegexOptions.IgnoreCase)
        ' GETDATE() becomes SQLite's datetime text to the second, in this machine's local time,
        ' whereas SQL Server returns a datetime value with fractions of a second. The CONVERT(...,
        ' 112) form is replaced first, because this broader pattern would otherwise consume its
        ' GETDATE().
        lcSql = Regex.Replace(lcSql, "\bGETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
        lcSql = Regex.Replace(lcSql, "\(\s*max\s*\)", "", RegexOptions.IgnoreCase)
        lcSql = Regex.Replace(lcSql, "#\w+", """$0""")
        lcSql = Regex.Replace(lcSql, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase)
        lcSql = _TopToLimit(lcSql)
        lcSql = _SelectAliases(lcSql)
        ' Only a statement that starts with SELECT ... INTO a #table becomes CREATE TEMP TABLE ...
        ' AS. The pattern expects the #name to be already quoted by the step above.
        lcSql = Regex.Replace(lcSql, "^\s*(SELECT\b.*?)\s+INTO\s+(""#\w+"")", "CREATE TEMP TABLE $2 AS $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Return Regex.Replace(lcSql, LITERAL, Function(m) laLiterals(CInt(m.Groups(1).Value)))
    End Function

    ''' <summary>
    ''' The chunks stored under the key in GST_SPLIT_UPLOAD, joined in ISEQ_NO order; DBNull when
    ''' there are none.
    ''' </summary>
    Private Function _CombineByte(ByVal pcCompanyId As String, ByVal pcUserId As String, ByVal pcKeyGuid As String) As Object
        Using loCommand As New SqliteCommand("SELECT ODATA FROM GST_SPLIT_UPLOAD WHERE CCOMPANY_ID = @company AND CUSER_ID = @user AND CKEY_GUID = @guid ORDER BY ISEQ_NO", _Connection.Connection)
            loCommand.Parameters.AddWithValue("@company", pcCompanyId)
            loCommand.Parameters.AddWithValue("@user", pcUserId)
            loCommand.Parameters.AddWithValue("@guid", pcKeyGuid)
            Using loReader = loCommand.ExecuteReader(), loResult As New MemoryStream()
                Dim llFound As Boolean = False
                While loReader.Read()
                    llFound = True
                    If Not loReader.IsDBNull(0) Then
                        Dim laChunk = DirectCast(loReader.GetValue(0), Byte())
                        loResult.Write(laChunk, 0, laChunk.Length)
                    End If
                End While
                Return If(llFound, CObj(loResult.ToArray()), DBNull.Value)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' TOP n and Top(expr) become LIMIT at the end of their SELECT.
    ''' </summary>
    Private Shared Function _TopToLimit(ByVal pcSql As String) As String
        Dim loMatch As Match = _Top.Match(pcSql)
        While loMatch.Success
            Dim lnAfter As Integer = loMatch.Index + loMatch.Length
            Dim lnEnd As Integer = _ClauseEnd(pcSql, lnAfter, Nothing)
            pcSql = pcSql.Substring(0, loMatch.Index) & pcSql.Substring(lnAfter, lnEnd - lnAfter) & " LIMIT " & loMatch.Groups(1).Value & " " & pcSql.Substring(lnEnd)
            loMatch = _Top.Match(pcSql)
        End While
        Return pcSql
    End Function

    ''' <summary>
    ''' Select-list items written alias = expr become expr AS alias.
    ''' </summary>
    Private Shared Function _SelectAliases(ByVal pcSql As String) As String
        Dim loMatch As Match = _Select.Match(pcSql)
        While loMatch.Success
            Dim lnStart As Integer = loMatch.Index + loMatch.Length
            Dim lnEnd As Integer = _ClauseEnd(pcSql, lnStart, _SelectListEnd)
            Dim laItems As New List(Of String)
            Dim lnDepth As Integer = 0
            Dim lnItem As Integer = lnStart
            For lnIndex = lnStart To lnEnd
                If lnIndex = lnEnd OrElse (pcSql(lnIndex) = ","c AndAlso lnDepth = 0) Then
                    laItems.Add(Regex.Replace(pcSql.Substring(lnItem, lnIndex - lnItem), "^(\s*)(\[\w+\]|\w+)\s*=\s*(.*?)(\s*)$", "$1$3 AS $2$4", RegexOptions.Singleline))
                    lnItem = lnIndex + 1
                ElseIf pcSql(lnIndex) = "("c Then
                    lnDepth += 1
                ElseIf pcSql(lnIndex) = ")"c Then
                    lnDepth -= 1
                End If
            Next
            pcSql = pcSql.Substring(0, lnStart) & String.Join(",", laItems) & pcSql.Substring(lnEnd)
            loMatch = _Select.Match(pcSql, lnStart)
        End While
        Return pcSql
    End Function

    ''' <summary>
    ''' Where the clause that starts at pnStart ends: at a ")" closing its level, at one of the
    ''' given keywords on its level, or at the end of the text.
    ''' </summary>
    Private Shared Function _ClauseEnd(ByVal pcSql As String, ByVal pnStart As Integer, ByVal poKeywords As Regex) As Integer
        Dim lnDepth As Integer = 0
        For lnIndex = pnStart To pcSql.Length - 1
            Dim lcChar As Char = pcSql(lnIndex)
            If lcChar = "("c Then
                lnDepth += 1
            ElseIf lcChar = ")"c Then
                If lnDepth = 0 Then
                    Return lnIndex
                End If
                lnDepth -= 1
            ElseIf lnDepth = 0 AndAlso poKeywords IsNot Nothing AndAlso Not (Char.IsLetterOrDigit(pcSql(lnIndex - 1)) OrElse pcSql(lnIndex - 1) = "_"c) AndAlso poKeywords.IsMatch(pcSql, lnIndex) Then
                Return lnIndex
            End If
        Next
        Return pcSql.Length
    End Function
End Class

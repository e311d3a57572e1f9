Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test a new stand-in database, made from the schema script that ships with R_BackEnd.
''' </summary>
Friend Module TestDb
    Friend Sub Reset()
        File.Delete("R_BackEndTests.db")
        Call New R_Db().SqlExecNonQuery(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database", "R_BackEnd.sql")))
    End Sub

    ''' <summary>
    ''' Runs a statement whose @p0, @p1… take the given values.
    ''' </summary>
    Friend Sub Exec(ByVal pcQuery As String, ByVal ParamArray paValues() As Object)
        Dim loDb As New R_Db()
        Dim loCommand = loDb.GetCommand()
        loCommand.CommandText = pcQuery
        For lnIndex = 0 To paValues.Length - 1
            Dim loParameter = loDb.GetParameter()
            loParameter.ParameterName = "@p" & lnIndex
            loParameter.Value = paValues(lnIndex)
            loCommand.Parameters.Add(loParameter)
        Next
        loDb.SqlExecNonQuery(loDb.GetConnection(), loCommand, True)
    End Sub

    Friend Function Rows(ByVal pcQuery As String) As DataRowCollection
        Return New R_Db().SqlExecQuery(pcQuery).Rows
    End Function
End Module

' Stand-in for SQL Server, which can't be had here: an ADO.NET provider over a SQLite file
' (Mono.Data.Sqlite) that takes the SQL Server statements R_BackEnd sends. Registered in the
' config's system.data/DbProviderFactories and named as ProviderName in R_DBSection.

Public NotInheritable Class R_SqlStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New R_SqlStandInFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New R_SqlStandInConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New R_SqlStandInCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New SqliteParameter()
    End Function
End Class

''' <summary>
''' A connection to the SQLite file named by Data Source. The password segment is dropped, since
''' SQLite has none; temp tables live as long as this connection, as SQL Server's #tables do.
''' </summary>
Public Class R_SqlStandInConnection
    Inherits DbConnection

    Friend ReadOnly Connection As New SqliteConnection()
    Private _ConnectionString As String

    Public Overrides Property ConnectionString As String
        Get
            Return _ConnectionString
        End Get
        Set(value As String)
            _ConnectionString = value
            Dim loBuilder As New DbConnectionStringBuilder() With {.ConnectionString = value}
            loBuilder.Remove("Password")
            loBuilder.Remove("Pwd")
            Connection.ConnectionString = loBuilder.ConnectionString
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Connection.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Connection.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Connection.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Connection.State
        End Get
    End Property

    Public Overrides Sub ChangeDatabase(databaseName As String)
        Connection.ChangeDatabase(databaseName)
    End Sub

    Public Overrides Sub Open()
        Connection.Open()
    End Sub

    Public Overrides Sub Close()
        Connection.Close()
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        Return Connection.BeginTransaction(isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New R_SqlStandInCommand() With {.Connection = Me}
    End Function

    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            Return R_SqlStandInFactory.Instance
        End Get
    End Property

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            Connection.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class

' Turns named connection entries in the application configuration into ADO.NET connections,
' commands and parameters through DbProviderFactories. The password segment of each entry is
' decrypted, and the result is cached per name in this instance. Query helpers take either a
' statement or a prepared command and open the connection when needed. They run it as a DataTable
' read, a non-query or a DataContext typed query, then optionally close and dispose the
' connection. Bulk insert turns a list of objects into a DataTable built from the type's
' System-namespace properties and sends it with SqlBulkCopy. Most methods collect exceptions in an
' R_Common.R_Exception and rethrow them at the end, and timeouts of zero or less fall back to the
' instance default.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Linq
Imports System.Data.SqlClient
Imports System.Reflection


Public Class R_Db

#Region "Value for CommandTimeout"
    ''' <summary>
    ''' Default of 600 seconds, used wherever a caller passes a timeout of zero or less; the
    ''' constructor may replace it with the configured value.
    ''' </summary>
    Private _CommandTimeout As Integer = 600
#End Region

    ''' <summary>
    ''' Cache keyed by trimmed connection name, filled on the first successful lookup and never
    ''' cleared, so later configuration changes are not seen by this instance.
    ''' </summary>
    Private _ConnectionAttributes As New Dictionary(Of String, R_ConnectionAttribute)
    ''' <summary>
    ''' Name used when a caller gives a blank connection name, and the entry GetConnectionString and
    ''' GetProvider always read.
    ''' </summary>
    Private Const DEFAULT_CONNECTION_NAME As String = "R_DefaultConnectionString"
    ''' <summary>
    ''' Key handed to the decrypt routine for every configured password; changing it makes all
    ''' stored passwords fail to decrypt.
    ''' </summary>
    Private Const KEY_SALT As String = "YOUR_ENCRYPTION_KEY"

    Public Sub New()

        '-- Set connection time out
        Try
            ' Any failure here, such as a missing section or one of another type, is swallowed and
            ' the 600-second default stays.
            _CommandTimeout = DirectCast(ConfigurationManager.GetSection("SollaniaSectionGroup/R_DBSection"), R_DBSection).CommandTimeout
        Catch ex As Exception

        End Try
    End Sub

#Region "Bulk Insert"
#Region "BulkInsert using SqlBulkCopy (fast and can set column mapping)"
    ''' <summary>
    ''' BulkInsert using SqlBulkCopy (fast and can set column mapping)
    ''' </summary>
    ''' <typeparam name="E">List Data Type Parameter</typeparam>
    ''' <param name="poConnection">SqlConnection</param>
    ''' <param name="pcTableName">Table name to copy data</param>
    ''' <param name="poList">Data to copy (must be list of class)</param>
    ''' <param name="poMapping">Column mapping (key : class property name, value : table column name)</param>
    ''' <param name="pnCommandTimeout">Command timeout (in seconds)</param>
    Public Sub R_BulkInsert(Of E As Class)(poConnection As SqlConnection, pcTableName As String, poList As IList(Of E), Optional poMapping As Dictionary(Of String, String) = Nothing, Optional pnCommandTimeout As Integer = Nothing)
        '-- Initialing
        Dim loException As New R_Common.R_Exception

        ' The caller supplies and owns poConnection; any exception, including one rethrown by
        ' _BulkInsert, is gathered and rethrown by this method's own R_Exception.
        Try
            '-- Use SqlBulkCopy to bulk insert
            Using loBulkCopy = New SqlBulkCopy(poConnection)
                '-- Process BulkInsert
                _BulkInsert(Of E)(loBulkCopy, pcTableName, poList, poMapping, pnCommandTimeout)
            End Using
        Catch ex As Exception
            loException.Add(ex)
        End Try

        '-- Throw error if any
        loException.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' BulkInsert using SqlBulkCopy (fast and can set SqlBulkCopyOptions)
    ''' </summary>
    ''' <typeparam name="E">List Data Type Parameter</typeparam>
    ''' <param name="pcConnectionString">Connection string</param>
    ''' <param name="pcTableName">Table name to copy data</param>
    ''' <param name="poList">Data to copy (must be list of class)</param>
    ''' <param name="poMapping">Column mapping (key : class property name, value : table column name)</param>
    ''' <param name="pnCommandTimeout">Command timeout (in seconds)</param>
    Public Sub R_BulkInsert(Of E As Class)(pcConnectionString As String, pcTableName As String, poList As IList(Of E), Optional poMapping As Dictionary(Of String, String) = Nothing, Optional pnCommandTimeout As Integer = Nothing, Optional peBulkCopyOption As SqlBulkCopyOptions = SqlBulkCopyOptions.Default)
        '-- Initialing
        Dim loException As New R_Common.R_Exception

        ' Here SqlBulkCopy builds its own connection from the string, which lets the caller pass
        ' options such as table lock or identity keeping; the Using block disposes it even when
        ' _BulkInsert throws.
        Try
            '-- Use SqlBulkCopy to bulk insert
            Using loBulkCopy = New SqlBulkCopy(pcConnectionString, peBulkCopyOption)
                '-- Process BulkInsert
                _BulkInsert(Of E)(loBulkCopy, pcTableName, poList, poMapping, pnCommandTimeout)

                '-- Close connection
                loBulkCopy.Close()
            End Using
        Catch ex As Exception
            loException.Add(ex)
        End Try

        '-- Throw error if any
        loException.ThrowExceptionIfErrors()
    End Sub

    ''' <summary>
    ''' BulkInsert using SqlBulkCopy
    ''' </summary>
    ''' <typeparam name="E">List Data Type Parameter</typeparam>
    ''' <param name="poSQLBulkCopy">SqlBulkCopy</param>
    ''' <param name="pcTableName">Table name to copy data</param>
    ''' <param name="poList">Data to copy (must be list of class)</param>
    ''' <param name="poMapping">Column mapping (key : class property name, value : table column name)</param>
    ''' <param name="pnCommandTimeout">Command timeout (in seconds)</param>
    Private Sub _BulkInsert(Of E As Class)(poSQLBulkCopy As SqlBulkCopy, pcTableName As String, poList As IList(Of E), Optional poMapping As Dictionary(Of String, String) = Nothing, Optional pnCommandTimeout As Integer = Nothing)
        '-- Initialing
        Dim loException As New R_Common.R_Exception
        ' Destination column for the current property; empty or Nothing means the column has the
        ' property's own name.
        Dim lcValue As String

        Try
            '-set properties bulk copy
            With poSQLBulkCopy
                ' The whole list goes in one batch; an empty list gives 0, which SqlBulkCopy also
                ' treats as a single batch of all rows.
                .BatchSize = poList.Count
                .DestinationTableName = pcTableName
                ' Example: the default pnCommandTimeout of 0 yields the instance timeout, while 30
                ' yields 30 seconds.
                .BulkCopyTimeout = IIf(pnCommandTimeout > 0, pnCommandTimeout, _CommandTimeout)
            End With

            '-- Create table
            Dim loResult As New DataTable()
            ' Only properties whose type sits in the System namespace are copied, e.g. Int32,
            ' String, DateTime and Nullable(Of Decimal), while a List(Of T) or a nested class is
            ' skipped. The column order of the DataTable follows this array, and the value loop
            ' below relies on that order.
            Dim loProperties = TypeDescriptor.GetProperties(GetType(E)) _
                                             .Cast(Of PropertyDescriptor) _
                                             .Where(Function(propertyInfo) propertyInfo.PropertyType.Namespace.Equals("System", StringComparison.InvariantCultureIgnoreCase)) _
                                             .ToArray
            For Each loProperty In loProperties
                ' Set Column Mapping
                lcValue = ""
                If poMapping IsNot Nothing Then
                    ' Keys match ignoring case and surrounding spaces, e.g. mapping " customerId "
                    ' to "CUST_ID " sends property CustomerId to column CUST_ID; with no matching
                    ' key FirstOrDefault gives Nothing.
                    lcValue = poMapping.Where(Function(x) x.Key.Trim.Equals(loProperty.Name.Trim, StringComparison.InvariantCultureIgnoreCase)). _
                                        Select(Function(x) x.Value). _
                                        FirstOrDefault
                End If

                ' Unmapped properties, or ones mapped to an empty value, go to a column of the
                ' same name, so the table must have it.
                If String.IsNullOrEmpty(lcValue) Then
                    poSQLBulkCopy.ColumnMappings.Add(loProperty.Name, loProperty.Name)
                Else
                    poSQLBulkCopy.ColumnMappings.Add(loProperty.Name, lcValue.Trim)
                End If

                ' Create Datatable
                loResult.Columns.Add(loProperty.Name, If(Nullable.GetUnderlyingType(loProperty.PropertyType), loProperty.PropertyType))
            Next

            '-- Copy value for table
            Dim loDataValues(loProperties.Length - 1) As Object
            ' One value array is refilled for every item; Rows.Add copies the values into the new
            ' row, so reusing the array does not change earlier rows.
            For Each loItem In poList
                For lnCount = 0 To loDataValues.Length - 1
                    ' Index lnCount lines up with the column added for the same property, because
                    ' both loops walk loProperties in the same order.
                    loDataValues(lnCount) = loProperties(lnCount).GetValue(loItem)
                Next

                loResult.Rows.Add(loDataValues)
            Next

            '-- Execute bulk insert
            poSQLBulkCopy.WriteToServer(loResult)
        Catch ex As Exception
            loException.Add(ex)
        End Try

        '-- Throw error if any
        loException.ThrowExceptionIfErrors()
    End Sub
#End Region
#End Region

#Region "Get Connection"
    ''' <summary>
    ''' Resolves a configured connection name into a connection string with its password decrypted,
    ''' plus the provider name. A blank name means the default entry, and every result is cached for
    ''' this instance.
    ''' </summary>
    Public Function GetConnectionAttribute(Optional ByVal pcConnectionName As String = "") As R_ConnectionAttribute

        Dim loResult As R_ConnectionAttribute
        Dim loEx As New R_Common.R_Exception

        Try
            If String.IsNullOrWhiteSpace(pcConnectionName) Then
                pcConnectionName = DEFAULT_CONNECTION_NAME
            Else
                pcConnectionName = pcConnectionName.Trim
            End If

            ' On a cache hit the same cached object is returned every time; only a miss reads the
            ' configuration.
            If Not _ConnectionAttributes.ContainsKey(pcConnectionName) Then
                Dim loConfig As Object = ConfigurationManager.GetSection("SollaniaSectionGroup/R_DBSection")

                If (loConfig Is Nothing) Then
                    ' A missing section records error EBC008 with the section path appended;
                    ' nothing is cached, so the next call reads the configuration again.
                    loEx.Add("EBC008", R_ExternalException.R_GetMessageError("EBC008").Trim() + " (SollaniaSectionGroup/R_DBSection)")
                Else
                    Dim loConnection As R_DBConfig = DirectCast(loConfig, R_DBSection).R_DBConfigs(pcConnectionName)
                    Dim lcConStr As String = loConnection.ConnectionString
                    ' The string is split on ';' and the password segment is the first one
                    ' starting with the configured keyword, ignoring case. Example:
                    ' "Server=s;Pwd=XYZ" with keyword "Pwd" picks "Pwd=XYZ". The keyword therefore
                    ' must not also be the start of an earlier segment's key.
                    Dim laConStr() As String = lcConStr.Split(";")
                    Dim lcPwdKeyword As String = loConnection.KeywordForPassword.Trim
                    Dim lcConPwd As String = laConStr.Where(Function(x) x.StartsWith(loConnection.KeywordForPassword.Trim, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()

                    If (lcConPwd Is Nothing) Then
                        ' No segment with the keyword records EBC010 for this connection name.
                        loEx.Add("EBC010", R_ExternalException.R_GetMessageError("EBC010").Trim() + " (Connection " + pcConnectionName.Trim + ")")
                    Else
                        ' "Pwd=abc=" gives "abc=", everything after the first '='. A segment with
                        ' no '=' is decrypted as a whole.
                        Dim laConPwd() As String = lcConPwd.Split(New Char() {"="c}, 2)
                        Dim lcPwd As String
                        Dim llDecrypted As Boolean = False

                        If laConPwd.Count > 1 Then
                            lcPwd = laConPwd(1)
                        Else
                            lcPwd = laConPwd(0)
                        End If

                        Try
                            ' A decrypt failure records EBC011 and leaves llDecrypted False, so
                            ' nothing is built or cached for this name.
                            lcPwd = R_Common.R_Utility.Decrypt(lcPwd.Trim, KEY_SALT)
                            llDecrypted = True
                        Catch ex As Exception
                            loEx.Add("EBC011", R_ExternalException.R_GetMessageError("EBC011").Trim() + " (Connection " + pcConnectionName.Trim + ")")
                        End Try

                        If llDecrypted Then
                            ' The segment is rebuilt as keyword=plain text, dropping any spaces
                            ' the original had around the value.
                            lcPwd = lcPwdKeyword.Trim & "=" & lcPwd.Trim

                            loResult = New R_ConnectionAttribute
                            ' Replace swaps every occurrence of the original segment's text in the
                            ' full string, not only the password segment itself.
                            loResult.ConnectionString = loConnection.ConnectionString.Replace(lcConPwd, lcPwd)
                            loResult.Provider = loConnection.ProviderName

                            ' Only fully resolved entries reach the cache, so failed names are
                            ' retried on each call.
                            _ConnectionAttributes.Add(pcConnectionName, loResult)
                        End If
                    End If
                End If

            Else
                loResult = _ConnectionAttributes(pcConnectionName)
            End If
        Catch ex As Exception
            loEx.Add(ex)
        End Try

        ' When any error was recorded this throws, so the Return below is reached only with a
        ' built or cached result.
        loEx.ThrowExceptionIfErrors()

        Return loResult

    End Function

    Public Function GetCommandTimeoutDefault() As Integer
        Return _CommandTimeout
    End Function

    Private Function GetConnectionString() As String

        ' Always the default entry, whatever name the caller used elsewhere.
        Return GetConnectionAttribute(DEFAULT_CONNECTION_NAME).ConnectionString

    End Function

    Private Function GetProvider() As String

        Return GetConnectionAttribute(DEFAULT_CONNECTION_NAME).Provider

    End Function

    ''' <summary>
    ''' Create Connection
    ''' </summary>
    ''' <param name="pcProvider">Provider Name</param>
    ''' <param name="pcConnectionString">Connection String</param>
    ''' <returns>Connection Object</returns>
    Public Function GetConnection(ByVal pcProvider As String, ByVal pcConnectionString As String) As Common.DbConnection
        ' Builds a connection from a provider invariant name and a connection string. The
        ' connection string and provider each fall back to the default entry on their own when
        ' blank. It then tries to create a session log temp table, which opens the connection.
        Dim lcInsertLogTable As String
        Dim lcCompanyId As String
        Dim lcConStr As String
        Dim lcProgramId As String
        Dim lcPrv As String
        Dim lcUserName As String
        Dim lcLogStatement As String
        Dim lcUserId As String

        Dim llErr As New R_Common.R_Exception
        Dim loResult As Common.DbConnection = Nothing

        Try
            '-- Create Connection
            lcConStr = pcConnectionString.Trim

            ' Example: a provider given with a blank string uses the default entry's string
            ' together with the given provider.
            If String.IsNullOrEmpty(lcConStr) Then
                lcConStr = GetConnectionString()
            End If

            lcPrv = pcProvider.Trim

            If String.IsNullOrEmpty(lcPrv) Then
                lcPrv = GetProvider()
            End If

            ' GetFactory throws when the provider name is not registered; that error is collected
            ' and rethrown below.
            loResult = DbProviderFactories.GetFactory(lcPrv).CreateConnection()
            loResult.ConnectionString = lcConStr

            '#Region "Insert temp table #__LogTable, if don't exist in tempdb"
            Try
                ' Everything in this inner block, including a Trim on a missing context value, is
                ' swallowed, so a connection is returned even when logging fails.
                lcCompanyId = R_Common.R_Context._GetInternalContext("COMPANY_ID")
                lcUserId = R_Common.R_Context._GetInternalContext("USER_ID")
                lcUserName = R_Common.R_Context._GetInternalContext("USER_NAME")

                lcProgramId = R_Common.R_Context._GetInternalContext("PROGRAM_ID")

                lcInsertLogTable = "IF (OBJECT_ID('tempdb..#__LogTable') is null) select CCOMPANY_ID='{0}', CUSER_ID='{1}', CPROGRAM_ID='{2}', CUSER_NAME='{3}' into #__LogTable"

                ' Single quotes are doubled so each value stays inside its SQL string literal.
                lcLogStatement = String.Format(lcInsertLogTable, lcCompanyId.Trim.Replace("'", "''"), lcUserId.Trim.Replace("'", "''"), lcProgramId.Trim.Replace("'", "''"), lcUserName.Trim.Replace("'", "''"))
                ' This opens the connection and leaves it open, so callers usually receive an open
                ' connection. The local temp table lives for that session, and the IF creates it
                ' only when the session lacks it.
                SqlExecNonQuery(lcLogStatement, loResult, False)
            Catch ex As Exception

            End Try
            '#End Region
        Catch ex As Exception
            llErr.Add(ex)
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Create Connection
    ''' </summary>
    ''' <param name="poConnectionAttribute">Connection Attribute</param>
    ''' <returns>Connection Object</returns>
    Public Function GetConnection(ByVal poConnectionAttribute As R_ConnectionAttribute) As Common.DbConnection
        ' Null values become empty strings so the Trim calls in the other overload do not throw;
        ' empty values then fall back to the default entry.
        Dim lcConStr As String = IIf(String.IsNullOrEmpty(poConnectionAttribute.ConnectionString), "", poConnectionAttribute.ConnectionString)
        Dim lcPrv As String = IIf(String.IsNullOrEmpty(poConnectionAttribute.Provider), "", poConnectionAttribute.Provider)

        Return GetConnection(lcPrv, lcConStr)
    End Function

    ''' <summary>
    ''' Create Connection
    ''' </summary>
    ''' <param name="pcConnectionName">Connection string reference name</param>
    ''' <returns>Connection Object</returns>
    Public Function GetConnection(Optional ByVal pcConnectionName As String = "") As Common.DbConnection
        ' Name, then attributes, then connection; a blank name resolves to the default entry.
        Return GetConnection(GetConnectionAttribute(pcConnectionName))
    End Function
#End Region

#Region "Get Command"
    ''' <summary>
    ''' Create Command Object
    ''' </summary>
    ''' <param name="pcProvider">Provider Name</param>
    ''' <param name="pnCommandTimeout">Command Timeout in seconds</param>
    ''' <returns>Command Object</returns>
    Public Function GetCommand(Optional ByVal pcProvider As String = "", Optional ByVal pnCommandTimeout As Integer = Nothing) As Common.DbCommand
        ' Creates a command that is not yet bound to any connection, with the timeout rule shared
        ' by the other helpers; a blank provider uses the default entry's provider.
        Dim lcPrv As String
        Dim llErr As New R_Common.R_Exception
        Dim loResult As Common.DbCommand = Nothing

        Try
            '-- Create Command
            lcPrv = pcProvider.Trim

            If String.IsNullOrEmpty(lcPrv) Then
                lcPrv = GetProvider()
            End If

            loResult = DbProviderFactories.GetFactory(lcPrv).CreateCommand()
            loResult.CommandTimeout = IIf(pnCommandTimeout > 0, pnCommandTimeout, _CommandTimeout)

        Catch ex As Exception
            llErr.Add(ex)
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult

    End Function


#End Region

#Region "GetParameter"
    ''' <summary>
    ''' Creates a provider-specific parameter so its type matches the commands made for the same
    ''' provider; a blank provider uses the default entry's provider.
    ''' </summary>
    Public Function GetParameter(Optional ByVal pcProvider As String = "") As System.Data.Common.DbParameter
        Dim lcPrv As String
        Dim llErr As New R_Common.R_Exception
        Dim loResult As Common.DbParameter = Nothing

        Try
            ' Create Parameter

            lcPrv = pcProvider.Trim

            If String.IsNullOrEmpty(lcPrv) Then
                lcPrv = GetProvider()
            End If

            loResult = DbProviderFactories.GetFactory(lcPrv).CreateParameter()
        Catch ex As Exception
            llErr.Add(ex)
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult

    End Function
#End Region

#Region "Sql Exec Query"
    ''' <summary>
    ''' Exec Query Statement
    ''' </summary>
    ''' <param name="pcStatement">Query statement</param>
    ''' <param name="poDbConnection">Connection object</param>
    ''' <param name="plAutoCloseConnection">Auto close & dispose connection parameter</param>
    ''' <param name="pnCommandTimeout">Command timeout in seconds</param>
    ''' <returns>Return as DataTable</returns>
    Public Function SqlExecQuery(ByVal pcStatement As String, Optional ByVal poDbConnection As Common.DbConnection = Nothing, Optional ByVal plAutoCloseConnection As Boolean = True, Optional ByVal pnCommandTimeout As Integer = Nothing) As DataTable
        ' Runs a statement and returns all rows. When no connection is passed, one is made from
        ' the default entry, and with the default plAutoCloseConnection of True it is closed
        ' afterwards.
        Dim llErr As New R_Common.R_Exception
        Dim loResult As DataTable = Nothing

        Try
            Dim loDbConnection As Common.DbConnection
            Dim loDbCommand As Common.DbCommand

            '-- Create Connection
            If poDbConnection Is Nothing Then
                loDbConnection = GetConnection()
            Else
                loDbConnection = poDbConnection
            End If

            '-- Create Command
            loDbCommand = loDbConnection.CreateCommand()
            loDbCommand.CommandTimeout = IIf(pnCommandTimeout > 0, pnCommandTimeout, _CommandTimeout)

            '-- Set Statement
            loDbCommand.CommandText = pcStatement

            '-- Execute Query
            loResult = SqlExecQuery(loDbConnection, loDbCommand, plAutoCloseConnection)

        Catch ex As Exception
            llErr.Add(ex)
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Exec Query Command
    ''' </summary>
    ''' <param name="poDbConnection">Connection Object</param>
    ''' <param name="poDbCommand">Command Object</param>
    ''' <param name="plAutoCloseConnection">Auto close & dispose connection parameter</param>
    ''' <returns>Return as DataTable</returns>
    Public Function SqlExecQuery(ByVal poDbConnection As Common.DbConnection, _
                                 ByVal poDbCommand As Common.DbCommand, _
                                 Optional ByVal plAutoCloseConnection As Boolean = False) As DataTable

        ' Here plAutoCloseConnection defaults to False, so the caller keeps ownership of the
        ' connection unless asking otherwise.
        Dim llErr As New R_Common.R_Exception
        Dim loResult As New DataTable
        Dim lrResult As Common.DbDataReader = Nothing

        Try
            ' Binding the command to the connection here means commands from GetCommand, which
            ' have no connection, can be passed in.
            poDbCommand.Connection = poDbConnection

            '-- Open Connection
            If poDbConnection.State <> Data.ConnectionState.Open Then
                poDbConnection.Open()
            End If

            lrResult = poDbCommand.ExecuteReader()
            ' The reader is fully loaded into the DataTable before the Finally block closes
            ' anything.
            loResult.Load(lrResult, LoadOption.OverwriteChanges)
        Catch ex As Exception
            llErr.Add(ex)
            ' The SQL text is attached to the entry just added, which is the last one in the list.
            llErr.ErrorList(llErr.ErrorList.Count - 1).ErrorDetails.Add(New R_Common.R_ErrorDetail("02", "Sql Command=" & poDbCommand.CommandText))
        Finally
            ' The reader is closed before the connection so the connection can be closed cleanly.
            If Not lrResult Is Nothing Then
                If Not lrResult.IsClosed Then
                    lrResult.Close()
                End If
            End If

            ' Close and Dispose run only when auto-close is asked for and the connection is not
            ' already closed.
            If plAutoCloseConnection Then
                If Not poDbConnection Is Nothing Then
                    If Not poDbConnection.State = ConnectionState.Closed Then
                        poDbConnection.Close()
                        poDbConnection.Dispose()
                    End If
                End If
            End If
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult
    End Function
#End Region

#Region "Sql Exec Non Query"
    ''' <summary>
    ''' Exec Non Query Statement
    ''' </summary>
    ''' <param name="pcStatement">Query statement</param>
    ''' <param name="poDbConnection">Connection object</param>
    ''' <param name="plAutoCloseConnection">Auto close & dispose connection parameter</param>
    ''' <param name="pnCommandTimeout">Command timeout</param>
    ''' <returns>Return count of rows affacted</returns>
    Public Function SqlExecNonQuery(ByVal pcStatement As String, _
                                    Optional ByVal poDbConnection As Common.DbConnection = Nothing, _
                                    Optional ByVal plAutoCloseConnection As Boolean = True, _
                                    Optional ByVal pnCommandTimeout As Integer = Nothing) As Integer
        ' Same flow as SqlExecQuery, but returns the affected row count instead of rows.
        Dim llErr As New R_Common.R_Exception
        Dim lnResult As Integer

        Try
            Dim loDbConnection As Common.DbConnection
            Dim loDbCommand As Common.DbCommand

            '-- Create Connection
            If poDbConnection Is Nothing Then
                loDbConnection = GetConnection()
            Else
                loDbConnection = poDbConnection
            End If

            '-- Create Command
            loDbCommand = loDbConnection.CreateCommand()
            loDbCommand.CommandText = pcStatement
            loDbCommand.CommandTimeout = IIf(pnCommandTimeout > 0, pnCommandTimeout, _CommandTimeout)

            '-- Execute Query
            lnResult = SqlExecNonQuery(loDbConnection, loDbCommand, plAutoCloseConnection)

        Catch ex As Exception
            llErr.Add(ex)
        End Try

        llErr.ThrowExceptionIfErrors()

        Return lnResult
    End Function

    ''' <summary>
    ''' Exec Non Query Command
    ''' </summary>
    ''' <param name="poDbConnection">Connection object</param>
    ''' <param name="poDbCommand">Command object</param>
    ''' <param name="plAutoCloseConnection">Auto close & dispose connection parameter</param>
    ''' <returns>Return count of rows affected</returns>
    Public Function SqlExecNonQuery(ByVal poDbConnection As Common.DbConnection, _
                                    ByVal poDbCommand As Common.DbCommand, _
                                    Optional ByVal plAutoCloseConnection As Boolean = False) As Integer

        ' Returns what ExecuteNonQuery reports; for statements that change no rows this is -1.
        Dim llErr As New R_Common.R_Exception
        Dim lnResult As Integer

        Try
            poDbCommand.Connection = poDbConnection

            '-- Open Connection
            If poDbConnection.State <> Data.ConnectionState.Open Then
                poDbConnection.Open()
            End If

            lnResult = poDbCommand.ExecuteNonQuery()
        Catch ex As Exception
            llErr.Add(ex)
            ' The SQL text is attached to the error just added, so the rethrown exception shows
            ' which statement failed.
            llErr.ErrorList(llErr.ErrorList.Count - 1).ErrorDetails.Add(New R_Common.R_ErrorDetail("02", "Sql Command=" & poDbCommand.CommandText))
        Finally
            ' Cleanup runs on success and failure alike, so a failed statement still closes an
            ' owned connection.
            If plAutoCloseConnection Then
                If Not poDbConnection Is Nothing Then
                    If Not poDbConnection.State = ConnectionState.Closed Then
                        poDbConnection.Close()
                        poDbConnection.Dispose()
                    End If
                End If
            End If
        End Try

        llErr.ThrowExceptionIfErrors()

        Return lnResult
    End Function
#End Region

#Region "Sql Exec Object Query"
    ''' <summary>
    ''' Exec Object Query
    ''' </summary>
    ''' <typeparam name="E">Return type parameter</typeparam>
    ''' <param name="pcStatement">Query statement</param>
    ''' <param name="poParams">Parameters</param>
    ''' <returns>Return result based on type parameter</returns>
    Public Function SqlExecObjectQuery(Of E)(ByVal pcStatement As String, ByVal ParamArray poParams As Object()) As List(Of E)
        ' Always uses a new default connection and closes it afterwards, with the instance
        ' timeout.
        Dim llErr As New R_Common.R_Exception
        Dim loResult As List(Of E) = Nothing

        Try
            loResult = SqlExecObjectQuery(Of E)(pcStatement, GetConnection(), True, GetCommandTimeoutDefault(), poParams)
        Catch ex As Exception
            llErr.Add(ex)
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Exec Object Query
    ''' </summary>
    ''' <typeparam name="E">Return type parameter</typeparam>
    ''' <param name="pcStatement">Query statement</param>
    ''' <param name="poDbConnection">Connection object</param>
    ''' <param name="plAutoCloseConnection">Auto close & dispose connection parameter</param>
    ''' <param name="poParams">Parameters</param>
    ''' <returns>Return result based on type parameter</returns>
    Public Function SqlExecObjectQuery(Of E)(ByVal pcStatement As String, ByVal poDbConnection As Common.DbConnection, ByVal plAutoCloseConnection As Boolean, ByVal ParamArray poParams As Object()) As List(Of E)
        Dim llErr As New R_Common.R_Exception
        Dim loResult As List(Of E) = Nothing

        Try
            ' Passes the instance timeout, so this overload ignores no caller value but gives the
            ' caller no timeout choice.
            loResult = SqlExecObjectQuery(Of E)(pcStatement, poDbConnection, plAutoCloseConnection, GetCommandTimeoutDefault(), poParams)
        Catch ex As Exception
            llErr.Add(ex)
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult
    End Function

    ''' <summary>
    ''' Exec Object Query
    ''' </summary>
    ''' <typeparam name="E">Return type parameter</typeparam>
    ''' <param name="pcStatement">Query statement</param>
    ''' <param name="poDbConnection">Connection object</param>
    ''' <param name="plAutoCloseConnection">Auto close & dispose connection parameter</param>
    ''' <param name="pnCommandTimeout">Command timeout</param>
    ''' <param name="poParams">Parameters</param>
    ''' <returns>Return result based on type parameter</returns>
    Public Function SqlExecObjectQuery(Of E)(ByVal pcStatement As String, _
                                             ByVal poDbConnection As Common.DbConnection, _
                                             ByVal plAutoCloseConnection As Boolean, _
                                             ByVal pnCommandTimeout As Integer, _
                                             ByVal ParamArray poParams As Object()) As List(Of E)
        ' Runs a typed query through LINQ to SQL. Result columns are mapped to members of E by
        ' name, and poParams fill {0}, {1} placeholders in the statement as command parameters.
        Dim llErr As New R_Common.R_Exception
        Dim loResult As List(Of E)

        Try
            ' A caller may pass Nothing explicitly for the ParamArray, which is turned into an
            ' empty array here.
            If poParams Is Nothing Then
                poParams = New Object() {}
            End If

            '-- Open Connection
            If poDbConnection.State <> Data.ConnectionState.Open Then
                poDbConnection.Open()
            End If

            ' The DataContext uses the already opened connection that the caller passed in.
            Dim loDbContext As New DataContext(poDbConnection)
            ' The timeout is used as given, with no fallback to the instance default for zero,
            ' unlike the other helpers.
            loDbContext.CommandTimeout = pnCommandTimeout
            ' ToList reads every row now; a lazy sequence would be enumerated only after the
            ' Finally block had closed the connection.
            loResult = loDbContext.ExecuteQuery(Of E)(pcStatement, poParams).ToList()
        Catch ex As Exception
            llErr.Add(ex)
            ' The SQL text is attached to the error just added so it is visible when rethrown.
            llErr.ErrorList(llErr.ErrorList.Count - 1).ErrorDetails.Add(New R_Common.R_ErrorDetail("02", "Sql Command=" & pcStatement))
        Finally
            If plAutoCloseConnection Then
                If Not poDbConnection Is Nothing Then
                    If Not poDbConnection.State = ConnectionState.Closed Then
                        poDbConnection.Close()
                        poDbConnection.Dispose()
                    End If
                End If
            End If
        End Try

        llErr.ThrowExceptionIfErrors()

        Return loResult
    End Function
#End Region

End Class

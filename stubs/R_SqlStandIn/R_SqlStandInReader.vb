' Stand-in for SQL Server, which can't be had here: a reader over Mono.Data.Sqlite's that gives
' typed reads as SQL Server would. SQLite keeps the storage class of each value, so a text '1'
' (as in the UNION of R_LoadPivotTemplateList) must still read as a bit or an integer.

Public Class R_SqlStandInReader
    Inherits DbDataReader

    Private ReadOnly _Reader As SqliteDataReader

    Public Sub New(ByVal poReader As SqliteDataReader)
        _Reader = poReader
    End Sub

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return _Reader.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return _Reader.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return _Reader.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return _Reader.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return _Reader.RecordsAffected
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Sub Close()
        _Reader.Close()
    End Sub

    Public Overrides Function Read() As Boolean
        Return _Reader.Read()
    End Function

    Public Overrides Function NextResult() As Boolean
        Return _Reader.NextResult()
    End Function

    Public Overrides Function GetSchemaTable() As DataTable
        Return _Reader.GetSchemaTable()
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return _Reader.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Return _Reader.GetOrdinal(name)
    End Function

    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return _Reader.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return _Reader.GetFieldType(ordinal)
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        Return _Reader.GetValue(ordinal)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Return _Reader.GetValues(values)
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return _Reader.IsDBNull(ordinal)
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me)
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Return _Reader.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Return _Reader.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        Return _Reader.GetGuid(ordinal)
    End Function

    ''' <summary>
    ''' A number kept as text is read as its number.
    ''' </summary>
    Private Function _Number(ByVal ordinal As Integer) As Object
        Dim loValue As Object = _Reader.GetValue(ordinal)
        ' Text is parsed as a Decimal with the invariant culture, so a text '1' reads as 1 and the
        ' getters below convert it. Convert throws when the value does not fit the target type.
        ' SqlDataReader's typed getters do no conversion and throw InvalidCastException when the
        ' column is of another type.
        Return If(TypeOf loValue Is String, Decimal.Parse(CStr(loValue), Globalization.CultureInfo.InvariantCulture), loValue)
    End Function

    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        Return Convert.ToBoolean(_Number(ordinal))
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(_Number(ordinal))
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(_Number(ordinal))
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(_Number(ordinal))
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(_Number(ordinal))
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return Convert.ToDecimal(_Number(ordinal))
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(_Number(ordinal))
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(_Number(ordinal))
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        Return Convert.ToChar(_Reader.GetValue(ordinal))
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        ' Any value is turned into text with the invariant culture, whereas
        ' SqlDataReader.GetString throws InvalidCastException for a column that is not a string.
        Return Convert.ToString(_Reader.GetValue(ordinal), Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Return Convert.ToDateTime(_Reader.GetValue(ordinal), Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

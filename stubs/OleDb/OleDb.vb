' Stand-in for System.Data.OleDb, compiled in only when not building on Windows: Mono has no OLE DB (its
' OleDbConnection throws NotImplementedException and an OleDbCommand kills the process when it is finalized).
' The program's only provider is SQLOLEDB, so these classes hand on to System.Data.SqlClient with the
' Data Source and Initial Catalog of the OLE DB connection string, signing in with Integrated Security.
' Only the members the program calls are here.
Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Inner As New SqlClient.SqlConnection

        ''' <summary>The OLE DB form, e.g. "Provider=SQLOLEDB.1;...;Initial Catalog=db;Data Source=server;".</summary>
        Public Property ConnectionString As String

        Public Sub Open()
            Dim given As New Common.DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            ' Any other OLE DB keyword, such as User ID, Password or Connect Timeout, is dropped
            ' here, whereas the real OleDbConnection passes every keyword on to its provider.
            Dim sql As New SqlClient.SqlConnectionStringBuilder With {
                .DataSource = given("Data Source").ToString(),
                .InitialCatalog = given("Initial Catalog").ToString(),
                .IntegratedSecurity = True}
            Inner.ConnectionString = sql.ConnectionString
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Friend ReadOnly Inner As New SqlClient.SqlCommand

        Public Property Connection As OleDbConnection

        Public Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(value As String)
                Inner.CommandText = value
            End Set
        End Property

        Public Property CommandTimeout As Integer
            Get
                Return Inner.CommandTimeout
            End Get
            Set(value As Integer)
                Inner.CommandTimeout = value
            End Set
        End Property

        ''' <summary>The SqlCommand on the connection's SqlConnection, ready to run.</summary>
        Friend Function Prepared() As SqlClient.SqlCommand
            ' With Connection left unset, this throws NullReferenceException, whereas the real
            ' OleDbCommand throws InvalidOperationException, saying the Connection property has
            ' not been initialized.
            Inner.Connection = Connection.Inner
            Return Inner
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Prepared().ExecuteReader())
        End Function

        Public Function ExecuteScalar() As Object
            Return Prepared().ExecuteScalar()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        ''' <summary>Like the real one, opens a closed connection for the fill and closes it again.</summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Using adapter As New SqlClient.SqlDataAdapter(SelectCommand.Prepared())
                Return adapter.Fill(dataTable)
            End Using
        End Function
    End Class

    ''' <summary>A DbDataReader over the SqlDataReader, so rows read through IDataRecord as with the ODBC reader.</summary>
    Public Class OleDbDataReader
        Inherits Common.DbDataReader

        Private ReadOnly r As SqlClient.SqlDataReader

        Friend Sub New(reader As SqlClient.SqlDataReader)
            r = reader
        End Sub

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return r(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return r(name)
            End Get
        End Property
        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return r.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return r.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return r.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return r.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return r.RecordsAffected
            End Get
        End Property

        Public Overrides Sub Close()
            r.Close()
        End Sub
        Public Overrides Function Read() As Boolean
            Return r.Read()
        End Function
        Public Overrides Function NextResult() As Boolean
            Return r.NextResult()
        End Function
        Public Overrides Function GetSchemaTable() As DataTable
            Return r.GetSchemaTable()
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return CType(r, IEnumerable).GetEnumerator()
        End Function
        Public Overrides Function GetName(ordinal As Integer) As String
            Return r.GetName(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return r.GetOrdinal(name)
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return r.GetDataTypeName(ordinal)
        End Function
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return r.GetFieldType(ordinal)
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return r.IsDBNull(ordinal)
        End Function
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return r.GetValue(ordinal)
        End Function
        Public Overrides Function GetValues(values() As Object) As Integer
            Return r.GetValues(values)
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return r.GetString(ordinal)
        End Function
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return r.GetBoolean(ordinal)
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return r.GetByte(ordinal)
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return r.GetChar(ordinal)
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return r.GetDateTime(ordinal)
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return r.GetDecimal(ordinal)
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return r.GetDouble(ordinal)
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return r.GetFloat(ordinal)
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return r.GetGuid(ordinal)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return r.GetInt16(ordinal)
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return r.GetInt32(ordinal)
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return r.GetInt64(ordinal)
        End Function
    End Class

End Namespace

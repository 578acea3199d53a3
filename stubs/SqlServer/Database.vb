' Part of the stand-in for SQL Server (used only because no SQL Server can be had on this machine):
' one SQLite file per catalog, statements run one at a time and read fully into memory.

''' <summary>The outcome of one statement: its columns and rows (Nothing when it returns none) and its row count.</summary>
Class StatementResult
    Public Columns As List(Of Column)
    Public Rows As New List(Of Object())
    ''' <summary>Rows affected or returned; -1 when the statement reports none (DDL).</summary>
    Public Count As Integer = -1
    ''' <summary>The TDS "current command" of the DONE token: SELECT C1, INSERT C3, DELETE C4, UPDATE C5.</summary>
    Public Command As Integer
End Class

Class Database
    Public Shared DataDir As String
    Public Shared SchemaFile As String
    Private Shared ReadOnly opened As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

    Public ReadOnly Name As String
    Private ReadOnly cn As SqliteConnection

    ''' <summary>The database of a catalog, its file made (and the schema script run in it) on first use.</summary>
    Shared Function Open(catalog As String) As Database
        If catalog.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse catalog.StartsWith(".") Then
            Throw New ArgumentException("Not a usable database name.")
        End If
        SyncLock opened
            Dim db As Database = Nothing
            If opened.TryGetValue(catalog, db) Then Return db
            Dim file = Path.Combine(DataDir, catalog & ".db")
            Dim isNew = Not IO.File.Exists(file)
            db = New Database(catalog, file)
            If isNew AndAlso SchemaFile IsNot Nothing Then
                Dim errorText As String = Nothing
                db.Run(IO.File.ReadAllText(SchemaFile), Nothing, errorText)
                If errorText IsNot Nothing Then Console.Error.WriteLine("Schema script failed in " & catalog & ": " & errorText)
            End If
            opened(catalog) = db
            Return db
        End SyncLock
    End Function

    Private Sub New(catalog As String, file As String)
        Name = catalog
        cn = New SqliteConnection("Data Source=" & file)
        cn.Open()
        ' WAL and NORMAL sync keep row-by-row inserts fast; sqlite_sequence is made at once so that
        ' IDENT_CURRENT can read it before the first identity table exists.
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "PRAGMA journal_mode=WAL; PRAGMA synchronous=NORMAL; " &
                "CREATE TABLE IF NOT EXISTS standin_seq (id INTEGER PRIMARY KEY AUTOINCREMENT); DROP TABLE standin_seq;"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Runs each statement of a batch; stops at the first error, whose text goes to errorText.
    ''' Connections to the same database take turns, one batch at a time.
    ''' </summary>
    Function Run(batch As String, params As Dictionary(Of String, Object), ByRef errorText As String) As List(Of StatementResult)
        Dim results As New List(Of StatementResult)
        SyncLock cn
            For Each statement In TSql.Split(batch)
                Try
                    results.Add(RunStatement(TSql.Rewrite(statement), params))
                Catch ex As Exception
                    errorText = ex.Message
                    Exit For
                End Try
            Next
        End SyncLock
        Return results
    End Function

    Private Function RunStatement(sql As String, params As Dictionary(Of String, Object)) As StatementResult
        Dim result As New StatementResult
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            If params IsNot Nothing Then                ' bound under the SQL's own spelling, found without regard to case
                For Each param In Regex.Matches(sql, "@\w+").Select(Function(x) x.Value).Distinct()
                    Dim value As Object = Nothing
                    If params.TryGetValue(param, value) Then cmd.Parameters.AddWithValue(param, value)
                Next
            End If
            Using r = cmd.ExecuteReader()
                Dim verb = Regex.Match(sql, "^\s*(\w+)").Groups(1).Value.ToUpperInvariant()
                If r.FieldCount = 0 Then
                    Select Case verb
                        Case "INSERT" : result.Command = &HC3
                        Case "DELETE" : result.Command = &HC4
                        Case "UPDATE" : result.Command = &HC5
                    End Select
                    If result.Command <> 0 Then result.Count = r.RecordsAffected
                    Return result
                End If
                result.Command = &HC1
                result.Columns = New List(Of Column)
                Dim declared(r.FieldCount - 1) As String
                For i = 0 To r.FieldCount - 1
                    result.Columns.Add(New Column With {.Name = r.GetName(i), .Kind = ColKind.NVarChar})
                    Try
                        declared(i) = r.GetDataTypeName(i).ToLowerInvariant()
                    Catch ex As InvalidOperationException
                    End Try
                Next
                Dim raw As New List(Of Object())
                While r.Read()
                    Dim values(r.FieldCount - 1) As Object
                    r.GetValues(values)
                    raw.Add(values)
                End While
                Dim schema = If(declared.Any(Function(d) d = "decimal" OrElse d = "numeric"), r.GetSchemaTable(), Nothing)
                For i = 0 To result.Columns.Count - 1
                    SetKind(result.Columns(i), declared(i), raw, i, schema)
                Next
                For Each values In raw
                    For i = 0 To values.Length - 1
                        values(i) = Convert(result.Columns(i), values(i))
                    Next
                    result.Rows.Add(values)
                Next
                result.Count = result.Rows.Count
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' A column's type: its declared type where it has one, else the types of its values
    ''' (whole numbers as int, or bigint when one does not fit, like COUNT(*) in SQL Server).
    ''' </summary>
    Private Sub SetKind(c As Column, declared As String, rows As List(Of Object()), i As Integer, schema As DataTable)
        Select Case declared
            Case "int", "smallint", "tinyint" : c.Kind = ColKind.Int
            Case "bigint" : c.Kind = ColKind.BigInt
            Case "bit" : c.Kind = ColKind.Bit
            Case "float", "double" : c.Kind = ColKind.Float
            Case "datetime", "datetime2", "date", "smalldatetime" : c.Kind = ColKind.DateTime
            Case "decimal", "numeric", "money", "smallmoney"
                c.Kind = ColKind.Dec
                c.Scale = If(declared.Contains("money"), 4, DeclaredScale(schema.Rows(i)))
            Case "char", "varchar", "nchar", "nvarchar", "text", "ntext", "uniqueidentifier" : c.Kind = ColKind.NVarChar
            Case "binary", "varbinary", "image" : c.Kind = ColKind.Binary
            Case Else                                   ' no declared type, or SQLite's own INTEGER/REAL/BLOB
                Dim values = rows.Select(Function(v) v(i)).Where(Function(v) v IsNot DBNull.Value).ToList()
                If values.Any(Function(v) TypeOf v Is String) Then
                    c.Kind = ColKind.NVarChar
                ElseIf values.Any(Function(v) TypeOf v Is Byte()) Then
                    c.Kind = ColKind.Binary
                ElseIf values.Any(Function(v) TypeOf v Is Double) OrElse (values.Count = 0 AndAlso declared = "real") Then
                    c.Kind = ColKind.Float
                ElseIf values.Count = 0 AndAlso declared <> "integer" Then
                    c.Kind = ColKind.NVarChar
                Else
                    c.Kind = If(values.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), ColKind.Int, ColKind.BigInt)
                End If
        End Select
        If c.Kind = ColKind.NVarChar Then c.IsMax = rows.Any(Function(v) TypeOf v(i) Is String AndAlso CStr(v(i)).Length > 4000)
        If c.Kind = ColKind.Binary Then c.IsMax = rows.Any(Function(v) TypeOf v(i) Is Byte() AndAlso CType(v(i), Byte()).Length > 8000)
    End Sub

    ''' <summary>The scale in a column's full declared type, e.g. 2 for decimal(18,2); 0 when it has none.</summary>
    Private Function DeclaredScale(info As DataRow) As Integer
        Using cmd = cn.CreateCommand()
            cmd.CommandText = "SELECT type FROM pragma_table_info(@t) WHERE name = @c COLLATE NOCASE"
            cmd.Parameters.AddWithValue("@t", info("BaseTableName").ToString())
            cmd.Parameters.AddWithValue("@c", info("BaseColumnName").ToString())
            Dim m = Regex.Match(If(cmd.ExecuteScalar(), "").ToString(), ",\s*(\d+)\s*\)")
            Return If(m.Success, CInt(m.Groups(1).Value), 0)
        End Using
    End Function

    ''' <summary>A stored value as the .NET type its column is sent as.</summary>
    Private Shared Function Convert(c As Column, v As Object) As Object
        If v Is DBNull.Value Then Return v
        Select Case c.Kind
            Case ColKind.Int : Return CInt(v)
            Case ColKind.BigInt : Return CLng(v)
            Case ColKind.Bit : Return CBool(v)
            Case ColKind.Float : Return CDbl(v)
            Case ColKind.Dec : Return Math.Round(CDec(v), c.Scale)
            Case ColKind.DateTime
                Dim d As Date
                If TypeOf v Is String AndAlso Date.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
                Throw New FormatException("Conversion failed when converting date and/or time from character string.")
            Case ColKind.Binary : Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(v.ToString()))
            Case Else : Return If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), System.Convert.ToString(v, CultureInfo.InvariantCulture))
        End Select
    End Function
End Class

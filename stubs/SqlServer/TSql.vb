' Part of the stand-in for SQL Server (used only because no SQL Server can be had on this machine):
' the one place where T-SQL that this project sends and SQLite lacks is rewritten for SQLite.
' Everything else is handed to SQLite as it is.

Module TSql
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase

    ''' <summary>Splits a batch at semicolons outside quotes, brackets and comments, dropping comments and empty statements.</summary>
    Function Split(batch As String) As List(Of String)
        Dim parts As New List(Of String), sb As New StringBuilder, i = 0
        While i < batch.Length
            Dim c = batch(i), nextChar = If(i + 1 < batch.Length, batch(i + 1), ChrW(0))
            If c = "'"c OrElse c = """"c OrElse c = "["c Then
                Dim close = If(c = "["c, "]"c, c), j = i + 1
                While j < batch.Length AndAlso Not (batch(j) = close AndAlso (j + 1 >= batch.Length OrElse batch(j + 1) <> close))
                    j += If(batch(j) = close, 2, 1)
                End While
                j = Math.Min(j, batch.Length - 1)
                sb.Append(batch, i, j - i + 1)
                i = j + 1
            ElseIf c = "-"c AndAlso nextChar = "-"c Then
                While i < batch.Length AndAlso batch(i) <> vbLf : i += 1 : End While
            ElseIf c = "/"c AndAlso nextChar = "*"c Then
                Dim e = batch.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(e < 0, batch.Length, e + 2)
                sb.Append(" "c)
            ElseIf c = ";"c Then
                parts.Add(sb.ToString()) : sb.Clear() : i += 1
            Else
                sb.Append(c) : i += 1
            End If
        End While
        parts.Add(sb.ToString())
        Return parts.Where(Function(p) p.Trim() <> "").ToList()
    End Function

    ''' <summary>Rewrites one statement; string literals are set aside first so that nothing here changes them.</summary>
    Function Rewrite(sql As String) As String
        Dim literals As New List(Of String)
        sql = Regex.Replace(sql, "(\bN)?'(?:[^']|'')*'", Function(m)
                                                             literals.Add(m.Value.TrimStart("N"c, "n"c))
                                                             Return ChrW(1) & (literals.Count - 1) & ChrW(2)
                                                         End Function)
        sql = Regex.Replace(sql, "\b(n?var(?:char|binary))\s*\(\s*max\s*\)", "$1", Opts)
        ' An identity column becomes SQLite's autoincrement key; a PRIMARY KEY constraint on that same
        ' column goes (with or without the comma before it), as do CLUSTERED/NONCLUSTERED elsewhere.
        Dim identity = Regex.Match(sql, "\[?(\w+)\]?\s+(?:big)?int\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(?:\s+NOT\s+NULL)?(?:\s+PRIMARY\s+KEY(?:\s+(?:NON)?CLUSTERED)?)?", Opts)
        If identity.Success Then
            sql = sql.Remove(identity.Index, identity.Length).Insert(identity.Index, "[" & identity.Groups(1).Value & "] INTEGER PRIMARY KEY AUTOINCREMENT")
            sql = Regex.Replace(sql, ",?\s*CONSTRAINT\s+\[?\w+\]?\s+PRIMARY\s+KEY(?:\s*(?:NON)?CLUSTERED)?\s*\(\s*\[?" & identity.Groups(1).Value & "\]?(?:\s+(?:ASC|DESC))?\s*\)", "", Opts)
        End If
        sql = Regex.Replace(sql, "\s+(?:NON)?CLUSTERED\b", "", Opts)
        ' Text columns compare and sort without regard to case, as with SQL Server's default collation.
        If Regex.IsMatch(sql, "^\s*CREATE\s+TABLE\b", Opts) Then
            sql = Regex.Replace(sql, "(?<=[\]\w]\s+)(?:n?(?:var)?char|n?text)\b(?:\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", Opts)
        End If
        ' SQL Server names indexes per table, SQLite per database: the table name is put in front.
        sql = Regex.Replace(sql, "\bCREATE\s+(UNIQUE\s+)?INDEX\s+\[?(\w+)\]?\s+ON\s+\[?(\w+)\]?", "CREATE $1INDEX [$3_$2] ON [$3]", Opts)
        ' TOP n / TOP (n) of the outer SELECT becomes LIMIT n at the end.
        Dim top = Regex.Match(sql, "^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*(?:\(\s*(@?\w+)\s*\)|(@?\w+))", Opts)
        If top.Success Then sql = top.Groups(1).Value & sql.Substring(top.Length).TrimEnd() & " LIMIT " & top.Groups(2).Value & top.Groups(3).Value
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", Opts)
        sql = Regex.Replace(sql, "\bLEN\s*\(", "LENGTH(", Opts)
        ' IDENT_CURRENT: the table's last identity, its seed (1) before any row, NULL when there is no such table.
        sql = Regex.Replace(sql, "\bIDENT_CURRENT\s*\(\s*(\x01\d+\x02|@\w+)\s*\)",
            "(SELECT CASE WHEN EXISTS (SELECT 1 FROM sqlite_master WHERE type = 'table' AND name = $1 COLLATE NOCASE) " &
            "THEN IFNULL((SELECT seq FROM sqlite_sequence WHERE name = $1 COLLATE NOCASE), 1) END)", Opts)
        sql = Regex.Replace(sql, "\bINFORMATION_SCHEMA\.TABLES\b",
            "(SELECT name COLLATE NOCASE AS TABLE_NAME, 'dbo' AS TABLE_SCHEMA, 'BASE TABLE' AS TABLE_TYPE " &
            "FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%')", Opts)
        Return Regex.Replace(sql, "\x01(\d+)\x02", Function(m) literals(CInt(m.Groups(1).Value)))
    End Function
End Module

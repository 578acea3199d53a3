' Stand-in for SQL Server, used only because no SQL Server can be had on this machine (Linux/Mono).
' It speaks the part of TDS that Mono's System.Data.SqlClient uses (pre-login without encryption,
' login taking whatever Integrated Security sends, SQL batches, sp_executesql) and hands every
' statement to SQLite: one database file <data>/<Initial Catalog>.db per catalog.
' Usage: SqlServerStandIn --port N --data DIR [--schema FILE]

Module Program
    Function Main(args As String()) As Integer
        Dim port = 14330, dataDir = "data", schema As String = Nothing
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : dataDir = args(i + 1)
                Case "--schema" : schema = args(i + 1)
            End Select
        Next
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
        Directory.CreateDirectory(dataDir)
        Database.DataDir = dataDir
        Database.SchemaFile = schema
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port & ", databases in " & Path.GetFullPath(dataDir))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module

''' <summary>One client connection: reads TDS messages and answers each in full before reading the next.</summary>
Class TdsSession
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private db As Database
    Private packetSize As Integer = 4096
    Private packetId As Byte

    Sub New(c As TcpClient)
        client = c
        stream = c.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreLoginReply())
                    Case &H10 : Login(msg)
                    Case 1 : Execute(Encoding.Unicode.GetString(msg, HeadersLength(msg), msg.Length - HeadersLength(msg)), Nothing, False)
                    Case 3 : Rpc(msg)
                    Case 6
                        Dim w As New TokenWriter
                        w.Done(&HFD, &H20, 0, 0)              ' attention: everything was already sent
                        Send(w)
                    Case Else
                        Dim w As New TokenWriter
                        w.SqlError(50000, "The SQL Server stand-in does not handle TDS message type " & type & ".")
                        w.Done(&HFD, 2, 0, 0)
                        Send(w)
                End Select
            Loop
        Catch ex As Exception
            If Not (TypeOf ex Is IOException OrElse TypeOf ex Is SocketException) Then Console.Error.WriteLine("Connection dropped: " & ex.ToString())
        Finally
            client.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the end-of-message bit; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return Nothing
            type = header(0)
            Dim data((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadFully(data) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFully(buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>Sends a tabular result (packet type 4), split into packets of the agreed size.</summary>
    Private Sub Send(w As TokenWriter)
        Dim data = w.ToArray()
        Dim pos = 0
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, packetId, 0}
            packetId = CByte((packetId + 1) And &HFF)
            stream.Write(header, 0, 8)
            stream.Write(data, pos, n)
            pos += n
        Loop Until pos >= data.Length
        stream.Flush()
    End Sub

    Private Shared Function HeadersLength(msg As Byte()) As Integer
        Return BitConverter.ToInt32(msg, 0)
    End Function

    ''' <summary>PRELOGIN answer: version 15.0.2000, encryption not supported, no instance, no MARS.</summary>
    Private Function PreLoginReply() As TokenWriter
        Dim options = {New Byte() {0, 15, 0, 7, 208, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {4, 0}}
        Dim w As New TokenWriter
        Dim offset = options.Length * 5 + 1
        For Each o In options
            w.Write(o(0))
            w.WriteBE(offset)
            w.WriteBE(o.Length - 1)
            offset += o.Length - 1
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            w.Write(o, 1, o.Length - 1)
        Next
        Return w
    End Function

    ''' <summary>
    ''' LOGIN7: picks the database from Initial Catalog and the packet size. The SSPI (NTLM) token
    ''' of Integrated Security is taken unchecked: LOGINACK follows at once, which the client accepts.
    ''' </summary>
    Private Sub Login(m As Byte())
        Dim requested = BitConverter.ToInt32(m, 8)
        Dim catalog = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2)
        If catalog = "" Then catalog = "master"
        Try
            db = Database.Open(catalog)
        Catch ex As Exception
            Dim w As New TokenWriter
            w.SqlError(4060, "Cannot open database """ & catalog & """ requested by the login. " & ex.Message, 11)
            w.Done(&HFD, 2, 0, 0)
            Send(w)
            Return
        End Try
        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
        Send(LoginReply())                                                       ' one packet, whatever the size
    End Sub

    ''' <summary>Database, collation and packet size changes, LOGINACK (TDS 7.4, version 15.0.2000) and DONE.</summary>
    Private Function LoginReply() As TokenWriter
        Dim w As New TokenWriter
        w.EnvChange(1, Encoding.Unicode.GetBytes(db.Name), Encoding.Unicode.GetBytes("master"), True)
        w.EnvChange(7, TokenWriter.Collation, New Byte() {}, False)
        w.EnvChange(4, Encoding.Unicode.GetBytes(packetSize.ToString()), Encoding.Unicode.GetBytes("4096"), True)
        Dim name = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length + 4))
        w.Write(New Byte() {1, &H74, 0, 0, 4, CByte(name.Length \ 2)})
        w.Write(name)
        w.Write(New Byte() {15, 0, 7, 208})
        w.Done(&HFD, 0, 0, 0)
        Return w
    End Function

    ''' <summary>RPC: only sp_executesql (by id 10 or by name), whose first two parameters are the SQL and its declarations.</summary>
    Private Sub Rpc(m As Byte())
        Dim p = HeadersLength(m)
        Dim nameLength = BitConverter.ToUInt16(m, p) : p += 2
        Dim procName = "sp_executesql"
        If nameLength = &HFFFF Then
            If BitConverter.ToUInt16(m, p) <> 10 Then procName = "#" & BitConverter.ToUInt16(m, p)
            p += 2
        Else
            procName = Encoding.Unicode.GetString(m, p, nameLength * 2) : p += nameLength * 2
        End If
        p += 2                                                                   ' option flags
        Dim values As New List(Of Object)
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            While p < m.Length AndAlso m(p) <> &H80 AndAlso m(p) <> &HFF      ' one RPC per message
                Dim name = Encoding.Unicode.GetString(m, p + 1, m(p) * 2) : p += 1 + m(p) * 2
                p += 1                                                           ' status flags
                Dim value = TokenWriter.ReadParameter(m, p)
                values.Add(value)
                If values.Count > 2 Then params(name) = value
            End While
        Catch ex As NotSupportedException
            Dim w As New TokenWriter
            w.SqlError(50000, ex.Message)
            w.Done(&HFE, 2, 0, 0)
            Send(w)
            Return
        End Try
        If Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            Dim w As New TokenWriter
            w.SqlError(2812, "Could not find stored procedure '" & procName & "'.")
            w.Done(&HFE, 2, 0, 0)
            Send(w)
            Return
        End If
        Execute(CStr(values(0)), params, True)
    End Sub

    ''' <summary>Runs a batch and sends its result sets, row counts and any error (which ends the batch).</summary>
    Private Sub Execute(sql As String, params As Dictionary(Of String, Object), inProc As Boolean)
        Dim errorText As String = Nothing
        Dim results = db.Run(sql, params, errorText)
        Dim w As New TokenWriter
        Dim doneToken = If(inProc, &HFF, &HFD)
        For i = 0 To results.Count - 1
            Dim r = results(i)
            If r.Columns IsNot Nothing Then
                w.ColMetadata(r.Columns)
                For Each row In r.Rows
                    w.Row(r.Columns, row)
                Next
            End If
            Dim more = inProc OrElse i < results.Count - 1 OrElse errorText IsNot Nothing
            w.Done(doneToken, If(more, 1, 0) Or If(r.Count >= 0, &H10, 0), r.Command, Math.Max(r.Count, 0))
        Next
        If errorText IsNot Nothing Then
            w.SqlError(50000, errorText)
            w.Done(doneToken, If(inProc, 3, 2), 0, 0)
        ElseIf results.Count = 0 AndAlso Not inProc Then
            w.Done(&HFD, 0, 0, 0)
        End If
        If inProc Then
            w.Write(CByte(&H79)) : w.Write(If(errorText Is Nothing, 0, 1))   ' return status
            w.Done(&HFE, If(errorText Is Nothing, 0, 2), 0, 0)
        End If
        Send(w)
    End Sub
End Class

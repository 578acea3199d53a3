' Part of the stand-in for SQL Server (used only because no SQL Server can be had on this machine):
' the TDS tokens it sends and the typed RPC parameters it reads.

''' <summary>Column types of a result set, each sent as its nullable TDS type.</summary>
Enum ColKind
    Int
    BigInt
    Bit
    Dec
    Float
    DateTime
    NVarChar
    Binary
End Enum

Class Column
    Public Name As String
    Public Kind As ColKind
    Public Scale As Integer
    ''' <summary>True when some value is too long for nvarchar(4000)/varbinary(8000): sent as (max).</summary>
    Public IsMax As Boolean
End Class

''' <summary>Builds the token stream of one answer (little-endian, as TDS wants except in headers).</summary>
Class TokenWriter
    Inherits BinaryWriter

    ''' <summary>SQL_Latin1_General_CP1_CI_AS.</summary>
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private Shared ReadOnly Epoch As New Date(1900, 1, 1)

    Sub New()
        MyBase.New(New MemoryStream)
    End Sub

    Function ToArray() As Byte()
        Return CType(BaseStream, MemoryStream).ToArray()
    End Function

    Sub WriteBE(value As Integer)
        Write(CByte((value >> 8) And &HFF))
        Write(CByte(value And &HFF))
    End Sub

    Sub BVarChar(s As String)
        If s.Length > 255 Then s = s.Substring(0, 255)
        Write(CByte(s.Length))
        Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Done(token As Integer, status As Integer, command As Integer, count As Long)
        Write(CByte(token))
        Write(CUShort(status))
        Write(CUShort(command))
        Write(count)
    End Sub

    Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte(), isText As Boolean)
        Dim d = If(isText, 2, 1)
        Write(CByte(&HE3))
        Write(CUShort(1 + 2 + newValue.Length + oldValue.Length))
        Write(type)
        Write(CByte(newValue.Length \ d)) : Write(newValue)
        Write(CByte(oldValue.Length \ d)) : Write(oldValue)
    End Sub

    Sub SqlError(number As Integer, message As String, Optional severity As Byte = 16)
        Dim text = Encoding.Unicode.GetBytes(message)
        Dim server = Encoding.Unicode.GetBytes("SQLSTANDIN")
        Write(CByte(&HAA))
        Write(CUShort(4 + 1 + 1 + 2 + text.Length + 1 + server.Length + 1 + 4))
        Write(number)
        Write(CByte(1))
        Write(severity)
        Write(CUShort(text.Length \ 2)) : Write(text)
        Write(CByte(server.Length \ 2)) : Write(server)
        Write(CByte(0))
        Write(1)
    End Sub

    Sub ColMetadata(cols As List(Of Column))
        Write(CByte(&H81))
        Write(CUShort(cols.Count))
        For Each c In cols
            Write(0)                                                  ' user type
            ' Every column is flagged nullable here, while SQL Server reports each column's own
            ' nullability.
            Write(CUShort(1))                                         ' nullable
            Select Case c.Kind
                Case ColKind.Int : Write(New Byte() {&H26, 4})
                Case ColKind.BigInt : Write(New Byte() {&H26, 8})
                Case ColKind.Bit : Write(New Byte() {&H68, 1})
                ' Decimals always go out as precision 38 and length 17, whereas SQL Server sends
                ' the column's declared precision and the length that goes with it.
                Case ColKind.Dec : Write(New Byte() {&H6A, 17, 38, CByte(c.Scale)})
                Case ColKind.Float : Write(New Byte() {&H6D, 8})
                Case ColKind.DateTime : Write(New Byte() {&H6F, 8})
                Case ColKind.NVarChar
                    ' Text columns are declared as nvarchar(4000) or nvarchar(max) whatever their
                    ' real length, unlike SQL Server, which sends the declared length.
                    Write(CByte(&HE7)) : Write(If(c.IsMax, &HFFFFUS, 8000US)) : Write(Collation)
                Case ColKind.Binary
                    Write(CByte(&HA5)) : Write(If(c.IsMax, &HFFFFUS, 8000US))
            End Select
            BVarChar(c.Name)
        Next
    End Sub

    ''' <summary>One ROW token; values are already of the column's .NET type, or DBNull.</summary>
    Sub Row(cols As List(Of Column), values As Object())
        Write(CByte(&HD1))
        For i = 0 To cols.Count - 1
            Dim c = cols(i), v = values(i)
            If v Is DBNull.Value Then
                If c.IsMax Then
                    Write(ULong.MaxValue)
                ElseIf c.Kind = ColKind.NVarChar OrElse c.Kind = ColKind.Binary Then
                    Write(UShort.MaxValue)
                Else
                    Write(CByte(0))
                End If
                Continue For
            End If
            Select Case c.Kind
                Case ColKind.Int : Write(CByte(4)) : Write(CInt(v))
                Case ColKind.BigInt : Write(CByte(8)) : Write(CLng(v))
                Case ColKind.Bit : Write(CByte(1)) : Write(CByte(If(CBool(v), 1, 0)))
                Case ColKind.Float : Write(CByte(8)) : Write(CDbl(v))
                Case ColKind.DateTime
                    Dim d = CDate(v)
                    Dim ticks = CInt(Math.Round((d - d.Date).TotalMilliseconds * 0.3))
                    Write(CByte(8)) : Write((d.Date - Epoch).Days) : Write(ticks)
                Case ColKind.Dec
                    Dim d = CDec(v)
                    Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale))))
                    Write(CByte(17)) : Write(CByte(If(d < 0, 0, 1)))
                    Write(bits(0)) : Write(bits(1)) : Write(bits(2)) : Write(0)
                Case Else
                    Dim bytes = If(c.Kind = ColKind.NVarChar, Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte()))
                    If c.IsMax Then
                        Write(CULng(bytes.Length))
                        If bytes.Length > 0 Then Write(bytes.Length) : Write(bytes)
                        Write(0)
                    Else
                        Write(CUShort(bytes.Length)) : Write(bytes)
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter (TYPE_INFO and value) at p, moving p past it. Returns what SQLite
    ''' stores: Long for integers and bits, Double for decimal, money and float, text
    ''' 'yyyy-MM-dd HH:mm:ss.fff' for dates, String, Byte() or DBNull.
    ''' </summary>
    Shared Function ReadParameter(m As Byte(), ByRef p As Integer) As Object
        Dim type = m(p) : p += 1
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24                   ' INTN BITN FLTN MONEYN DATETIMN GUID
                p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                p += n
                Dim s = p - n
                Select Case type
                    Case &H26 : Return If(n = 1, CLng(m(s)), If(n = 2, CLng(BitConverter.ToInt16(m, s)), If(n = 4, CLng(BitConverter.ToInt32(m, s)), BitConverter.ToInt64(m, s))))
                    Case &H68 : Return If(m(s) <> 0, 1L, 0L)
                    Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(m, s)), BitConverter.ToDouble(m, s))
                    ' Money becomes a Double here, so it need not keep the exact four decimal
                    ' places that SQL Server's money type holds.
                    Case &H6E : Return If(n = 4, BitConverter.ToInt32(m, s), (CLng(BitConverter.ToInt32(m, s)) << 32) Or BitConverter.ToUInt32(m, s + 4)) / 10000.0
                    Case &H24 : Return New Guid(m.Skip(s).Take(16).ToArray()).ToString().ToUpperInvariant()
                    Case Else
                        If n = 4 Then Return DateText(Epoch.AddDays(BitConverter.ToUInt16(m, s)).AddMinutes(BitConverter.ToUInt16(m, s + 2)))
                        Return DateText(Epoch.AddDays(BitConverter.ToInt32(m, s)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, s + 4) / 0.3)))
                End Select
            Case &H6A, &H6C                                           ' DECIMALN NUMERICN
                Dim scale = m(p + 2) : p += 3
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                Dim mag(15) As Byte
                Array.Copy(m, p + 1, mag, 0, n - 1)
                Dim d As New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), m(p) = 0, scale)
                p += n
                ' Decimal and numeric parameters are turned into Double here, where SQL Server
                ' keeps them as exact decimals.
                Return CDbl(d)
            Case &H28, &H2A                                           ' DATEN DATETIME2N
                Dim scale = 0
                If type = &H2A Then scale = m(p) : p += 1
                Dim n = m(p) : p += 1
                If n = 0 Then Return DBNull.Value
                Dim timeLength = n - 3, units = 0L
                For i = timeLength - 1 To 0 Step -1
                    units = units * 256 + m(p + i)
                Next
                Dim days = m(p + timeLength) Or (CInt(m(p + timeLength + 1)) << 8) Or (CInt(m(p + timeLength + 2)) << 16)
                p += n
                ' DateText keeps only milliseconds, so datetime2 values lose the finer precision
                ' that SQL Server would store.
                Return DateText(New Date(1, 1, 1).AddDays(days).AddTicks(units * CLng(Math.Pow(10, 7 - scale))))
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD                   ' NVARCHAR VARCHAR NCHAR CHAR VARBINARY BINARY
                Dim max = BitConverter.ToUInt16(m, p) : p += 2
                If type <> &HA5 AndAlso type <> &HAD Then p += 5      ' collation
                Dim bytes As Byte()
                If max = &HFFFF Then
                    bytes = ReadPlp(m, p)
                    If bytes Is Nothing Then Return DBNull.Value
                Else
                    Dim n = BitConverter.ToUInt16(m, p) : p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    bytes = m.Skip(p).Take(n).ToArray() : p += n
                End If
                Return Decode(type, bytes)
            Case &H63, &H23, &H22                                     ' NTEXT TEXT IMAGE
                p += 4
                If type <> &H22 Then p += 5
                Dim n = BitConverter.ToInt32(m, p) : p += 4
                If n < 0 Then Return DBNull.Value
                Dim bytes = m.Skip(p).Take(n).ToArray() : p += n
                Return Decode(type, bytes)
        End Select
        ' Other parameter types, such as time, datetimeoffset or table-valued parameters, are
        ' refused here, though SQL Server accepts them.
        Throw New NotSupportedException("The SQL Server stand-in does not take parameters of TDS type 0x" & type.ToString("X2") & ".")
    End Function

    Private Shared Function ReadPlp(m As Byte(), ByRef p As Integer) As Byte()
        Dim total = BitConverter.ToUInt64(m, p) : p += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim n = BitConverter.ToInt32(m, p) : p += 4
            If n = 0 Then Return data.ToArray()
            data.Write(m, p, n) : p += n
        Loop
    End Function

    Private Shared Function Decode(type As Byte, bytes As Byte()) As Object
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(bytes)
            ' Non-Unicode text is read as Latin-1 whatever collation the parameter carries, while
            ' SQL Server uses the collation's code page.
            Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(bytes)
            Case Else : Return bytes
        End Select
    End Function

    ''' <summary>The text form in which datetimes are stored, so that they sort and compare.</summary>
    Shared Function DateText(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Class

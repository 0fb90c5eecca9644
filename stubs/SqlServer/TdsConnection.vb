' Part of the SQL Server stand-in: one client connection speaking TDS 7.4 as Mono's SqlClient
' needs it (PRELOGIN without encryption, LOGIN7, SQL batches, sp_executesql RPCs), with every
' statement run on the SQLite file of the connection's current database.
Imports System.Globalization
Imports System.Net.Sockets

Public Class TdsConnection
    Private ReadOnly client As TcpClient
    Private ReadOnly net As NetworkStream
    Private con As SQLiteConnection
    Private loginDb As String
    Private currentDb As String

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly SingleByte As Encoding = GetSingleByte()

    Private Enum Kind
        Int
        Big
        Dec
        Flt
        Dtm
        Bit
        Text
    End Enum

    Sub New(c As TcpClient)
        client = c
        net = c.GetStream()
    End Sub

    Sub Serve()
        Try
            Do
                Dim type, status As Byte
                Dim msg As Byte() = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 ' PRELOGIN
                        Send(PreloginAnswer())
                    Case &H10 ' LOGIN7
                        If Not Login(msg) Then Exit Do
                    Case &H1, &H3 ' SQL batch, RPC
                        ' A pooled connection handed out again starts over in its login database.
                        If (status And &H8) <> 0 AndAlso currentDb <> loginDb Then OpenDb(loginDb)
                        ' Of the reset this flag asks for, only the database is restored here; SQL
                        ' Server also resets session options and drops the session's temporary
                        ' objects.
                        Send(If(type = &H1, Batch(msg), Rpc(msg)))
                    Case &H6 ' attention: the answer was already sent whole
                        Send(Done(&H20, 0))
                    Case Else
                        Exit Do
                End Select
            Loop
        Catch ex As Exception
            ' A closed socket or a request the stand-in cannot read ends this connection only.
        Finally
            If con IsNot Nothing Then con.Dispose()
            client.Close()
        End Try
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        status = 0
        Do
            Dim head As Byte() = ReadExact(8)
            If head Is Nothing Then Return Nothing
            type = head(0)
            status = status Or head(1)
            Dim data As Byte() = ReadExact(head(2) * 256 + head(3) - 8)
            If data Is Nothing Then Return Nothing
            body.Write(data, 0, data.Length)
            If (head(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = net.Read(buf, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return buf
    End Function

    ''' <summary>
    ''' One answer as packets of type 4 of at most 4096 bytes, the last one marked end of message.
    ''' </summary>
    Private Sub Send(payload As Byte())
        Dim offset As Integer = 0
        Dim id As Integer = 1
        Do
            Dim n As Integer = Math.Min(4096 - 8, payload.Length - offset)
            Dim last As Boolean = offset + n >= payload.Length
            Dim head As Byte() = {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(id And &HFF), 0}
            net.Write(head, 0, 8)
            net.Write(payload, offset, n)
            offset += n
            id += 1
            If last Then Exit Do
        Loop
        net.Flush()
    End Sub
#End Region

#Region "Login"
    Private Function PreloginAnswer() As Byte()
        Dim b As New TdsBuffer
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS: token, offset, length.
        Dim lengths As Integer() = {6, 1, 1, 0, 1}
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            b.U8(i) : b.U8(offset >> 8) : b.U8(offset) : b.U8(0) : b.U8(lengths(i))
            offset += lengths(i)
        Next
        b.U8(&HFF)
        b.Bytes({15, 0, 7, 208, 0, 0})
        b.U8(2) : b.U8(0) : b.U8(0)
        Return b.ToArray()
    End Function

    Private Function Login(msg As Byte()) As Boolean
        ' Only the database name is read from LOGIN7. User name and password are not checked, so
        ' any login whose database file exists succeeds; SQL Server rejects wrong credentials.
        Dim at As Integer = BitConverter.ToUInt16(msg, 68)
        Dim chars As Integer = BitConverter.ToUInt16(msg, 70)
        Dim name As String = If(chars = 0, "master", Encoding.Unicode.GetString(msg, at, chars * 2))
        If Not OpenDb(name) Then
            Send(Failure("Cannot open database """ & name & """ requested by the login. The login failed.", 4060))
            Return False
        End If
        loginDb = name
        Dim b As New TdsBuffer
        EnvChange(b, 1, name, "master")
        Dim c As New TdsBuffer
        c.U8(7) : c.U8(Collation.Length) : c.Bytes(Collation) : c.U8(0)
        b.Token(&HE3, c)
        Dim ack As New TdsBuffer
        ack.U8(1) : ack.Bytes({&H74, 0, 0, 4}) : ack.BVarChar("SQL Server stand-in") : ack.Bytes({15, 0, 7, 208})
        b.Token(&HAD, ack)
        ' The packet size is always reported as 4096 whatever the client asked for, while SQL
        ' Server can agree to the size the client requests.
        EnvChange(b, 4, "4096", "4096")
        b.Bytes(Done(0, 0))
        Send(b.ToArray())
        Return True
    End Function

    Private Shared Sub EnvChange(b As TdsBuffer, type As Integer, newValue As String, oldValue As String)
        Dim e As New TdsBuffer
        e.U8(type) : e.BVarChar(newValue) : e.BVarChar(oldValue)
        b.Token(&HE3, e)
    End Sub

    Private Function OpenDb(name As String) As Boolean
        Dim file As String = DbFile(name)
        If file Is Nothing OrElse Not IO.File.Exists(file) Then Return False
        If con IsNot Nothing Then con.Dispose()
        con = New SQLiteConnection("Data Source=" & file & ";Version=3;FailIfMissing=True;Default Timeout=10;")
        con.Open()
        currentDb = name
        Return True
    End Function
#End Region

#Region "Requests"
    Private Function Batch(msg As Byte()) As Byte()
        Dim skip As Integer = BitConverter.ToInt32(msg, 0) ' ALL_HEADERS counts itself
        Return Execute(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), New Dictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' sp_executesql: @stmt, @params, then the values, of which NVARCHAR and VARCHAR are bound.
    ''' </summary>
    Private Function Rpc(msg As Byte()) As Byte()
        Dim p As Integer = BitConverter.ToInt32(msg, 0)
        Dim nameLength As Integer = BitConverter.ToUInt16(msg, p)
        ' The procedure id or name is skipped, so every RPC is run as sp_executesql, while SQL
        ' Server runs the procedure it names.
        p += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2 ' procedure id or name, option flags
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While p < msg.Length
            Dim pname As String = Encoding.Unicode.GetString(msg, p + 1, msg(p) * 2)
            p += 1 + msg(p) * 2 + 1 ' name, status
            Dim type As Byte = msg(p)
            If type <> &HE7 AndAlso type <> &HA7 Then
                ' Parameters of other types, which SQL Server accepts, end the whole request with
                ' an error here.
                Return Failure("The stand-in binds NVARCHAR and VARCHAR parameters only (type 0x" & type.ToString("X2") & ").")
            End If
            Dim maxLength As Integer = BitConverter.ToUInt16(msg, p + 1)
            p += 1 + 2 + 5 ' type, max length, collation
            Dim raw As Byte()
            If maxLength = &HFFFF Then
                raw = ReadPlp(msg, p)
            Else
                Dim n As Integer = BitConverter.ToUInt16(msg, p)
                p += 2
                raw = Nothing
                If n <> &HFFFF Then
                    raw = New Byte(n - 1) {}
                    Array.Copy(msg, p, raw, 0, n)
                    p += n
                End If
            End If
            Dim value As Object = DBNull.Value
            If raw IsNot Nothing Then value = If(type = &HE7, Encoding.Unicode.GetString(raw), SingleByte.GetString(raw))
            values.Add(New KeyValuePair(Of String, Object)(pname, value))
        End While
        Dim binds As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each kv In values.Skip(2)
            binds(kv.Key) = kv.Value
        Next
        Return Execute(CStr(values(0).Value), binds)
    End Function

    Private Shared Function ReadPlp(msg As Byte(), ByRef p As Integer) As Byte()
        Dim total As ULong = BitConverter.ToUInt64(msg, p)
        p += 8
        If total = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n As Integer = BitConverter.ToInt32(msg, p)
            p += 4
            If n = 0 Then Exit Do
            ms.Write(msg, p, n)
            p += n
        Loop
        Return ms.ToArray()
    End Function

    Private Function Execute(sql As String, binds As Dictionary(Of String, Object)) As Byte()
        Dim b As New TdsBuffer
        Try
            Dim m As Match = UseRx.Match(sql)
            While m.Success
                Dim name As String = Unbracket(m.Groups(1).Value)
                Dim was As String = currentDb
                If Not OpenDb(name) Then Return Failure("Database '" & name & "' does not exist. Make sure that the name is entered correctly.", 911)
                EnvChange(b, 1, name, was)
                sql = sql.Substring(m.Length)
                m = UseRx.Match(sql)
            End While
            If sql.Trim() = "" Then
                b.Bytes(Done(0, 0))
            Else
                b.Bytes(If(DatabaseBatch(sql, binds), RunSQLite(ToSQLite(sql), binds)))
            End If
            Return b.ToArray()
        Catch ex As Exception
            ' Every SQLite failure comes back as error 50000 with SQLite's message, not with the
            ' number SQL Server would give for that failure.
            Return Failure(ex.Message.Replace(vbCrLf, ": ").Replace(vbLf, ": "))
        End Try
    End Function

    ''' <summary>
    ''' DROP (answers 1 after removing the file, 0 when there is none), ATTACH (the .MDF, a SQLite
    ''' file here, becomes the database) and ALTER DATABASE / AUTHORIZATION (accepted).
    ''' Nothing for any other batch.
    ''' </summary>
    Private Function DatabaseBatch(sql As String, binds As Dictionary(Of String, Object)) As Byte()
        Dim m As Match = DropRx.Match(sql)
        If m.Success Then
            Dim cond As String = m.Groups(1).Value
            Dim name As String = If(cond.StartsWith("@"), CStr(binds(cond)), cond.Substring(1, cond.Length - 2).Replace("''", "'"))
            Dim file As String = DbFile(name)
            Dim dropFile As String = DbFile(Unbracket(m.Groups(2).Value))
            Dim found As Boolean = file IsNot Nothing AndAlso IO.File.Exists(file)
            ' The file is deleted without checking whether another connection has this database
            ' open, a drop that SQL Server refuses.
            If found AndAlso dropFile IsNot Nothing Then IO.File.Delete(dropFile)
            Dim b As New TdsBuffer
            b.U8(&H81) : b.U16(1) : b.U32(0) : b.U16(1) : b.U8(&H26) : b.U8(4) : b.BVarChar("")
            b.U8(&HD1) : b.U8(4) : b.U32(If(found, 1, 0))
            b.Bytes(Done(&H10, 1, &HC1))
            Return b.ToArray()
        End If
        m = AttachRx.Match(sql)
        If m.Success Then
            Dim target As String = DbFile(Unbracket(m.Groups(1).Value))
            Dim mdf As String = m.Groups(2).Value.Replace("''", "'")
            If target Is Nothing OrElse Not IO.File.Exists(mdf) Then Return Failure("Unable to open the physical file """ & mdf & """.", 5120)
            ' The file is copied, so later changes go to the copy and never to the .MDF, whereas
            ' SQL Server attaches the file where it lies.
            IO.File.Copy(mdf, target, True)
            Return Done(0, 0)
        End If
        ' Accepted with no effect at all, while SQL Server applies the change.
        If AlterRx.IsMatch(sql) Then Return Done(0, 0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Every result set of the statement: COLMETADATA, ROWs, DONE (with DONE_MORE between sets);
    ''' a statement without results answers DONE with the rows it changed.
    ''' </summary>
    Private Function RunSQLite(sql As String, binds As Dictionary(Of String, Object)) As Byte()
        Dim sets As New List(Of Byte())
        Dim changed As Integer
        Using cmd As New SQLiteCommand(sql, con)
            For Each kv In binds
                cmd.Parameters.AddWithValue(kv.Key, kv.Value)
            Next
            Using r As SQLiteDataReader = cmd.ExecuteReader()
                Do
                    If r.FieldCount > 0 Then sets.Add(ResultSet(r))
                Loop While r.NextResult()
                changed = Math.Max(r.RecordsAffected, 0)
            End Using
        End Using
        If sets.Count = 0 Then Return Done(&H10, changed)
        Return JoinSets(sets)
    End Function

    Private Shared Function JoinSets(sets As List(Of Byte())) As Byte()
        Dim ms As New MemoryStream
        For i As Integer = 0 To sets.Count - 1
            Dim s As Byte() = sets(i)
            ' Each set ends with its DONE; all but the last say DONE_MORE (status byte at -12).
            If i < sets.Count - 1 Then s(s.Length - 12) = CByte(s(s.Length - 12) Or &H1)
            ms.Write(s, 0, s.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Function ResultSet(r As SQLiteDataReader) As Byte()
        Dim n As Integer = r.FieldCount
        Dim rows As New List(Of Object())
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            rows.Add(v)
        End While
        Dim kinds(n - 1) As Kind
        Dim prec(n - 1), scale(n - 1) As Integer
        Dim b As New TdsBuffer
        b.U8(&H81) : b.U16(n)
        For i As Integer = 0 To n - 1
            kinds(i) = KindOf(r.GetDataTypeName(i), rows, i, prec(i), scale(i))
            b.U32(0) : b.U16(1) ' user type, flags: nullable
            Select Case kinds(i)
                Case Kind.Int : b.U8(&H26) : b.U8(4)
                Case Kind.Big : b.U8(&H26) : b.U8(8)
                Case Kind.Dec : b.U8(&H6A) : b.U8(17) : b.U8(prec(i)) : b.U8(scale(i))
                Case Kind.Flt : b.U8(&H6D) : b.U8(8)
                Case Kind.Dtm : b.U8(&H6F) : b.U8(8)
                Case Kind.Bit : b.U8(&H68) : b.U8(1)
                Case Else : b.U8(&HE7) : b.U16(8000) : b.Bytes(Collation)
            End Select
            b.BVarChar(r.GetName(i))
        Next
        For Each row As Object() In rows
            b.U8(&HD1)
            For i As Integer = 0 To n - 1
                WriteValue(b, kinds(i), scale(i), row(i))
            Next
        Next
        b.Bytes(Done(&H10, rows.Count, &HC1))
        Return b.ToArray()
    End Function

    ''' <summary>
    ''' From the declared SQLite type; a computed column (no declared type) from its values.
    ''' </summary>
    Private Shared Function KindOf(declared As String, rows As List(Of Object()), col As Integer, ByRef prec As Integer, ByRef scale As Integer) As Kind
        Dim d As String = declared.ToUpperInvariant()
        If d.StartsWith("BIGINT") Then Return Kind.Big
        If d.Contains("INT") Then Return Kind.Int
        ' A MONEY column is sent as DECIMAL(19,4) unless it declares its own precision, not as SQL
        ' Server's money type.
        If d.StartsWith("DECIMAL") OrElse d.StartsWith("NUMERIC") OrElse d.StartsWith("MONEY") Then
            Dim m As Match = Regex.Match(d, "\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)")
            prec = If(m.Success, CInt(m.Groups(1).Value), If(d.StartsWith("MONEY"), 19, 18))
            scale = If(m.Success AndAlso m.Groups(2).Success, CInt(m.Groups(2).Value), If(d.StartsWith("MONEY"), 4, 0))
            prec = Math.Max(1, Math.Min(38, prec))
            scale = Math.Min(scale, prec)
            Return Kind.Dec
        End If
        If d.StartsWith("FLOAT") OrElse d.StartsWith("REAL") OrElse d.StartsWith("DOUBLE") Then Return Kind.Flt
        ' DATE, DATETIME2 and SMALLDATETIME columns are all sent as the 8-byte DATETIME, where SQL
        ' Server sends each in its own type, so a DATE value reaches the client with a time of
        ' midnight.
        If d.StartsWith("DATE") OrElse d.StartsWith("SMALLDATETIME") Then Return Kind.Dtm
        If d = "BIT" OrElse d.StartsWith("BOOL") Then Return Kind.Bit
        If d <> "" Then Return Kind.Text

        Dim types As New HashSet(Of Type)
        For Each row In rows
            If Not IsDBNull(row(col)) Then types.Add(row(col).GetType())
        Next
        If types.Count = 0 OrElse types.Contains(GetType(String)) OrElse types.Contains(GetType(Byte())) Then Return Kind.Text
        If types.All(Function(t) t Is GetType(DateTime)) Then Return Kind.Dtm
        If types.All(Function(t) t Is GetType(Boolean)) Then Return Kind.Bit
        If types.Contains(GetType(Double)) OrElse types.Contains(GetType(Single)) Then Return Kind.Flt
        If types.Contains(GetType(Decimal)) Then
            prec = 38 : scale = 10
            Return Kind.Dec
        End If
        If types.Any(Function(t) t IsNot GetType(Long) AndAlso t IsNot GetType(Integer)) Then Return Kind.Text
        Dim small As Boolean = rows.All(Function(row) IsDBNull(row(col)) OrElse (CLng(row(col)) >= Integer.MinValue AndAlso CLng(row(col)) <= Integer.MaxValue))
        Return If(small, Kind.Int, Kind.Big)
    End Function

    Private Shared Sub WriteValue(b As TdsBuffer, k As Kind, scale As Integer, v As Object)
        If IsDBNull(v) OrElse v Is Nothing Then
            If k = Kind.Text Then b.U16(&HFFFF) Else b.U8(0)
            Return
        End If
        Select Case k
            Case Kind.Int
                b.U8(4) : b.U32(Convert.ToInt32(v, CultureInfo.InvariantCulture))
            Case Kind.Big
                b.U8(8) : b.U64(Convert.ToInt64(v, CultureInfo.InvariantCulture))
            Case Kind.Dec
                Dim d As Decimal = Math.Round(Convert.ToDecimal(v, CultureInfo.InvariantCulture), scale, MidpointRounding.AwayFromZero)
                Dim x As Decimal = Math.Abs(d)
                For i As Integer = 1 To scale
                    x *= 10D
                Next
                x = Decimal.Truncate(x)
                b.U8(17) : b.U8(If(d < 0, 0, 1))
                For i As Integer = 1 To 16
                    b.U8(CInt(x Mod 256D))
                    x = Decimal.Truncate(x / 256D)
                Next
            Case Kind.Flt
                b.U8(8) : b.Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture)))
            Case Kind.Dtm
                Dim t As DateTime = Convert.ToDateTime(v, CultureInfo.InvariantCulture)
                b.U8(8) : b.U32((t.Date - New DateTime(1900, 1, 1)).Days)
                b.U32(CLng(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3)))
            Case Kind.Bit
                b.U8(1) : b.U8(If(Convert.ToBoolean(v, CultureInfo.InvariantCulture), 1, 0))
            Case Else
                Dim s As String
                If TypeOf v Is DateTime Then
                    s = CDate(v).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                ElseIf TypeOf v Is Byte() Then
                    s = BitConverter.ToString(CType(v, Byte())).Replace("-", "")
                Else
                    s = Convert.ToString(v, CultureInfo.InvariantCulture)
                End If
                Dim bytes As Byte() = Encoding.Unicode.GetBytes(s)
                ' Text longer than 8000 bytes (4000 UTF-16 units) is cut off here, while SQL
                ' Server sends NVARCHAR(MAX) values whole.
                Dim n As Integer = Math.Min(bytes.Length, 8000)
                b.U16(n) : b.Bytes(bytes.Take(n).ToArray())
        End Select
    End Sub
#End Region

#Region "Tokens"
    ''' <summary>
    ''' DONE: status (0x10 count, 0x01 more, 0x02 error, 0x20 attention), current command, rows.
    ''' </summary>
    Private Shared Function Done(status As Integer, rows As Long, Optional command As Integer = 0) As Byte()
        Dim b As New TdsBuffer
        b.U8(&HFD) : b.U16(status) : b.U16(command) : b.U64(rows)
        Return b.ToArray()
    End Function

    ''' <summary>
    ''' ERROR (class 16, or 11 for a database that cannot be opened) and DONE with the error flag, so
    ''' that SqlClient throws SqlException with the message.
    ''' </summary>
    Private Shared Function Failure(message As String, Optional number As Integer = 50000) As Byte()
        Dim e As New TdsBuffer
        e.U32(number) : e.U8(1) : e.U8(If(number = 4060, 11, 16))
        e.USVarChar(message) : e.BVarChar("SqlServerStandIn") : e.BVarChar("") : e.U32(1)
        Dim b As New TdsBuffer
        b.Token(&HAA, e)
        b.Bytes(Done(&H2, 0))
        Return b.ToArray()
    End Function

    Private Shared Function GetSingleByte() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch ex As Exception
            Return Encoding.GetEncoding(28591)
        End Try
    End Function
#End Region
End Class

''' <summary>
''' Little-endian writer for TDS tokens.
''' </summary>
Friend Class TdsBuffer
    Private ReadOnly ms As New MemoryStream

    Sub U8(v As Integer)
        ms.WriteByte(CByte(v And &HFF))
    End Sub

    Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub

    Sub U32(v As Long)
        For i As Integer = 0 To 3
            U8(CInt((v >> (8 * i)) And &HFF))
        Next
    End Sub

    Sub U64(v As Long)
        For i As Integer = 0 To 7
            U8(CInt((v >> (8 * i)) And &HFF))
        Next
    End Sub

    Sub Bytes(b As Byte())
        ms.Write(b, 0, b.Length)
    End Sub

    Sub BVarChar(s As String)
        U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub USVarChar(s As String)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>
    ''' A token with a 2-byte length before its body.
    ''' </summary>
    Sub Token(type As Integer, body As TdsBuffer)
        Dim data As Byte() = body.ToArray()
        U8(type) : U16(data.Length) : Bytes(data)
    End Sub

    Function ToArray() As Byte()
        Return ms.ToArray()
    End Function
End Class

' Stand-in for SQL Server that hands the work to SQLite.
' This file: the wire protocol (TDS, MS-TDS): packets, PRELOGIN, LOGIN7, SQL batches, RPC requests
' (sp_executesql and the schema's procedures) and the result tokens.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Serves one client connection of the TDS protocol over its TCP stream. Run reads whole messages,
''' reassembled from packets, and dispatches PRELOGIN, LOGIN7, SQL batch, RPC and attention by
''' packet type. Login opens the Catalog that later requests need; without it, Execute replies with
''' an error. Batch text and RPC calls are decoded into text and RpcParam values and run on a Batch
''' under the catalog's lock. The reply is assembled with TokenWriter and cut into packets by Send
''' at the negotiated packet size.
''' </summary>
Public Class RpcParam
    Public Name As String
    Public Value As Object
    Public IsOutput As Boolean
    Public IsDefault As Boolean   ' sent without a value (a parameter whose Value is Nothing)
End Class

Public Class TdsConnection
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private packetSize As Integer = 4096
    Private catalog As Catalog
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' Latin1_General_CI_AS, LCID 1033

    Public Sub New(client As TcpClient)
        Me.client = client
        client.NoDelay = True
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(msg)
                    Case &H1 : SqlBatch(msg)
                    Case &H3 : Rpc(msg)
                    Case &H6 ' attention: acknowledge (requests are answered before the next one is read)
                        Dim w As New TokenWriter()
                        w.Done(&HFD, &H20, 0)
                        Send(w)
                    Case Else
                        Throw New IOException("unsupported TDS packet type " & type)
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' the client went away
        Finally
            client.Close()
        End Try
    End Sub

    ' A message is one or more packets; the last has status bit 0x01 (EOM).
    ' (Status bit 0x08, RESETCONNECTION, needs nothing: no session state outlives a request here.)
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream()
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim len = (CInt(h(2)) << 8) Or h(3)
            ms.Write(ReadExact(len - 8), 0, len - 8)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = stream.Read(b, got, n - got)
            If k = 0 Then
                If got = 0 Then Return Nothing
                Throw New IOException("connection closed")
            End If
            got += k
        End While
        Return b
    End Function

    Private Sub Send(w As TokenWriter, Optional type As Byte = &H4)
        Dim data = w.ToArray()
        Dim pos = 0, id As Byte = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = type : p(1) = If(last, CByte(1), CByte(0))
            p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            ' Bytes 4 and 5 of each header, the SPID, stay zero here, where SQL Server puts the
            ' session's process id.
            p(6) = id : id = CByte((id + 1) Mod 256)
            Array.Copy(data, pos, p, 8, n)
            stream.Write(p, 0, p.Length)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    ' PRELOGIN reply: version 12.0.2000, encryption not supported, no instance, no MARS.
    Private Sub Prelogin()
        Dim w As New TokenWriter()
        Dim opts = {(CByte(0), 6), (CByte(1), 1), (CByte(2), 1), (CByte(4), 1)}
        Dim offset = opts.Length * 5 + 1
        For Each o In opts
            w.B(o.Item1) : w.BE16(offset) : w.BE16(o.Item2)
            offset += o.Item2
        Next
        w.B(&HFF)
        w.Bytes({12, 0, &H7, &HD0, 0, 0})
        w.B(2) : w.B(0) : w.B(0)
        Send(w)
    End Sub

    ' LOGIN7: any login; the database field names the catalog.
    Private Sub Login(p As Byte())
        Dim requested = BitConverter.ToInt32(p, 8)
        If requested >= 512 AndAlso requested <= 32767 Then packetSize = requested
        Dim dbName = Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, 68), BitConverter.ToUInt16(p, 70) * 2)
        If dbName = "" Then dbName = "master"
        Dim w As New TokenWriter()
        Try
            catalog = Catalog.Open(dbName)
        Catch ex As Exception
            Console.Error.WriteLine("login to " & dbName & " failed: " & ex.Message)
            w.ErrorToken(50000, "Cannot open database """ & dbName & """ requested by the login. " & ex.Message)
            w.Done(&HFD, 2, 0)
            Send(w) : Return
        End Try
        w.Token(&HAD, Sub(t)
                          t.B(1)                                  ' SQL_TSQL
                          t.Bytes({p(7), p(6), p(5), p(4)})       ' the TDS version the client asked for
                          t.BVarChar("Microsoft SQL Server")
                          t.Bytes({12, 0, &H7, &HD0})
                      End Sub)
        w.Token(&HE3, Sub(t)
                          t.B(1) : t.BVarChar(dbName) : t.BVarChar("master")
                      End Sub)
        w.Token(&HE3, Sub(t)
                          t.B(7) : t.B(CByte(Collation.Length)) : t.Bytes(Collation) : t.B(0)
                      End Sub)
        w.Token(&HE3, Sub(t)
                          t.B(4) : t.BVarChar(packetSize.ToString()) : t.BVarChar("4096")
                      End Sub)
        w.Done(&HFD, 0, 0)
        Send(w)
    End Sub

    Private Shared Sub SkipAllHeaders(r As BinaryReader)
        Dim total = r.ReadUInt32()
        r.BaseStream.Position += total - 4
    End Sub

    Private Sub SqlBatch(msg As Byte())
        Dim r As New BinaryReader(New MemoryStream(msg))
        SkipAllHeaders(r)
        Dim pos = CInt(r.BaseStream.Position)
        Dim text = Encoding.Unicode.GetString(msg, pos, msg.Length - pos)
        Execute(False, Sub(b) b.Run(text), Nothing)
    End Sub

    Private Sub Rpc(msg As Byte())
        Dim r As New BinaryReader(New MemoryStream(msg))
        SkipAllHeaders(r)
        Dim nameLen = r.ReadUInt16()
        Dim proc As String
        If nameLen = &HFFFF Then
            Dim id = r.ReadUInt16()
            proc = If(id = 10, "sp_executesql", "#" & id)
        Else
            proc = Encoding.Unicode.GetString(r.ReadBytes(nameLen * 2))
        End If
        r.ReadUInt16() ' option flags
        Dim args As New List(Of RpcParam)
        While r.BaseStream.Position < msg.Length AndAlso msg(CInt(r.BaseStream.Position)) < &H80
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            Dim status = r.ReadByte()
            args.Add(New RpcParam With {.Name = name, .IsOutput = (status And 1) <> 0, .IsDefault = (status And 2) <> 0, .Value = Functions.Normalize(ReadValue(r))})
        End While
        If proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim text = CStr(args(0).Value)
            Dim missing = args.Skip(2).FirstOrDefault(Function(a) a.IsDefault)
            Execute(True, Sub(b)
                              If missing IsNot Nothing Then Throw New SqlError("The parameterized query '(" & CStr(args(1).Value) & ")" & text & "' expects the parameter '" & missing.Name & "', which was not supplied.", 8178)
                              For Each a In args.Skip(2)
                                  b.Vars(a.Name) = a.Value
                              Next
                              b.Run(text)
                          End Sub, Nothing)
        Else
            Execute(True, Sub(b) b.RunProcedure(proc, args), args)
        End If
    End Sub

    ' Runs the work under the catalog's lock, then sends its result sets, and for RPC the return
    ' status and output parameters; a failure becomes an ERROR token.
    Private Sub Execute(rpc As Boolean, work As Action(Of Batch), args As List(Of RpcParam))
        Dim w As New TokenWriter()
        Dim err As Exception = Nothing
        Dim b As Batch = Nothing
        If catalog Is Nothing Then
            err = New SqlError("not logged in")
        Else
            b = New Batch(catalog.Conn)
            ' Requests holding the same Catalog object run one at a time under this lock, whereas
            ' SQL Server runs sessions concurrently.
            SyncLock catalog
                Try
                    work(b)
                Catch ex As Exception
                    err = ex
                End Try
            End SyncLock
            For Each rs In b.Results
                w.Result(rs, If(rpc, CByte(&HFF), CByte(&HFD)))
            Next
        End If
        If err IsNot Nothing Then
            Console.Error.WriteLine("error: " & If(TypeOf err Is SqlError OrElse TypeOf err Is Microsoft.Data.Sqlite.SqliteException, err.Message, err.ToString()))
            w.ErrorToken(If(TypeOf err Is SqlError, CType(err, SqlError).Number, 50000), err.Message)
            w.Done(If(rpc, CByte(&HFE), CByte(&HFD)), 2, 0)
        Else
            If rpc Then
                ' The return status is always 0 here, whatever the procedure did. SQL Server sends
                ' the procedure's RETURN value.
                w.B(&H79) : w.I32(0)   ' RETURNSTATUS
                If args IsNot Nothing Then
                    For i = 0 To args.Count - 1
                        If args(i).IsOutput Then
                            Dim v As Object = Nothing
                            b.Vars.TryGetValue(args(i).Name, v)
                            Dim t As String = Nothing
                            b.VarTypes.TryGetValue(args(i).Name, t)
                            w.ReturnValue(i, args(i).Name, New Column With {.Kind = Functions.KindOf(t, Nothing)}, v)
                        End If
                    Next
                End If
            End If
            w.Done(If(rpc, CByte(&HFE), CByte(&HFD)), 0, 0)
        End If
        Send(w)
    End Sub

    ' One parameter's TYPE_INFO and value, as .NET values.
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24 ' INTN BITN FLTN MONEYN DATETIMN GUID
                r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim b = r.ReadBytes(len)
                Select Case type
                    Case &H26 : Return If(len = 1, CLng(b(0)), If(len = 2, CLng(BitConverter.ToInt16(b, 0)), If(len = 4, CLng(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                    Case &H68 : Return b(0) <> 0
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case &H6E : Return If(len = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
                    Case &H24 : Return New Guid(b)
                    Case Else
                        If len = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                End Select
            Case &H6A, &H6C ' DECIMALN NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte(), len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim sign = r.ReadByte()
                Dim m(15) As Byte
                r.ReadBytes(len - 1).CopyTo(m, 0)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), sign = 0, scale)
            Case &H28, &H2A ' DATEN DATETIME2N
                Dim scale = If(type = &H2A, r.ReadByte(), CByte(0))
                Dim len = r.ReadByte()
                If len = 0 Then Return Nothing
                Dim b = r.ReadBytes(len)
                Dim time As Long = 0
                For i = len - 4 To 0 Step -1
                    time = time * 256 + b(i)
                Next
                Dim days = b(len - 3) Or (CInt(b(len - 2)) << 8) Or (CInt(b(len - 1)) << 16)
                Return New Date(1, 1, 1).AddDays(days).AddTicks(CLng(time * Math.Pow(10, 7 - scale)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR NCHAR VARCHAR CHAR VARBINARY BINARY
                Dim max = r.ReadUInt16()
                If type <> &HA5 AndAlso type <> &HAD Then r.ReadBytes(5) ' collation
                Dim b As Byte()
                If max = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    Dim len = r.ReadUInt16()
                    b = If(len = &HFFFF, Nothing, r.ReadBytes(len))
                End If
                Return Decode(type, b)
            Case &H63, &H23, &H22 ' NTEXT TEXT IMAGE
                r.ReadInt32()
                If type <> &H22 Then r.ReadBytes(5)
                Dim len = r.ReadInt32()
                Return Decode(type, If(len = -1, Nothing, r.ReadBytes(len)))
            Case Else
                ' Parameter types not listed above, such as TIME, DATETIMEOFFSET or table-valued
                ' parameters, are refused here, though SQL Server accepts them.
                Throw New SqlError("The stand-in does not accept parameters of TDS type 0x" & type.ToString("X2") & ".")
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = r.ReadInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    Private Shared Function Decode(type As Byte, b As Byte()) As Object
        If b Is Nothing Then Return Nothing
        Select Case type
            Case &HE7, &HEF, &H63 : Return Encoding.Unicode.GetString(b)
            Case &HA7, &HAF, &H23 : Return Encoding.Latin1.GetString(b)
            Case Else : Return b
        End Select
    End Function
End Class

' Builds the tokens of a reply (little-endian unless named otherwise).
Public Class TokenWriter
    Private ReadOnly ms As New MemoryStream()

    Public Function ToArray() As Byte()
        Return ms.ToArray()
    End Function
    Public Sub B(v As Byte)
        ms.WriteByte(v)
    End Sub
    Public Sub Bytes(v As Byte())
        ms.Write(v, 0, v.Length)
    End Sub
    Public Sub BE16(v As Integer)
        B(CByte((v >> 8) And &HFF)) : B(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v)))
    End Sub
    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub
    Public Sub BVarChar(s As String)
        B(CByte(s.Length)) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token with a 2-byte length before its body.
    Public Sub Token(tok As Byte, body As Action(Of TokenWriter))
        Dim inner As New TokenWriter()
        body(inner)
        Dim data = inner.ToArray()
        B(tok) : U16(data.Length) : Bytes(data)
    End Sub

    Public Sub Done(tok As Byte, status As Integer, count As Long)
        B(tok) : U16(status) : U16(0) : Bytes(BitConverter.GetBytes(count))
    End Sub

    Public Sub ErrorToken(number As Integer, message As String)
        Token(&HAA, Sub(t)
                        t.I32(number) : t.B(1) : t.B(16)
                        t.U16(message.Length) : t.Bytes(Encoding.Unicode.GetBytes(message))
                        t.BVarChar("stand-in") : t.BVarChar("") : t.I32(1)
                    End Sub)
    End Sub

    ' COLMETADATA + ROWs + DONE(INPROC), or only a DONE with the row count.
    Public Sub Result(rs As ResultSet, doneToken As Byte)
        If rs.Columns IsNot Nothing Then
            B(&H81) : U16(rs.Columns.Count)
            For Each c In rs.Columns
                ' Every column is flagged nullable, unlike SQL Server, which sends each column's
                ' actual nullability.
                I32(0) : U16(1) ' user type, flags: nullable
                TypeInfo(c)
                BVarChar(c.Name)
            Next
            For Each row In rs.Rows
                B(&HD1)
                For i = 0 To rs.Columns.Count - 1
                    Value(rs.Columns(i), row(i))
                Next
            Next
        End If
        Done(doneToken, &H11, rs.Count) ' more results follow, count valid
    End Sub

    Public Sub ReturnValue(ordinal As Integer, name As String, c As Column, v As Object)
        B(&HAC) : U16(ordinal) : BVarChar(name) : B(1) : I32(0) : U16(1)
        TypeInfo(c)
        Value(c, v)
    End Sub

    Private Sub TypeInfo(c As Column)
        Select Case c.Kind
            Case ColKind.Int : B(&H26) : B(4)
            Case ColKind.BigInt : B(&H26) : B(8)
            Case ColKind.Bit : B(&H68) : B(1)
            Case ColKind.DateTime : B(&H6F) : B(8)
            Case ColKind.Float : B(&H6D) : B(8)
            Case ColKind.Dec : B(&H6A) : B(17) : B(38) : B(CByte(c.Scale))
            ' Every remaining kind goes out as NVARCHAR(4000) or NVARCHAR(MAX) with the one fixed
            ' Latin1 collation, regardless of the type SQL Server would declare for the column.
            Case Else : B(&HE7) : U16(If(c.Plp, &HFFFF, 8000)) : Bytes({&H9, &H4, &HD0, &H0, &H34})
        End Select
    End Sub

    Private Sub Value(c As Column, v As Object)
        Select Case c.Kind
            Case ColKind.Int, ColKind.BigInt
                Dim x = ToLong(v)
                If Not x.HasValue Then B(0) : Return
                If c.Kind = ColKind.Int Then B(4) : I32(CInt(x.Value)) Else B(8) : Bytes(BitConverter.GetBytes(x.Value))
            Case ColKind.Bit
                Dim x = ToBool(v)
                If Not x.HasValue Then B(0) : Return
                B(1) : B(If(x.Value, CByte(1), CByte(0)))
            Case ColKind.DateTime
                Dim x = ToDate(v)
                If Not x.HasValue Then B(0) : Return
                Dim days = CInt((x.Value.Date - New Date(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(x.Value.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                B(8) : I32(days) : I32(CInt(ticks))
            Case ColKind.Float
                Dim x = ToDouble(v)
                If Not x.HasValue Then B(0) : Return
                B(8) : Bytes(BitConverter.GetBytes(x.Value))
            Case ColKind.Dec
                Dim x = ToDecimal(v)
                If Not x.HasValue Then B(0) : Return
                Dim m = Decimal.GetBits(Decimal.Truncate(Math.Abs(Decimal.Round(x.Value, c.Scale)) * CDec(Math.Pow(10, c.Scale))))
                B(17) : B(If(x.Value >= 0, CByte(1), CByte(0)))
                I32(m(0)) : I32(m(1)) : I32(m(2)) : I32(0)
            Case Else
                Dim s = ToText(v)
                Dim data = If(s Is Nothing, Nothing, Encoding.Unicode.GetBytes(s))
                If Not c.Plp Then
                    If data Is Nothing Then U16(&HFFFF) Else U16(data.Length) : Bytes(data)
                ElseIf data Is Nothing Then
                    Bytes(BitConverter.GetBytes(&HFFFFFFFFFFFFFFFFUL))
                Else
                    Bytes(BitConverter.GetBytes(CLng(data.Length)))
                    If data.Length > 0 Then I32(data.Length) : Bytes(data)
                    I32(0)
                End If
        End Select
    End Sub
End Class

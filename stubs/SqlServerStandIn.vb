' Stand-in for Microsoft SQL Server and the xCarrier ECS database's stored procedures, for this
' machine only. It speaks enough TDS 7.4 to the SqlClient: PRELOGIN without encryption, any LOGIN7,
' SQL batches and RPC calls (sp_executesql and the stored procedures by name). The statements run
' in SQLite through Mono.Data.Sqlite, one at a time.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class SqlServerStandIn
    Private ReadOnly db As SqliteConnection
    Private ReadOnly listener As TcpListener
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture

    Public Sub New(ByVal databaseFile As String, ByVal port As Integer)
        db = New SqliteConnection("Data Source=" & databaseFile)
        db.Open()
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
    End Sub

    ''' <summary>Makes the database file anew from SQL scripts such as schema.sql and sample data.</summary>
    Public Shared Sub CreateDatabase(ByVal databaseFile As String, ByVal scripts() As String)
        File.Delete(databaseFile)
        Using con As New SqliteConnection("Data Source=" & databaseFile)
            con.Open()
            For Each script As String In scripts
                Using cmd As New SqliteCommand(File.ReadAllText(script), con)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Public Sub Start()
        listener.Start()
        Dim th As New Threading.Thread(AddressOf AcceptLoop)
        th.IsBackground = True
        th.Start()
    End Sub

    Public Sub [Stop]()
        listener.Stop()
        SyncLock db
            db.Close()
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        Try
            Do
                Dim client As TcpClient = listener.AcceptTcpClient()
                Dim th As New Threading.Thread(Sub() Serve(client))
                th.IsBackground = True
                th.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim s As NetworkStream = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(s, type)
                    If message Is Nothing Then Exit Do
                    Dim reply As New MemoryStream
                    Dim w As New BinaryWriter(reply)
                    Select Case type
                        Case &H12 : WritePrelogin(w)
                        ' Every LOGIN7 is acknowledged without reading it, so any user name,
                        ' password or database works in this stub, unlike SQL Server, which checks
                        ' them and switches to the named database.
                        Case &H10 : WriteLoginAck(w)
                        Case &H1, &H3
                            SyncLock db
                                If type = &H1 Then RunBatch(message, w) Else RunRpc(message, w)
                            End SyncLock
                        ' Any other message, such as an attention or a transaction-manager
                        ' request, gets a single DONE with the attention bit and nothing is run,
                        ' so no transaction is begun, committed or rolled back here as SQL Server
                        ' would.
                        Case Else : WriteDone(w, &HFD, &H20, 0)
                    End Select
                    Send(s, reply.ToArray())
                Loop
            Catch ex As IOException
            Catch ex As ObjectDisposedException
            End Try
        End Using
    End Sub

    ' A message is one or more packets; the last one has bit 0 of its status set.
    Private Shared Function ReadMessage(ByVal s As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(s, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim length As Integer = header(2) * 256 + header(3)
            message.Write(ReadExactly(s, length - 8), 0, length - 8)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(ByVal s As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = s.Read(buffer, done, count - done)
            If n = 0 Then
                If done = 0 Then Return Nothing
                Throw New IOException("connection closed")
            End If
            done += n
        End While
        Return buffer
    End Function

    Private Shared Sub Send(ByVal s As Stream, ByVal data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim header As Byte() = {4, CByte(If(last, 1, 0)), CByte((size + 8) >> 8), CByte((size + 8) And 255), 0, 0, packetId, 0}
            s.Write(header, 0, 8)
            s.Write(data, offset, size)
            offset += size
            packetId = CByte((packetId + 1) Mod 256)
            If last Then Exit Do
        Loop
        s.Flush()
    End Sub

    Private Shared Sub WritePrelogin(ByVal w As BinaryWriter)
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID and MARS, then their data.
        Dim options As Byte(,) = {{0, 26, 6}, {1, 32, 1}, {2, 33, 1}, {3, 34, 4}, {4, 38, 1}}
        For i As Integer = 0 To 4
            w.Write(options(i, 0))
            w.Write(New Byte() {0, options(i, 1), 0, options(i, 2)})
        Next
        w.Write(CByte(&HFF))
        w.Write(New Byte() {14, 0, 0, 0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    Private Shared Sub WriteLoginAck(ByVal w As BinaryWriter)
        WriteEnvChange(w, 7, Collation)
        WriteEnvChange(w, 4, Encoding.Unicode.GetBytes("4096"))
        Dim name As String = "Microsoft SQL Server"
        w.Write(CByte(&HAD))
        w.Write(CUShort(1 + 4 + 1 + name.Length * 2 + 4))
        w.Write(CByte(1))
        w.Write(New Byte() {&H74, 0, 0, 4})
        WriteBVarChar(w, name)
        w.Write(New Byte() {14, 0, 0, 0})
        WriteDone(w, &HFD, 0, 0)
    End Sub

    Private Shared Sub WriteEnvChange(ByVal w As BinaryWriter, ByVal type As Byte, ByVal value As Byte())
        ' String values are counted in characters, the collation in bytes.
        w.Write(CByte(&HE3))
        w.Write(CUShort(3 + value.Length))
        w.Write(type)
        w.Write(CByte(If(type = 7, value.Length, value.Length \ 2)))
        w.Write(value)
        w.Write(CByte(0))
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal token As Byte, ByVal status As Integer, ByVal count As Long)
        w.Write(token)
        w.Write(CUShort(status))
        w.Write(CUShort(0))
        w.Write(count)
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal text As String)
        Dim server As String = "standin"
        w.Write(CByte(&HAA))
        w.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        ' Every error is sent as number 50000, state 1, severity 16 and no procedure name, so
        ' SqlException.Number is always 50000 in this stub, unlike SQL Server, which sends the
        ' real error number.
        w.Write(50000)
        w.Write(CByte(1))
        w.Write(CByte(16))
        w.Write(CUShort(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
        WriteBVarChar(w, server)
        w.Write(CByte(0))
        w.Write(1)
    End Sub

    Private Sub RunBatch(ByVal message As Byte(), ByVal w As BinaryWriter)
        Dim start As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, start, message.Length - start)
        Try
            Execute(sql, New Dictionary(Of String, Object), w, &HFD)
            WriteDone(w, &HFD, 0, 0)
        Catch ex As Exception
            WriteError(w, ex.Message)
            WriteDone(w, &HFD, 2, 0)
        End Try
    End Sub

    Private Sub RunRpc(ByVal message As Byte(), ByVal w As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLength As Integer = r.ReadUInt16()
        Dim name As String = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), New String(r.ReadChars(nameLength)))
        r.ReadUInt16()
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim outputs As New List(Of String)
        Dim positional As New List(Of Object)
        While r.BaseStream.Position < r.BaseStream.Length
            Dim paramName As String = New String(r.ReadChars(r.ReadByte()))
            Dim status As Byte = r.ReadByte()
            Dim value As Object = ReadValue(r)
            If paramName = "" Then positional.Add(value) Else args(paramName) = value
            If (status And 1) = 1 Then outputs.Add(paramName)
        End While
        Try
            If name = "#10" OrElse name.ToLower = "sp_executesql" Then
                ' The statement, then the declarations of the parameters that follow.
                Dim sql As String = If(positional.Count > 0, positional(0), args("@stmt"))
                ' The parameter declaration string is never read: values keep the types the client
                ' sent and are bound only where their name appears in the text, while SQL Server
                ' checks them against the declarations.
                Execute(sql, args, w, &HFF)
            Else
                Procedure(name, args, w)
            End If
            w.Write(CByte(&H79))
            w.Write(0)
            For i As Integer = 0 To outputs.Count - 1
                WriteReturnValue(w, i, outputs(i), args(outputs(i)))
            Next
            WriteDone(w, &HFE, 0, 0)
        Catch ex As Exception
            WriteError(w, ex.Message)
            WriteDone(w, &HFE, 2, 0)
        End Try
    End Sub

    ' Reads TYPE_INFO and the value of one RPC parameter of the types that AddWithValue sends:
    ' int, bit, datetime, decimal, nvarchar (nvarchar(max) as PLP) and NULL.
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6F
                r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim b As Byte() = r.ReadBytes(length)
                If type = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
                If length = 8 Then Return BitConverter.ToInt64(b, 0)
                If length = 4 Then Return BitConverter.ToInt32(b, 0)
                Return CInt(b(0))
            Case &H6A, &H6C
                r.ReadByte()
                r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim sign As Byte = r.ReadByte()
                Dim magnitude(15) As Byte
                Array.Copy(r.ReadBytes(length - 1), magnitude, length - 1)
                Return New Decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), sign = 0, scale)
            Case &HE7
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                If maxLength < &HFFFF Then
                    Dim length As Integer = r.ReadUInt16()
                    If length = &HFFFF Then Return DBNull.Value
                    Return Encoding.Unicode.GetString(r.ReadBytes(length))
                End If
                ' PLP: a total length, then chunks up to a zero-length one.
                If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return DBNull.Value
                Dim chunks As New MemoryStream
                Do
                    Dim chunk As Integer = r.ReadInt32()
                    If chunk = 0 Then Exit Do
                    chunks.Write(r.ReadBytes(chunk), 0, chunk)
                Loop
                Return Encoding.Unicode.GetString(chunks.ToArray())
            Case &H1F
                Return DBNull.Value
        End Select
        Throw New NotSupportedException("TDS type " & type)
    End Function

    ''' <summary>
    ''' Runs SQL in SQLite and writes each result set and count, ending each statement with the
    ''' given DONE token (DONE in a batch, DONEINPROC in a procedure).
    ''' </summary>
    Private Sub Execute(ByVal sql As String, ByVal args As Dictionary(Of String, Object), ByVal w As BinaryWriter, ByVal doneToken As Byte)
        ' The text runs as SQLite SQL, so T-SQL that SQL Server accepts, such as TOP, GETDATE() or
        ' an OUTPUT clause, fails in this stub, and SQLite's looser typing takes values SQL Server
        ' would reject.
        Using cmd As New SqliteCommand(sql, db)
            For Each a As KeyValuePair(Of String, Object) In args
                If Regex.IsMatch(sql, Regex.Escape(a.Key) & "\b", RegexOptions.IgnoreCase) Then cmd.Parameters.AddWithValue(a.Key, ToSqlite(a.Value))
            Next
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                Dim rowsWritten As Boolean = False
                Do
                    If reader.FieldCount > 0 Then
                        WriteDone(w, doneToken, &H11, WriteRows(reader, w))
                        rowsWritten = True
                    End If
                Loop While reader.NextResult()
                reader.Close()
                If Not rowsWritten Then WriteDone(w, doneToken, &H11, Math.Max(reader.RecordsAffected, 0))
            End Using
        End Using
    End Sub

    Private Shared Function ToSqlite(ByVal value As Object) As Object
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", Invariant)
        Return value
    End Function

    ' Column kinds that the result sets carry: int, bigint, decimal, datetime, bit, nvarchar.
    Private Shared Function KindOf(ByVal declared As String, ByVal rows As List(Of Object()), ByVal i As Integer) As String
        Dim d As String = If(declared, "").ToUpper
        Dim sample As Object = rows.Select(Function(row) row(i)).FirstOrDefault(Function(v) Not IsDBNull(v))
        If d = "" AndAlso TypeOf sample Is String Then d = "TEXT"
        If d.Contains("INT") Then
            If rows.Any(Function(row) TypeOf row(i) Is Long AndAlso Math.Abs(CLng(row(i))) > Integer.MaxValue) Then Return "bigint"
            Return "int"
        End If
        If d.Contains("DEC") OrElse d.Contains("NUM") OrElse d.Contains("MONEY") Then Return "decimal"
        If d.Contains("DATE") OrElse d.Contains("TIME") Then Return "datetime"
        If d = "BIT" OrElse d.StartsWith("BOOL") Then Return "bit"
        If d = "" Then Return "int"
        Return "nvarchar"
    End Function

    Private Shared Function WriteRows(ByVal reader As SqliteDataReader, ByVal w As BinaryWriter) As Integer
        Dim rows As New List(Of Object())
        While reader.Read()
            Dim row(reader.FieldCount - 1) As Object
            For i As Integer = 0 To reader.FieldCount - 1
                Try
                    row(i) = reader.GetValue(i)
                Catch ex As Exception
                    row(i) = DBNull.Value
                End Try
            Next
            rows.Add(row)
        End While
        Dim kinds(reader.FieldCount - 1) As String
        Dim scales(reader.FieldCount - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim declared As String = reader.GetDataTypeName(i)
            kinds(i) = KindOf(declared, rows, i)
            Dim m As Match = Regex.Match(If(declared, ""), ",\s*(\d+)")
            scales(i) = CByte(If(m.Success, m.Groups(1).Value, "4"))
            w.Write(0)
            w.Write(CUShort(1))
            WriteTypeInfo(w, kinds(i), scales(i))
            WriteBVarChar(w, reader.GetName(i))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To row.Length - 1
                WriteData(w, kinds(i), scales(i), row(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Sub WriteTypeInfo(ByVal w As BinaryWriter, ByVal kind As String, ByVal scale As Byte)
        Select Case kind
            Case "int" : w.Write(New Byte() {&H26, 4})
            Case "bigint" : w.Write(New Byte() {&H26, 8})
            ' Decimal columns always report precision 38 and the scale from the declared type or
            ' 4, unlike SQL Server, which reports each column's own precision and scale.
            Case "decimal" : w.Write(New Byte() {&H6A, 17, 38, scale})
            Case "datetime" : w.Write(New Byte() {&H6F, 8})
            Case "bit" : w.Write(New Byte() {&H68, 1})
            Case "nvarchar"
                w.Write(New Byte() {&HE7, &HFF, &HFF})
                w.Write(Collation)
            Case "nvarchar(4000)"
                w.Write(New Byte() {&HE7, &H40, &H1F})
                w.Write(Collation)
        End Select
    End Sub

    Private Shared Sub WriteData(ByVal w As BinaryWriter, ByVal kind As String, ByVal scale As Byte, ByVal value As Object)
        Dim bytes As Byte() = Nothing
        Try
            If Not IsDBNull(value) AndAlso value IsNot Nothing Then
                Select Case kind
                    Case "int" : bytes = BitConverter.GetBytes(Convert.ToInt32(value))
                    Case "bigint" : bytes = BitConverter.GetBytes(Convert.ToInt64(value))
                    Case "bit" : bytes = New Byte() {CByte(If(Convert.ToBoolean(value), 1, 0))}
                    Case "decimal"
                        Dim number As Decimal = Math.Round(Convert.ToDecimal(value, Invariant), scale)
                        Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(number) * CDec(Math.Pow(10, scale))))
                        Dim m As New MemoryStream
                        m.WriteByte(CByte(If(number < 0, 0, 1)))
                        For Each part As Integer In {bits(0), bits(1), bits(2), 0}
                            m.Write(BitConverter.GetBytes(part), 0, 4)
                        Next
                        bytes = m.ToArray()
                    Case "datetime"
                        Dim t As DateTime = If(TypeOf value Is DateTime, CDate(value), DateTime.Parse(CStr(value), Invariant))
                        Dim m As New MemoryStream
                        m.Write(BitConverter.GetBytes(CInt((t.Date - New DateTime(1900, 1, 1)).TotalDays)), 0, 4)
                        m.Write(BitConverter.GetBytes(CUInt(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3))), 0, 4)
                        bytes = m.ToArray()
                    Case Else
                        bytes = Encoding.Unicode.GetBytes(Convert.ToString(value, Invariant))
                End Select
            End If
        Catch ex As Exception
            bytes = Nothing
        End Try
        If kind = "nvarchar" Then
            ' PLP: the total length, one chunk and the terminator; all ones is NULL.
            If bytes Is Nothing Then
                w.Write(&HFFFFFFFFFFFFFFFFUL)
                Return
            End If
            w.Write(CULng(bytes.Length))
            If bytes.Length > 0 Then
                w.Write(bytes.Length)
                w.Write(bytes)
            End If
            w.Write(0)
        ElseIf kind = "nvarchar(4000)" Then
            w.Write(CUShort(If(bytes Is Nothing, &HFFFF, bytes.Length)))
            If bytes IsNot Nothing Then w.Write(bytes)
        Else
            w.Write(CByte(If(bytes Is Nothing, 0, bytes.Length)))
            If bytes IsNot Nothing Then w.Write(bytes)
        End If
    End Sub

    Private Shared Sub WriteReturnValue(ByVal w As BinaryWriter, ByVal ordinal As Integer, ByVal name As String, ByVal value As Object)
        ' Output parameters come back as int or nvarchar(4000) by the .NET type of the value, not
        ' as the type the caller declared, which SQL Server would use.
        Dim kind As String = If(TypeOf value Is Integer, "int", "nvarchar(4000)")
        w.Write(CByte(&HAC))
        w.Write(CUShort(ordinal))
        WriteBVarChar(w, name)
        w.Write(CByte(1))
        w.Write(0)
        w.Write(CUShort(1))
        WriteTypeInfo(w, kind, 0)
        WriteData(w, kind, 0, value)
    End Sub

    Private Function Scalar(ByVal sql As String) As Object
        Using cmd As New SqliteCommand(sql, db)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Sub Insert(ByVal table As String, ByVal values As Dictionary(Of String, Object))
        Dim columns As List(Of String) = values.Keys.Select(Function(k) k.TrimStart("@"c)).ToList()
        Dim sql As String = "INSERT INTO " & table & " (" & String.Join(",", columns) & ") VALUES (@" & String.Join(",@", columns) & ")"
        Using cmd As New SqliteCommand(sql, db)
            For Each c As String In columns
                cmd.Parameters.AddWithValue("@" & c, ToSqlite(If(values.ContainsKey("@" & c), values("@" & c), values(c))))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' The ECS database's stored procedures, as their callers use them.
    Private Sub Procedure(ByVal name As String, ByVal args As Dictionary(Of String, Object), ByVal w As BinaryWriter)
        Dim supplier As String = If(name.ToUpper.Contains("_SUPPLIER_"), "SUPPLIER_", "")
        Dim operation As String = Convert.ToString(If(args.ContainsKey("@OPERATION"), args("@OPERATION"), If(args.ContainsKey("@OPERATIONS"), args("@OPERATIONS"), "")))
        Select Case name.ToUpper.Replace("_SUPPLIER_", "_") & " " & operation.ToUpper
            Case "USP_INSERT_XCARRIER_BATCH_SHIPMENT_DATA BACKGROUNDJOB"
                ' Every row that matches all the filters given, in ID order.
                Dim filters As New Dictionary(Of String, String) From {{"@PLANT_ID", "PLANT_ID = @PLANT_ID"}, {"@FROMDATE", "julianday(SHIPDATE) >= julianday(@FROMDATE)"}, {"@TODATE", "julianday(SHIPDATE) <= julianday(@TODATE)"}, {"@BATCH_ID", "BatchNo = @BATCH_ID"}, {"@BATCH_DESC", "BATCH_DESC = @BATCH_DESC"}, {"@CARRIER", "Carrier = @CARRIER"}, {"@BATCH_SOURCE", "BATCH_SOURCE = @BATCH_SOURCE"}, {"@STATUS", "Status = @STATUS"}}
                Dim where As New List(Of String) From {"1 = 1"}
                For Each f As KeyValuePair(Of String, String) In filters
                    If args.ContainsKey(f.Key) Then where.Add(f.Value)
                Next
                For Each key As String In {"@FROMDATE", "@TODATE"}
                    If args.ContainsKey(key) Then args(key) = DateTime.Parse(CStr(args(key)), Invariant)
                Next
                Execute("SELECT * FROM XCARRIER_" & supplier & "BATCH_SHIPMENTS WHERE " & String.Join(" AND ", where) & " ORDER BY ID", args, w, &HFF)
            Case "USP_INSERT_XCARRIER_PACK_DETAILS INSERTPACKAGE"
                ' A new ID and handling unit, whatever ID the caller read before.
                Dim table As String = "XCARRIER_" & supplier & "PACKAGE_MASTER"
                Dim id As Integer = CInt(Scalar("SELECT IFNULL(MAX(ID), 0) + 1 FROM " & table))
                Dim values As New Dictionary(Of String, Object) From {{"ID", id}, {"HANDLING_UNIT", "HU" & id.ToString("D8")}}
                For Each key As String In {"@PLANT_ID", "@PACKAGE_WEIGHT", "@TOTAL_QUANTITY", "@LOGIN_ID", "@CUSTOMER_ID"}
                    values(key) = args(key)
                Next
                Insert(table, values)
                args("@MAXHANDLING_UNIT") = values("HANDLING_UNIT")
                WriteDone(w, &HFF, &H11, 1)
            Case "USP_INSERT_XCARRIER_PACK_DETAILS INSERTPACKINGITEMS"
                args.Remove("@OPERATION")
                Insert("XCARRIER_" & supplier & "PACKING_ITEMS", args)
                WriteDone(w, &HFF, &H11, 1)
            Case "USP_CRUD_XCARRIER_BATCHSHIPMENTS_IN_ECS INSERT"
                Dim table As String = "XCARRIER_" & supplier & "SHIPMENTS"
                Dim values As New Dictionary(Of String, Object)(args)
                values.Remove("@OPERATIONS")
                values.Remove("@SHIPPINGNUM_IDENTITY")
                values("SHIPPING_NUM") = CInt(Scalar("SELECT IFNULL(MAX(SHIPPING_NUM), 0) + 1 FROM " & table))
                Insert(table, values)
                args("@SHIPPINGNUM_IDENTITY") = values("SHIPPING_NUM")
                WriteDone(w, &HFF, &H11, 1)
            Case Else
                Throw New InvalidOperationException("Could not find stored procedure '" & name & "' for operation '" & operation & "'.")
        End Select
    End Sub
End Class

' SQL Server stand-in. Microsoft SQL Server can't be had on these machines, so this small console
' program takes its place for the program's SqlClient: it speaks just enough TDS 7.4 on 127.0.0.1
' (PRELOGIN without encryption, LOGIN7, SQL batches and sp_executesql RPCs) and keeps each database
' (Initial Catalog) in a SQLite file of the data folder, made on first use from the .sql script of
' that name beside it; the schema CDN is that file ATTACHed AS CDN. Any user and password are accepted.
' Usage: SqlServer [port, 1433] [data folder, "data" beside the stand-in]
Module Program
    Private DataFolder As String
    Private ReadOnly CreateLock As New Object
    Private ReadOnly Collation As Byte() = {&H15, &H4, &HD0, 0, 0} ' Polish_CI_AS

    Sub Main(args As String())
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        Dim port = If(args.Length > 0, CInt(args(0)), 1433)
        DataFolder = If(args.Length > 1, args(1), Path.Combine(AppContext.BaseDirectory, "data"))
        Directory.CreateDirectory(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & port & ", data in " & DataFolder)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Dim packetSize = 4096
        Try
            Using stream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim msg = ReadMessage(stream, type)
                    If msg Is Nothing Then Exit Do
                    Dim o As New BinaryWriter(New MemoryStream, Encoding.Unicode)
                    Select Case type
                        Case &H12 ' PRELOGIN: VERSION 15.0, ENCRYPTION not supported
                            o.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case &H10
                            packetSize = BitConverter.ToInt32(msg, 8)
                            db = Login(msg, o, packetSize)
                        Case &H1 ' SQL batch after ALL_HEADERS
                            Dim start = BitConverter.ToInt32(msg, 0)
                            Execute(db, Encoding.Unicode.GetString(msg, start, msg.Length - start), New List(Of SqliteParameter), o, False)
                        Case &H3
                            Rpc(db, msg, o)
                        Case Else ' transaction manager and others: nothing to do
                            ' Transaction requests are only acknowledged here. Nothing is started
                            ' or rolled back, and each statement stays applied, unlike SQL Server,
                            ' where a rollback undoes the transaction's changes.
                            Done(o, &HFD, 0, 0, 0)
                    End Select
                    Send(stream, CType(o.BaseStream, MemoryStream).ToArray(), packetSize)
                Loop
            End Using
        Catch ex As IOException
        Finally
            db?.Dispose()
            client.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim payload As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(stream, header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(stream, body) Then Return Nothing
            payload.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) = 1
        Return payload.ToArray()
    End Function

    Private Function ReadExactly(stream As Stream, buffer As Byte()) As Boolean
        Dim n = 0
        While n < buffer.Length
            Dim r = stream.Read(buffer, n, buffer.Length - n)
            If r = 0 Then Return False
            n += r
        End While
        Return True
    End Function

    ' Sends a reply as tabular result packets (type 4) of at most the negotiated size.
    Private Sub Send(stream As Stream, data As Byte(), packetSize As Integer)
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(packetSize - 8, data.Length - pos)
            Dim last = pos + n = data.Length
            Dim len = n + 8
            stream.Write(New Byte() {4, If(last, 1, 0), CByte(len >> 8), CByte(len And 255), 0, 0, CByte(id And 255), 0}, 0, 8)
            stream.Write(data, pos, n)
            pos += n : id += 1
        Loop Until pos = data.Length
    End Sub

    Private Function Login(msg As Byte(), o As BinaryWriter, packetSize As Integer) As SqliteConnection
        Dim name = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        Dim file = Path.Combine(DataFolder, name & ".db")
        Dim script = Path.Combine(AppContext.BaseDirectory, name & ".sql")
        SyncLock CreateLock
            If name = "" OrElse Not (IO.File.Exists(file) OrElse IO.File.Exists(script)) Then
                ErrorToken(o, 4060, 11, "Cannot open database """ & name & """ requested by the login. The login failed.")
                Done(o, &HFD, 2, 0, 0)
                Return Nothing
            End If
            Dim isNew = Not IO.File.Exists(file)
            Dim db As New SqliteConnection("Data Source=:memory:")
            db.Open()
            Dim attach = db.CreateCommand()
            attach.CommandText = "ATTACH DATABASE @file AS CDN"
            attach.Parameters.AddWithValue("@file", file)
            attach.ExecuteNonQuery()
            If isNew Then
                attach.CommandText = IO.File.ReadAllText(script)
                attach.ExecuteNonQuery()
            End If
            ' Before any insert on the connection this returns 0, and after one it keeps that
            ' rowid across later batches. In SQL Server, SCOPE_IDENTITY gives NULL outside the
            ' scope of the insert.
            db.CreateFunction("SCOPE_IDENTITY", Function() SQLitePCL.raw.sqlite3_last_insert_rowid(db.Handle))
            EnvChange(o, 1, name, "master")
            Token(o, &HE3, Sub(w)
                               w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
                           End Sub)
            EnvChange(o, 4, CStr(packetSize), "4096")
            Token(o, &HAD, Sub(w)
                               w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
                               BVarChar(w, "Microsoft SQL Server") : w.Write(New Byte() {15, 0, 0, 0})
                           End Sub)
            Done(o, &HFD, 0, 0, 0)
            Return db
        End SyncLock
    End Function

    ' RPC: only sp_executesql (proc id 10): statement, declarations, then the named parameters.
    Private Sub Rpc(db As SqliteConnection, msg As Byte(), o As BinaryWriter)
        Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
        r.BaseStream.Position = r.ReadInt32()
        Dim nameLen = r.ReadUInt16()
        If nameLen = &HFFFF Then r.ReadUInt16() Else r.ReadChars(nameLen)
        r.ReadUInt16()
        Dim values As New List(Of SqliteParameter)
        Try
            While r.BaseStream.Position < msg.Length
                Dim name = New String(r.ReadChars(r.ReadByte()))
                r.ReadByte()
                values.Add(New SqliteParameter(name, ReadValue(r)))
            End While
        Catch ex As NotSupportedException
            ' Parameters of any type other than int, decimal, datetime and nvarchar are refused
            ' with error 8009, whereas SQL Server accepts others such as bit, float or varbinary.
            ErrorToken(o, 8009, 16, ex.Message)
            Done(o, &HFE, 2, 0, 0)
            Return
        End Try
        ' The named procedure is never checked. Any RPC runs its first parameter as SQL, where SQL
        ' Server would run the procedure it names.
        Execute(db, CStr(values(0).Value), values.Skip(2).ToList(), o, True)
    End Sub

    Private Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26 ' INTN
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return r.ReadByte()
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                r.ReadByte() : r.ReadByte()
                Dim scale = r.ReadByte()
                Dim len = r.ReadByte()
                If len = 0 Then Return DBNull.Value
                Dim positive = r.ReadByte() = 1
                Dim digits(15) As Byte
                r.Read(digits, 0, len - 1)
                Return New Decimal(BitConverter.ToInt32(digits, 0), BitConverter.ToInt32(digits, 4), BitConverter.ToInt32(digits, 8), Not positive, scale)
            Case &H6F ' DATETIMN
                r.ReadByte()
                If r.ReadByte() = 0 Then Return DBNull.Value
                Dim days = r.ReadInt32()
                Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0))
            Case &HE7 ' NVARCHAR
                r.ReadUInt16() : r.ReadBytes(5)
                Dim len = r.ReadUInt16()
                If len = &HFFFF Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(len))
        End Select
        Throw New NotSupportedException("The SQL Server stand-in does not take parameters of type 0x" & Hex(type))
    End Function

    ' Runs each statement of the text in turn; each gives its result set and DONE (DONEINPROC in
    ' an RPC); a failing statement gives an ERROR token and ends the batch.
    Private Sub Execute(db As SqliteConnection, sql As String, params As List(Of SqliteParameter), o As BinaryWriter, rpc As Boolean)
        Dim inner As Byte = If(rpc, &HFF, &HFD)
        ' The text is split at every ';' outside single quotes. A ';' in a comment or in a
        ' bracketed name therefore also splits the text here, which SQL Server would not do.
        For Each statement In SplitStatements(sql)
            Dim verb = statement.Split({" "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab, "("c}, 2)(0).ToUpperInvariant()
            Try
                Using cmd = db.CreateCommand()
                    cmd.CommandText = statement
                    For Each p In params
                        cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next
                    Using reader = cmd.ExecuteReader()
                        If reader.FieldCount > 0 Then
                            Dim rows = WriteResult(reader, o)
                            Done(o, inner, &H11, &HC1, rows)
                        Else
                            Dim cur = Array.IndexOf({"", "INSERT", "DELETE", "UPDATE"}, verb)
                            Done(o, inner, If(cur > 0, &H11, 1), If(cur > 0, &HC2 + cur, 0), Math.Max(reader.RecordsAffected, 0))
                        End If
                    End Using
                End Using
            Catch ex As SqliteException
                ' Every SQLite failure is reported as error 50000. SQL Server gives each failure
                ' its own number, such as 208 for an unknown object, so SqlException.Number
                ' differs from the real server.
                ErrorToken(o, 50000, 16, ex.Message)
                Done(o, inner, 3, 0, 0)
                Exit For
            End Try
        Next
        If rpc Then
            o.Write(CByte(&H79)) : o.Write(0) ' RETURNSTATUS
            Done(o, &HFE, 0, &HE0, 0)
        Else
            Done(o, &HFD, 0, 0, 0)
        End If
    End Sub

    Private Function SplitStatements(sql As String) As List(Of String)
        Dim list As New List(Of String)
        Dim start = 0, quoted = False
        For i = 0 To sql.Length
            If i = sql.Length OrElse (sql(i) = ";"c AndAlso Not quoted) Then
                Dim s = sql.Substring(start, i - start).Trim()
                If s <> "" Then list.Add(s)
                start = i + 1
            ElseIf sql(i) = "'"c Then
                quoted = Not quoted
            End If
        Next
        Return list
    End Function

    ' COLMETADATA and the ROWs. Column types come from the declared type (INT, DECIMAL, DATE...,
    ' REAL) or, for an expression, from the first row's value; everything else is NVARCHAR.
    Private Function WriteResult(reader As SqliteDataReader, o As BinaryWriter) As Integer
        Dim n = reader.FieldCount
        Dim kinds(n - 1) As String
        For i = 0 To n - 1
            Dim decl = ""
            Try
                decl = reader.GetDataTypeName(i).ToUpperInvariant()
            Catch ex As Exception
            End Try
            kinds(i) = If(decl.Contains("INT"), "I", If(decl.Contains("DEC") OrElse decl.Contains("NUM") OrElse decl.Contains("MONEY"), "M",
                       If(decl.Contains("DATE"), "D", If(decl.Contains("REAL") OrElse decl.Contains("FLOA") OrElse decl.Contains("DOUB"), "F", "S"))))
        Next
        Dim rows As New List(Of Object())
        Dim scales(n - 1) As Byte
        While reader.Read()
            Dim row(n - 1) As Object
            reader.GetValues(row)
            For i = 0 To n - 1
                If row(i) Is DBNull.Value Then Continue For
                Select Case kinds(i)
                    Case "I" : row(i) = Convert.ToInt32(row(i))
                    Case "M"
                        row(i) = Convert.ToDecimal(row(i))
                        scales(i) = Math.Max(scales(i), CDec(row(i)).Scale)
                    Case "D" : row(i) = Convert.ToDateTime(row(i))
                    Case "F" : row(i) = Convert.ToDouble(row(i))
                    Case Else : row(i) = Convert.ToString(row(i))
                End Select
            Next
            rows.Add(row)
        End While
        o.Write(CByte(&H81)) : o.Write(CUShort(n))
        For i = 0 To n - 1
            o.Write(0) : o.Write(CUShort(1)) ' user type, nullable
            Select Case kinds(i)
                Case "I" : o.Write(New Byte() {&H26, 4})
                ' The scale is the largest scale among the returned values, not the declared scale
                ' of the column as in SQL Server. For example, values 2.5 and 10 give scale 1.
                Case "M" : o.Write(New Byte() {&H6A, 17, 38, scales(i)})
                Case "D" : o.Write(New Byte() {&H6F, 8})
                Case "F" : o.Write(New Byte() {&H6D, 8})
                Case Else : o.Write(CByte(&HE7)) : o.Write(CUShort(8000)) : o.Write(Collation)
            End Select
            BVarChar(o, reader.GetName(i))
        Next
        For Each row In rows
            o.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = row(i)
                Select Case kinds(i)
                    Case "S"
                        If v Is DBNull.Value Then
                            o.Write(UShort.MaxValue)
                        Else
                            o.Write(CUShort(CStr(v).Length * 2)) : o.Write(Encoding.Unicode.GetBytes(CStr(v)))
                        End If
                    Case Else
                        If v Is DBNull.Value Then
                            o.Write(CByte(0))
                        ElseIf kinds(i) = "I" Then
                            o.Write(CByte(4)) : o.Write(CInt(v))
                        ElseIf kinds(i) = "F" Then
                            o.Write(CByte(8)) : o.Write(CDbl(v))
                        ElseIf kinds(i) = "D" Then
                            Dim d = CDate(v), days = (d.Date - New DateTime(1900, 1, 1)).Days
                            o.Write(CByte(8)) : o.Write(days) : o.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                        Else
                            Dim bits = Decimal.GetBits(Decimal.Truncate(Decimal.Round(CDec(v), scales(i)) * CDec(Math.Pow(10, scales(i)))))
                            o.Write(CByte(17)) : o.Write(CByte(If(bits(3) < 0, 0, 1)))
                            o.Write(bits(0)) : o.Write(bits(1)) : o.Write(bits(2)) : o.Write(0)
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function

    Private Sub Token(o As BinaryWriter, type As Byte, body As Action(Of BinaryWriter))
        Dim w As New BinaryWriter(New MemoryStream, Encoding.Unicode)
        body(w)
        Dim data = CType(w.BaseStream, MemoryStream).ToArray()
        o.Write(type) : o.Write(CUShort(data.Length)) : o.Write(data)
    End Sub

    Private Sub BVarChar(w As BinaryWriter, s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub EnvChange(o As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        Token(o, &HE3, Sub(w)
                           w.Write(type) : BVarChar(w, newValue) : BVarChar(w, oldValue)
                       End Sub)
    End Sub

    Private Sub ErrorToken(o As BinaryWriter, number As Integer, severity As Byte, message As String)
        Token(o, &HAA, Sub(w)
                           w.Write(number) : w.Write(CByte(1)) : w.Write(severity)
                           w.Write(CUShort(message.Length)) : w.Write(Encoding.Unicode.GetBytes(message))
                           BVarChar(w, "127.0.0.1") : BVarChar(w, "") : w.Write(1)
                       End Sub)
    End Sub

    Private Sub Done(o As BinaryWriter, token As Byte, status As Integer, command As Integer, rows As Long)
        o.Write(token) : o.Write(CUShort(status)) : o.Write(CUShort(command)) : o.Write(rows)
    End Sub
End Module

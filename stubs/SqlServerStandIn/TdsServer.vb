' A stand-in for SQL Server, for the example and the tests; it is not SQL Server. It answers
' System.Data.SqlClient with the part of TDS (MS-TDS) that the client sends with Encrypt off, on
' 127.0.0.1, and runs each statement on SQLite through Microsoft.Data.Sqlite: the SQL is SQLite's.
Public Class TdsServer
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, 0, &H34}
    Private ReadOnly Client As Stream
    Private ReadOnly Db As SqliteConnection
    Private ReadOnly Output As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Output)
    Private TranId As Long

    Private Sub New(stream As Stream, dbFile As String)
        Client = stream
        Db = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = dbFile}.ToString())
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1:port while the process runs. Each client connection is served on its
    ''' own thread with its own SQLite connection to dbFile.
    ''' </summary>
    Public Shared Sub Start(port As Integer, dbFile As String)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(
            Sub()
                Do
                    Dim server As New TdsServer(listener.AcceptTcpClient().GetStream(), dbFile)
                    Call New Thread(AddressOf server.Serve) With {.IsBackground = True}.Start()
                Loop
            End Sub) With {.IsBackground = True}
        accept.Start()
    End Sub

    Private Sub Serve()
        Try
            Db.Open()
            Dim type, status As Byte, payload As Byte()
            Do
                payload = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                ' A pooled connection's reset flag: drop what its last user left uncommitted.
                If (status And 8) <> 0 AndAlso SQLitePCL.raw.sqlite3_get_autocommit(Db.Handle) = 0 Then Exec("ROLLBACK")
                Select Case type
                    Case &H12 ' PRELOGIN: version, then encryption not supported
                        B(0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2)
                    Case &H10 ' LOGIN7: any user and password
                        Sized(&HAD, Sub()
                                        B(1, &H74, 0, 0, 4)
                                        BVarChar("SQLite stand-in")
                                        B(16, 0, 0, 0)
                                    End Sub)
                        ' The database is always reported as master and the packet size as 4096,
                        ' whatever LOGIN7 asked for, where SQL Server reports the login's database
                        ' and the size it granted.
                        EnvChange(1, U("master"), {}, 2)
                        EnvChange(7, Collation, {})
                        EnvChange(4, U("4096"), U("4096"), 2)
                        Done(&HFD, 0, 0, 0)
                    Case 1, 3, &HE ' SQL batch, RPC, transaction manager request
                        Request(type, New BinaryReader(New MemoryStream(payload)))
                End Select
                Send()
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            Client.Dispose()
            Db.Dispose()
        End Try
    End Sub

    Private Sub Request(type As Byte, r As BinaryReader)
        r.BaseStream.Position = r.ReadInt32() ' past ALL_HEADERS
        Dim more As Byte = If(type = 3, &HFF, &HFD)
        Try
            Select Case type
                Case 1
                    Run(Encoding.Unicode.GetString(r.ReadBytes(Remaining(r))), New List(Of SqliteParameter), more)
                Case 3
                    Rpc(r)
                Case &HE
                    Transaction(r)
            End Select
        Catch ex As Exception
            Sized(&HAA, Sub()
                            ' The error number is SQLite's error code, or 50000 for any other
                            ' exception, always at severity 16, whereas SQL Server sends its own
                            ' numbers, such as 208 for an unknown table.
                            W.Write(If(TypeOf ex Is SqliteException, CType(ex, SqliteException).SqliteErrorCode, 50000))
                            B(1, 16)
                            W.Write(CUShort(ex.Message.Length))
                            W.Write(U(ex.Message))
                            BVarChar("stand-in")
                            BVarChar("")
                            W.Write(1)
                        End Sub)
            Done(more, 2, 0, 0)
        End Try
        If type = 3 Then B(&H79, 0, 0, 0, 0) ' RETURNSTATUS 0
        Done(If(type = 3, &HFE, &HFD), 0, 0, 0)
    End Sub

    ''' <summary>sp_executesql: the statement, the parameters' declaration, then the parameters.</summary>
    Private Sub Rpc(r As BinaryReader)
        Dim nameLength = r.ReadUInt16()
        r.ReadBytes(If(nameLength = &HFFFF, 2, nameLength * 2)) ' procedure id or name
        r.ReadUInt16() ' option flags
        Dim values As New List(Of SqliteParameter)
        Do While Remaining(r) > 0
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status flags
            values.Add(New SqliteParameter(name, If(ReadValue(r), DBNull.Value)))
        Loop
        ' The procedure's name is ignored and every RPC runs as sp_executesql, taking parameter 0
        ' as the statement and skipping parameter 1, the declaration; SQL Server would run
        ' whichever procedure was named.
        Run(CStr(values(0).Value), values.Skip(2).ToList(), &HFF)
    End Sub

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H6D ' INTN, FLTN
                r.ReadByte()
                Dim data = r.ReadBytes(r.ReadByte())
                If data.Length = 0 Then Return Nothing
                If type = &H6D Then Return BitConverter.ToDouble(data, 0)
                Return If(data.Length = 4, BitConverter.ToInt32(data, 0), BitConverter.ToInt64(data, 0))
            Case &HE7 ' NVARCHAR, in PLP chunks when its size is MAX
                Dim size = r.ReadUInt16()
                r.ReadBytes(5) ' collation
                If size < &HFFFF Then
                    Dim n = r.ReadUInt16()
                    Return If(n = &HFFFF, Nothing, Encoding.Unicode.GetString(r.ReadBytes(n)))
                End If
                If r.ReadInt64() = -1 Then Return Nothing
                Dim text As Byte() = {}
                Do
                    Dim chunk = r.ReadInt32()
                    If chunk = 0 Then Return Encoding.Unicode.GetString(text)
                    text = text.Concat(r.ReadBytes(chunk)).ToArray()
                Loop
            Case &H63 ' NTEXT, sent for a long statement
                r.ReadBytes(9) ' size and collation
                Dim n = r.ReadInt32()
                Return If(n = -1, Nothing, Encoding.Unicode.GetString(r.ReadBytes(n)))
        End Select
        ' A parameter of any type but int, float, nvarchar or ntext ends here and the request
        ' comes back as an error, where SQL Server accepts many more types.
        Throw New NotSupportedException("The SQL Server stand-in does not read TDS type " & type)
    End Function

    Private Sub Transaction(r As BinaryReader)
        Dim id = BitConverter.GetBytes(TranId)
        Select Case r.ReadUInt16()
            Case 5 ' TM_BEGIN_XACT
                ' The isolation level that follows in the request is not read, so a level the
                ' client asks for has no effect here, unlike on SQL Server.
                Exec("BEGIN")
                TranId += 1
                EnvChange(8, BitConverter.GetBytes(TranId), {})
            Case 7 ' TM_COMMIT_XACT
                Exec("COMMIT")
                EnvChange(9, {}, id)
            Case 8 ' TM_ROLLBACK_XACT
                Exec("ROLLBACK")
                EnvChange(10, {}, id)
        End Select
    End Sub

    Private Sub Run(sql As String, params As List(Of SqliteParameter), more As Byte)
        Using cm = Db.CreateCommand()
            cm.CommandText = sql
            cm.Parameters.AddRange(params)
            ' Microsoft.Data.Sqlite's RecordsAffected repeats the last DML count after DDL.
            Dim changes = SQLitePCL.raw.sqlite3_total_changes(Db.Handle)
            Using rd = cm.ExecuteReader()
                Do
                    If rd.FieldCount > 0 Then Result(rd, more)
                Loop While rd.NextResult()
                Done(more, If(rd.RecordsAffected < 0, 1, &H11), 0, SQLitePCL.raw.sqlite3_total_changes(Db.Handle) - changes)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Writes one result set. A column takes the widest kind among its values (1 bigint, 2 float,
    ''' 3 nvarchar(max)), or its declared type when it holds no value.
    ''' </summary>
    Private Sub Result(rd As SqliteDataReader, more As Byte)
        Dim rows As New List(Of Object())
        Do While rd.Read()
            Dim row(rd.FieldCount - 1) As Object
            rd.GetValues(row)
            rows.Add(row)
        Loop
        Dim kinds(rd.FieldCount - 1) As Integer
        B(&H81)
        W.Write(CUShort(rd.FieldCount))
        For i = 0 To kinds.Length - 1
            For Each row In rows
                kinds(i) = Math.Max(kinds(i), If(TypeOf row(i) Is Long, 1, If(TypeOf row(i) Is Double, 2, If(TypeOf row(i) Is DBNull, 0, 3))))
            Next
            If kinds(i) = 0 Then
                Dim declared = rd.GetDataTypeName(i).ToUpperInvariant()
                kinds(i) = If(declared.Contains("INT"), 1, If({"REA", "FLOA", "DOUB"}.Any(Function(t) declared.Contains(t)), 2, 3))
            End If
            W.Write(0) ' user type
            B(1, 0) ' nullable
            ' Every column goes out as bigint, float or nvarchar(max), whatever its declared type,
            ' so COUNT(*) reaches the client as Int64 here but as Int32 from SQL Server.
            Select Case kinds(i)
                Case 1 : B(&H26, 8)
                Case 2 : B(&H6D, 8)
                Case Else
                    B(&HE7, &HFF, &HFF)
                    W.Write(Collation)
            End Select
            BVarChar(rd.GetName(i))
        Next
        For Each row In rows
            B(&HD1)
            For i = 0 To row.Length - 1
                If TypeOf row(i) Is DBNull Then
                    If kinds(i) = 3 Then W.Write(-1L) Else B(0)
                ElseIf kinds(i) = 1 Then
                    B(8)
                    W.Write(CLng(row(i)))
                ElseIf kinds(i) = 2 Then
                    B(8)
                    W.Write(CDbl(row(i)))
                Else
                    Dim text = U(Convert.ToString(row(i), Globalization.CultureInfo.InvariantCulture))
                    W.Write(CLng(text.Length))
                    If text.Length > 0 Then W.Write(text.Length) : W.Write(text)
                    W.Write(0)
                End If
            Next
        Next
        Done(more, &H11, &HC1, rows.Count)
    End Sub

    Private Sub Exec(sql As String)
        Using cm = Db.CreateCommand()
            cm.CommandText = sql
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New List(Of Byte), head(7) As Byte
        status = 0
        Do
            If Client.Read(head, 0, 1) = 0 Then Return Nothing
            Client.ReadExactly(head, 1, 7)
            type = head(0)
            status = status Or head(1)
            Dim part(head(2) * 256 + head(3) - 9) As Byte
            Client.ReadExactly(part, 0, part.Length)
            body.AddRange(part)
            If (head(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    ''' <summary>Sends what was written as tabular result packets of at most 4096 bytes.</summary>
    Private Sub Send()
        Dim data = Output.ToArray(), id = 1
        For offset = 0 To data.Length - 1 Step 4088
            Dim n = Math.Min(4088, data.Length - offset)
            Client.Write(New Byte() {4, If(offset + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, id And 255, 0}, 0, 8)
            Client.Write(data, offset, n)
            id += 1
        Next
        Output.SetLength(0)
    End Sub

    Private Sub Sized(token As Byte, body As Action)
        B(token)
        Dim at = Output.Position
        W.Write(0US)
        body()
        Output.Position = at
        W.Write(CUShort(Output.Length - at - 2))
        Output.Position = Output.Length
    End Sub

    Private Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte(), Optional unit As Integer = 1)
        Sized(&HE3, Sub()
                        B(type, newValue.Length \ unit)
                        W.Write(newValue)
                        B(oldValue.Length \ unit)
                        W.Write(oldValue)
                    End Sub)
    End Sub

    Private Sub Done(token As Byte, status As UShort, command As UShort, count As Long)
        B(token)
        W.Write(status)
        W.Write(command)
        W.Write(count)
    End Sub

    Private Sub BVarChar(text As String)
        B(text.Length)
        W.Write(U(text))
    End Sub

    Private Sub B(ParamArray bytes As Byte())
        W.Write(bytes)
    End Sub

    Private Shared Function U(text As String) As Byte()
        Return Encoding.Unicode.GetBytes(text)
    End Function

    Private Shared Function Remaining(r As BinaryReader) As Integer
        Return CInt(r.BaseStream.Length - r.BaseStream.Position)
    End Function
End Class

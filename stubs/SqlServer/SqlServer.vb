' Stand-in for the head office's SQL Server, which can't be had here: it speaks just enough TDS
' (no TLS) for System.Data.SqlClient and runs the two stored procedures that the sync service
' calls, spsyncdata_pc and spcashdisbursement_pc, on tables kept in memory.
' Usage: mono SqlServer.exe [port], 1433 by default; it listens on 127.0.0.1.
Public Module SqlServer
    ' Each table type's columns, in the order the client sends them.
    Private ReadOnly Types As New Dictionary(Of String, String()) From {
        {"cashflow_pc_type", {"cashinid", "cashindate", "amount", "datecreated", "dateupdated", "dateapproved"}},
        {"cashdisbursement_pc_type", {"cdid", "cddate", "amount", "datecreated", "dateupdated", "dateapproved"}},
        {"expenses_pc_type", {"expenseid", "actualdate", "amount", "datecreated", "dateupdated", "dateapproved"}},
        {"warehouses_pc_type", {"accountid", "accountname", "datecreated", "dateupdated", "dateapproved"}},
        {"vendor_pc_type", {"vendorid", "vendorname", "datecreated", "dateupdated", "dateapproved"}}}
    ' Each tagname's table, as Service.transact maps them.
    Private ReadOnly Tags As New Dictionary(Of String, String) From {
        {"CASH IN : ", "cashflow_pc_type"}, {"CASH TRANSFER : ", "cashflow_pc_type"}, {"CASH RETURN : ", "cashflow_pc_type"},
        {"CASH DISBURSEMENT : ", "cashdisbursement_pc_type"}, {"EXPENSES : ", "expenses_pc_type"},
        {"ACCOUNTS : ", "warehouses_pc_type"}, {"VENDORS : ", "vendor_pc_type"}}
    ' Every row of every table, with its table, tagname, branchid, warehouseid and branchtype.
    Private ReadOnly Rows As New List(Of Dictionary(Of String, Object))
    Private ReadOnly SyncDates As String() = {"datecreated", "dateupdated", "dateapproved"}
    Private ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    Sub Main(args As String())
        Start(If(args.Length > 0, CInt(args(0)), 1433))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Listens on 127.0.0.1 at the port (0: any free one) and gives the port.
    Public Function Start(port As Integer) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accept As New Thread(Sub()
                                     Do
                                         Dim session As New Thread(AddressOf Serve) With {.IsBackground = True}
                                         session.Start(listener.AcceptTcpClient())
                                     Loop
                                 End Sub) With {.IsBackground = True}
        accept.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(client As Object)
        Dim size = 4096
        Using stream As Stream = client.GetStream()
            Try
                Do
                    Dim type As Integer
                    Dim r As New BinaryReader(New MemoryStream(Receive(stream, type)), Encoding.Unicode)
                    Dim w As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
                    Select Case type
                        Case &H12 ' PRELOGIN: version 11.0, encryption not supported
                            w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2})
                        Case &H10 ' LOGIN7: any login is taken
                            r.BaseStream.Position = 8
                            size = r.ReadInt32()
                            EnvChange(w, 7, {CByte(5)}.Concat(Collation).Concat({CByte(0)}).ToArray())
                            EnvChange(w, 4, VarChar(size.ToString()).Concat(VarChar(size.ToString())).ToArray())
                            w.Write(CByte(&HAD))
                            w.Write(CShort(10 + 2 * 9))
                            w.Write(New Byte() {1, &H74, 0, 0, 4})
                            w.Write(VarChar("SqlServer"))
                            w.Write(New Byte() {11, 0, 0, 0})
                            Done(w, &HFD, 0, 0, 0)
                        Case 3 ' RPC
                            Rpc(r, w)
                    End Select
                    Send(stream, CType(w.BaseStream, MemoryStream).ToArray(), size)
                Loop
            Catch ex As Exception ' the client is gone
            End Try
        End Using
    End Sub

    ' A message's data: its packets, up to the one marked last.
    Private Function Receive(stream As Stream, ByRef type As Integer) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            Fill(stream, header)
            type = header(0)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            Fill(stream, data)
            message.Write(data, 0, data.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Sub Fill(stream As Stream, buffer As Byte())
        Dim done = 0
        While done < buffer.Length
            Dim n = stream.Read(buffer, done, buffer.Length - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
    End Sub

    ' A reply, in packets of the size the login agreed.
    Private Sub Send(stream As Stream, data As Byte(), size As Integer)
        Dim done = 0
        Do
            Dim n = Math.Min(size - 8, data.Length - done)
            stream.Write(New Byte() {4, If(done + n = data.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            stream.Write(data, done, n)
            done += n
        Loop Until done = data.Length
    End Sub

    Private Sub Rpc(r As BinaryReader, w As BinaryWriter)
        ' The ALL_HEADERS block is skipped unread, so any transaction descriptor the client sends
        ' is ignored and each call acts at once on the shared rows, where SQL Server would run it
        ' inside that transaction.
        r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
        Dim proc As New String(r.ReadChars(r.ReadUInt16()))
        r.ReadUInt16() ' option flags
        Dim answer As New BinaryWriter(New MemoryStream(), Encoding.Unicode)
        Try
            Dim p As New Dictionary(Of String, Object)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim name = New String(r.ReadChars(r.ReadByte())).TrimStart("@"c)
                r.ReadByte() ' status
                p(name) = ReadValue(r, ReadType(r))
            End While
            ' Every call runs alone under this one lock, whereas SQL Server runs calls from
            ' separate connections side by side.
            SyncLock Rows
                Run(proc, p, answer)
            End SyncLock
            w.Write(CType(answer.BaseStream, MemoryStream).ToArray())
            w.Write(CByte(&H79)) ' return status
            w.Write(0)
            Done(w, &HFE, 0, 0, 0)
        Catch ex As Exception
            Dim message = ex.Message
            w.Write(CByte(&HAA))
            w.Write(CShort(14 + 2 * message.Length + 2 * proc.Length))
            w.Write(50000)
            w.Write(New Byte() {1, 16}) ' state, class
            w.Write(CShort(message.Length))
            w.Write(message.ToCharArray())
            w.Write(VarChar(""))
            w.Write(VarChar(proc))
            w.Write(1) ' line
            Done(w, &HFE, 2, 0, 0)
        End Try
    End Sub

    Private Sub Run(proc As String, p As Dictionary(Of String, Object), w As BinaryWriter)
        If Not {"spsyncdata_pc", "spcashdisbursement_pc"}.Contains(proc) Then Throw New Exception("Could not find stored procedure '" & proc & "'.")
        Select Case proc & " " & p("operation") & " " & p("soperation")
            Case "spsyncdata_pc 4 0" ' adds the rows of the table-valued parameter to its table
                Dim table = Types.Keys.First(Function(name) p.ContainsKey(name))
                Dim added As New List(Of Dictionary(Of String, Object))
                For Each values As Object() In p(table)
                    Dim row As New Dictionary(Of String, Object) From {{"table", table}, {"tagname", p("tagname")},
                        {"branchid", p("branchid")}, {"warehouseid", p("warehouseid")}, {"branchtype", p("branchtype")}}
                    For i = 0 To values.Length - 1
                        row(Types(table)(i)) = Store(Types(table)(i), values(i))
                    Next
                    added.Add(row)
                Next
                Rows.AddRange(added)
                Done(w, &HFF, &H11, &HC3, p(table).Count)
            Case "spsyncdata_pc 3 0" ' the tagname's rows changed since the sync dates
                Dim table = Tags(p("tagname"))
                Dim since = SyncDates.Select(Function(d) If(ToDate(p(d & "sync")), Date.MinValue)).ToArray()
                Result(w, Types(table), Tagged(table, p).Where(
                    Function(row) Enumerable.Range(0, 3).Any(Function(i) row(SyncDates(i)) IsNot Nothing AndAlso row(SyncDates(i)) > since(i))).
                    Select(Function(row) Types(table).Select(Function(c) row(c)).ToArray()))
            Case "spsyncdata_pc 5 0" ' the latest dates of the tagname's rows
                Dim found = Tagged(Tags(p("tagname")), p).ToList()
                Result(w, SyncDates, {SyncDates.Select(Function(d) found.Select(Function(row) row(d)).Max()).ToArray()})
            Case "spsyncdata_pc 0 0" ' removes the branch's rows of a table
                Done(w, &HFF, &H11, &HC4, Rows.RemoveAll(Function(row) row("table") = p("tablename") AndAlso AtBranch(row, p)))
            Case "spcashdisbursement_pc 0 9" ' the branch's highest cdid
                Result(w, {"cdid"}, {New Object() {Rows.Where(Function(row) row("table") = "cashdisbursement_pc_type" AndAlso AtBranch(row, p)).
                    Select(Function(row) row("cdid")).OrderBy(Function(v) Val(v)).LastOrDefault()}})
            Case Else
                Throw New Exception("Unknown operation " & p("operation") & ", " & p("soperation") & " of " & proc & ".")
        End Select
    End Sub

    Private Function Tagged(table As String, p As Dictionary(Of String, Object)) As IEnumerable(Of Dictionary(Of String, Object))
        Return Rows.Where(Function(row) row("table") = table AndAlso row("tagname") = p("tagname") AndAlso AtBranch(row, p))
    End Function

    Private Function AtBranch(row As Dictionary(Of String, Object), p As Dictionary(Of String, Object)) As Boolean
        Return row("branchid") = p("branchid") AndAlso row("warehouseid") = p("warehouseid")
    End Function

    Private Function DateColumn(name As String) As Boolean
        Return name.StartsWith("date") OrElse name.EndsWith("date")
    End Function

    Private Function ToDate(text As String) As Object
        Return If(String.IsNullOrEmpty(text), Nothing, CObj(Date.Parse(text, CultureInfo.InvariantCulture)))
    End Function

    ' A date column keeps a date, from a date or its text; any other column keeps text. NULL stays NULL.
    Private Function Store(column As String, value As Object) As Object
        If DateColumn(column) Then Return If(TypeOf value Is String, ToDate(value), value)
        Return If(value Is Nothing, Nothing, Convert.ToString(value, CultureInfo.InvariantCulture))
    End Function

    ' TYPE_INFO: the type and its length; a table type's is the list of its columns' types.
    Private Function ReadType(r As BinaryReader) As Object()
        Dim type As Integer = r.ReadByte()
        Select Case type
            Case &HE7 ' nvarchar: max length, collation
                Dim length As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Return {type, length}
            Case &HF3 ' table type: its name, columns and end
                For i = 1 To 3
                    r.ReadChars(r.ReadByte())
                Next
                Dim columns As New List(Of Object())
                Dim count As Integer = r.ReadUInt16()
                For i = 1 To If(count = &HFFFF, 0, count)
                    r.ReadBytes(6) ' user type, flags
                    columns.Add(ReadType(r))
                    r.ReadChars(r.ReadByte())
                Next
                r.ReadByte()
                Return {type, columns}
            Case &H26, &H68, &H6D, &H6F, &H2A ' intn, bitn, floatn, datetimen: their size; datetime2: its scale
                Return {type, r.ReadByte()}
        End Select
        ' A parameter of any other type fails the whole call with this message, though SQL Server
        ' accepts every TDS type.
        Throw New NotSupportedException("type " & type)
    End Function

    Private Function ReadValue(r As BinaryReader, type As Object()) As Object
        If type(0) = &HF3 Then
            Dim table As New List(Of Object())
            While r.ReadByte() = 1 ' a row; 0 ends them
                table.Add(CType(type(1), List(Of Object())).Select(Function(column) ReadValue(r, column)).ToArray())
            End While
            Return table
        End If
        Dim data As Byte()
        If type(0) = &HE7 AndAlso type(1) = &HFFFF Then ' in chunks, after the whole length
            If r.ReadInt64() = -1 Then Return Nothing
            Dim chunks As New MemoryStream
            Dim n = r.ReadInt32()
            While n > 0
                chunks.Write(r.ReadBytes(n), 0, n)
                n = r.ReadInt32()
            End While
            data = chunks.ToArray()
        ElseIf type(0) = &HE7 Then
            Dim n As Integer = r.ReadUInt16()
            If n = &HFFFF Then Return Nothing
            data = r.ReadBytes(n)
        Else
            data = r.ReadBytes(r.ReadByte())
            If data.Length = 0 Then Return Nothing
        End If
        Select Case type(0)
            Case &HE7 : Return Encoding.Unicode.GetString(data)
            Case &H26 : Return BitConverter.ToInt64(data, 0)
            Case &H68 : Return data(0) <> 0
            Case &H6D : Return BitConverter.ToDouble(data, 0)
            Case &H2A ' time in units of the scale, then days since 0001-01-01
                Dim time = BitConverter.ToInt64(data.Take(data.Length - 3).Concat(New Byte(7) {}).ToArray(), 0)
                Dim days = BitConverter.ToInt32(data.Skip(data.Length - 3).Concat({CByte(0)}).ToArray(), 0)
                Return New Date(days * TimeSpan.TicksPerDay + time * CLng(10 ^ (7 - type(1))))
            Case Else : Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddTicks(BitConverter.ToUInt32(data, 4) * 100000L \ 3)
        End Select
    End Function

    ' A result set: datetime columns for dates, nvarchar(max) for the others, then its row count.
    Private Sub Result(w As BinaryWriter, columns As String(), values As IEnumerable(Of Object()))
        w.Write(CByte(&H81))
        w.Write(CShort(columns.Length))
        For Each column In columns
            w.Write(0) ' user type
            w.Write(CShort(1)) ' nullable
            If DateColumn(column) Then
                w.Write(New Byte() {&H6F, 8})
            Else
                w.Write(New Byte() {&HE7, &HFF, &HFF})
                w.Write(Collation)
            End If
            w.Write(VarChar(column))
        Next
        Dim count = 0
        For Each row In values
            w.Write(CByte(&HD1))
            For i = 0 To columns.Length - 1
                If DateColumn(columns(i)) And row(i) Is Nothing Then
                    w.Write(CByte(0))
                ElseIf DateColumn(columns(i)) Then
                    Dim d As Date = row(i)
                    w.Write(CByte(8))
                    w.Write((d.Date - New Date(1900, 1, 1)).Days)
                    w.Write(CInt(d.TimeOfDay.Ticks * 3 \ 100000))
                ElseIf row(i) Is Nothing Then
                    w.Write(-1L)
                Else
                    Dim text = Encoding.Unicode.GetBytes(row(i))
                    w.Write(CLng(text.Length))
                    If text.Length > 0 Then
                        w.Write(text.Length)
                        w.Write(text)
                    End If
                    w.Write(0)
                End If
            Next
            count += 1
        Next
        Done(w, &HFF, &H11, &HC1, count)
    End Sub

    Private Sub Done(w As BinaryWriter, token As Byte, status As Short, command As Short, count As Long)
        w.Write(token)
        w.Write(status)
        w.Write(command)
        w.Write(count)
    End Sub

    Private Sub EnvChange(w As BinaryWriter, type As Byte, values As Byte())
        w.Write(CByte(&HE3))
        w.Write(CShort(values.Length + 1))
        w.Write(type)
        w.Write(values)
    End Sub

    Private Function VarChar(text As String) As Byte()
        Return {CByte(text.Length)}.Concat(Encoding.Unicode.GetBytes(text)).ToArray()
    End Function
End Module

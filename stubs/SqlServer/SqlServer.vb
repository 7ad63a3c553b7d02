''' <summary>
''' Stand-in for SQL Server: a small TDS listener on 127.0.0.1 that runs the stored procedures of the
''' given scripts on an in-memory SQLite database. It answers only what System.Data.SqlClient sends for
''' the calls of DataAccess.Job: PRELOGIN, LOGIN7 and RPC calls with Integer and Boolean parameters.
''' </summary>
Public Module SqlServer

  Private Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

  Sub Main(args As String())
    Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & Start(CInt(args(0)), args.Skip(1).ToArray()))
    Thread.Sleep(Timeout.Infinite)
  End Sub

  Public Function Start(port As Integer, ParamArray scripts As String()) As Integer

    Dim db As New SqliteConnection("Data Source=:memory:")
    Dim procedures As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    db.Open()
    ' GETDATE returns text cut to whole seconds here, while SQL Server returns a datetime with
    ' fractions of a second.
    db.CreateFunction("GETDATE", Function() DateTime.Now.ToString(DateFormat), False)
    ' The datepart argument is ignored, so n is always added as minutes, unlike SQL Server, where
    ' DATEADD(hour, 1, d) adds an hour.
    db.CreateFunction("DATEADD", Function(part As String, n As Integer, d As String) CDate(d).AddMinutes(n).ToString(DateFormat), False)
    ' DATEDIFF also counts minutes whatever the datepart is, while SQL Server counts the
    ' boundaries of the unit that is named.
    db.CreateFunction("DATEDIFF", Function(part As String, a As String, b As String) DateDiff(DateInterval.Minute, CDate(a), CDate(b)), False)

    For Each script In scripts
      Dim text = Regex.Replace(File.ReadAllText(script), "(DATEADD|DATEDIFF)\((\w+),", "$1('$2',", RegexOptions.IgnoreCase)
      For Each batch In Regex.Split(text, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Dim m = Regex.Match(batch, "^\s*CREATE\s+PROCEDURE\s+(\w+).*?\bAS\b(.*)", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If m.Success Then
          procedures(m.Groups(1).Value) = m.Groups(2).Value
        ElseIf batch.Trim <> "" Then
          Dim cmd = db.CreateCommand()
          cmd.CommandText = batch
          cmd.ExecuteNonQuery()
        End If
      Next
    Next

    Dim listener As New TcpListener(IPAddress.Loopback, port)
    listener.Start()
    Dim accept As New Thread(Sub()
                               Do
                                 Dim client = listener.AcceptTcpClient()
                                 Dim t As New Thread(Sub() Serve(client, db, procedures)) With {.IsBackground = True}
                                 t.Start()
                               Loop
                             End Sub) With {.IsBackground = True}
    accept.Start()
    Return CType(listener.LocalEndpoint, IPEndPoint).Port

  End Function

  Private Sub Serve(client As TcpClient, db As SqliteConnection, procedures As Dictionary(Of String, String))

    Using client
      Dim s = client.GetStream()
      Try
        Do
          ' A message may come in several packets; status bit 0 marks the last one.
          Dim header(7) As Byte, message As New MemoryStream
          Do
            s.ReadExactly(header)
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            s.ReadExactly(data)
            message.Write(data)
          Loop Until (header(1) And 1) = 1

          Dim w As New BinaryWriter(New MemoryStream)
          Select Case header(0)
            Case &H12 ' PRELOGIN: version 16.0, encryption not supported
              w.Write(New Byte() {0, 0, &HB, 0, 6, 1, 0, &H11, 0, 1, &HFF, &H10, 0, 0, 0, 0, 0, 2})
            Case &H10 ' LOGIN7: any login is accepted
              w.Write(CByte(&HAD))
              w.Write(CUShort(10 + 2 * "SqlServer".Length))
              w.Write(New Byte() {1, &H74, 0, 0, 4})
              WriteName(w, "SqlServer")
              w.Write(New Byte() {16, 0, 0, 0})
              WriteDone(w, &HFD, 0, 0)
            Case 3
              SyncLock db
                RunProcedure(message.ToArray(), w, db, procedures)
              End SyncLock
          End Select
          Send(s, CType(w.BaseStream, MemoryStream).ToArray())
        Loop
      Catch ex As Exception
        ' The client closed the connection, or a call failed: the connection is dropped.
        If Not TypeOf ex Is EndOfStreamException Then Console.Error.WriteLine(ex.Message)
      End Try
    End Using

  End Sub

  Private Sub RunProcedure(d As Byte(), w As BinaryWriter, db As SqliteConnection, procedures As Dictionary(Of String, String))

    ' Skip ALL_HEADERS, read the name and the option flags, then the parameters.
    Dim p = BitConverter.ToInt32(d, 0)
    Dim nameLength As Integer = BitConverter.ToUInt16(d, p)
    Dim body = procedures(Encoding.Unicode.GetString(d, p + 2, 2 * nameLength))
    p += 4 + 2 * nameLength

    Dim cmd = db.CreateCommand()
    Dim outputs As New List(Of Tuple(Of Integer, String, Byte))
    While p < d.Length
      Dim name = Encoding.Unicode.GetString(d, p + 1, 2 * d(p))
      p += 1 + 2 * d(p)
      If (d(p) And 1) = 1 Then outputs.Add(Tuple.Create(cmd.Parameters.Count, name, d(p + 1)))
      Dim length = d(p + 3)
      p += 4
      cmd.Parameters.AddWithValue(name, If(length = 0, DBNull.Value, If(length = 1, CInt(d(p)), BitConverter.ToInt32(d, p))))
      p += length
    End While

    For Each statement In body.Split(";"c).Where(Function(x) x.Trim <> "")
      Dim setter = Regex.Match(statement, "^\s*SET\s+(@\w+)\s*=(.*)$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
      ' SQL Server parses T-SQL itself, whereas here the body is split at every semicolon, and SET
      ' @x = expr is run as SELECT expr with the current parameter values.
      cmd.CommandText = If(setter.Success, "SELECT " & setter.Groups(2).Value, statement)
      Using r = cmd.ExecuteReader()
        If setter.Success Then
          r.Read()
          cmd.Parameters(setter.Groups(1).Value).Value = r.GetValue(0)
        ElseIf r.FieldCount > 0 Then
          WriteResult(w, r)
        End If
      End Using
    Next

    w.Write(CByte(&H79))
    w.Write(0)
    For Each o In outputs
      w.Write(CByte(&HAC))
      w.Write(CUShort(o.Item1))
      WriteName(w, o.Item2)
      w.Write(CByte(1))
      w.Write(0)
      w.Write(CUShort(1))
      WriteTypeInfo(w, o.Item3)
      WriteValue(w, o.Item3, cmd.Parameters(o.Item2).Value)
    Next
    WriteDone(w, &HFE, 0, 0)

  End Sub

  Private Sub WriteResult(w As BinaryWriter, r As SqliteDataReader)

    ' Column types from the declared type: INT (INTN), BIT (BITN), anything else NVARCHAR.
    Dim types(r.FieldCount - 1) As Byte
    w.Write(CByte(&H81))
    w.Write(CUShort(r.FieldCount))
    For i = 0 To r.FieldCount - 1
      Select Case r.GetDataTypeName(i).ToUpperInvariant()
        Case "INT" : types(i) = &H26
        Case "BIT" : types(i) = &H68
        ' Unlike SQL Server, which sends datetime columns as datetime, these columns arrive as
        ' NVARCHAR text.
        Case Else : types(i) = &HE7
      End Select
      w.Write(0)
      w.Write(CUShort(1))
      WriteTypeInfo(w, types(i))
      WriteName(w, r.GetName(i))
    Next

    Dim rows = 0
    While r.Read()
      w.Write(CByte(&HD1))
      For i = 0 To r.FieldCount - 1
        WriteValue(w, types(i), r.GetValue(i))
      Next
      rows += 1
    End While
    WriteDone(w, &HFF, &H11, rows)

  End Sub

  Private Sub WriteTypeInfo(w As BinaryWriter, type As Byte)
    w.Write(type)
    If type = &HE7 Then
      w.Write(CUShort(8000))
      w.Write(New Byte() {9, 4, &HD0, 0, &H34})
    Else
      w.Write(CByte(If(type = &H26, 4, 1)))
    End If
  End Sub

  Private Sub WriteValue(w As BinaryWriter, type As Byte, value As Object)
    If type = &HE7 Then
      Dim bytes = If(IsDBNull(value), Nothing, Encoding.Unicode.GetBytes(CStr(value)))
      w.Write(If(bytes Is Nothing, &HFFFFUS, CUShort(bytes.Length)))
      If bytes IsNot Nothing Then w.Write(bytes)
    ElseIf IsDBNull(value) Then
      w.Write(CByte(0))
    Else
      Dim size = If(type = &H26, 4, 1)
      w.Write(CByte(size))
      w.Write(BitConverter.GetBytes(CLng(value)), 0, size)
    End If
  End Sub

  Private Sub WriteName(w As BinaryWriter, name As String)
    w.Write(CByte(name.Length))
    w.Write(Encoding.Unicode.GetBytes(name))
  End Sub

  Private Sub WriteDone(w As BinaryWriter, token As Byte, status As UShort, rows As Long)
    w.Write(token)
    w.Write(status)
    w.Write(CUShort(0))
    w.Write(rows)
  End Sub

  ' Every reply is packet type 4, split into packets of at most 4,000 data bytes.
  Private Sub Send(s As Stream, d As Byte())
    For offset = 0 To Math.Max(d.Length - 1, 0) Step 4000
      Dim n = Math.Min(4000, d.Length - offset)
      s.Write(New Byte() {4, If(offset + n >= d.Length, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte((offset \ 4000 + 1) And 255), 0})
      s.Write(d, offset, n)
    Next
  End Sub

End Module

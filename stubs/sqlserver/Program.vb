' Stand-in for SQL Server, not the real server: a small TDS 7.4 server on 127.0.0.1 that hands
' every statement on to PostgreSQL, one PostgreSQL database for each database named at login.
' It serves what the program's SqlClient calls need: pre-login without encryption, login, SQL
' batches, RPC calls of stored procedures (PostgreSQL functions of the same name, output
' parameters taken from the columns of the same name) and of sp_executesql, and the key
' information that CommandBehavior.KeyInfo asks for.
Imports System.Data
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Module Program
    Sub Main()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "1433")))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Dim t As New Threading.Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

''' <summary>
''' One client connection with its own PostgreSQL connection.
''' </summary>
Class Session
    ' SQL_Latin1_General_CP1_CI_AS: varchar values come as code page 1252.
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly client As TcpClient
    Private ReadOnly net As Stream
    Private packetSize As Integer = 4096
    Private pg As NpgsqlConnection
    Private ReadOnly buf As New MemoryStream
    Private ReadOnly w As New BinaryWriter(buf)
    Private data As Byte()
    Private pos As Integer

    Sub New(c As TcpClient)
        client = c
        net = c.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim type = ReadMessage()
                Dim final As Byte = If(type = 3, &HFE, &HFD)
                Try
                    Select Case type
                        ' Pre-login always gets this one fixed reply, whatever the client sent; a
                        ' real SQL Server answers according to the client's encryption request and
                        ' its own settings.
                        Case &H12 : w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2})
                        Case &H10 : Login()
                        Case 1
                            pos = I32()
                            Done(final, 0, 0, Execute(Encoding.Unicode.GetString(data, pos, data.Length - pos), New List(Of NpgsqlParameter), Nothing, &HFD))
                        Case 3 : Rpc()
                        Case 6 : Done(final, &H20, 0, -1)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    buf.SetLength(0)
                    Dim msg = ex.Message
                    ' Every failure is reported as error 50000, state 1, class 16 with the
                    ' PostgreSQL message text; a real SQL Server sends the error's own number and
                    ' severity, so SqlException.Number differs here.
                    w.Write(CByte(&HAA)) : w.Write(CShort(14 + 2 * msg.Length)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
                    w.Write(CShort(msg.Length)) : w.Write(Encoding.Unicode.GetBytes(msg)) : BVarChar("") : BVarChar("") : w.Write(0)
                    Done(final, 2, 0, -1)
                End Try
                Send()
            Loop
        Catch
            ' The client went away: the session ends.
        Finally
            If pg IsNot Nothing Then pg.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads one message, packet by packet, into data.
    Function ReadMessage() As Integer
        Dim ms As New MemoryStream
        Dim h(7) As Byte
        Do
            net.ReadExactly(h, 0, 8)
            Dim body((h(2) * 256 + h(3)) - 9) As Byte
            net.ReadExactly(body, 0, body.Length)
            ms.Write(body)
        Loop Until (h(1) And 1) = 1
        data = ms.ToArray()
        pos = 0
        Return h(0)
    End Function

    ' Sends the response built in buf as tabular-result packets.
    Sub Send()
        Dim all = buf.ToArray()
        Dim off = 0
        Do
            Dim n = Math.Min(packetSize - 8, all.Length - off)
            Dim last = off + n = all.Length
            net.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, 1, 0}, 0, 8)
            net.Write(all, off, n)
            off += n
        Loop Until off = all.Length
        buf.SetLength(0)
    End Sub

    Function U8() As Integer
        pos += 1
        Return data(pos - 1)
    End Function

    Function U16() As Integer
        pos += 2
        Return BitConverter.ToUInt16(data, pos - 2)
    End Function

    Function I32() As Integer
        pos += 4
        Return BitConverter.ToInt32(data, pos - 4)
    End Function

    Function Bytes(n As Integer) As Byte()
        pos += n
        Return data.AsSpan(pos - n, n).ToArray()
    End Function

    Sub BVarChar(s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        w.Write(token)
        w.Write(CShort(status Or If(count >= 0, &H10, 0)))
        w.Write(CShort(curCmd))
        w.Write(Math.Max(count, 0L))
    End Sub

    Sub EnvChange(type As Byte, value As String)
        w.Write(CByte(&HE3)) : w.Write(CShort(3 + 2 * value.Length)) : w.Write(type) : BVarChar(value) : w.Write(CByte(0))
    End Sub

    Sub Login()
        packetSize = BitConverter.ToInt32(data, 8)
        Dim db = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2)
        ' The login's user name and password are never checked: the PostgreSQL connection uses the
        ' credentials from PG_CONNECTION or the defaults, while a real SQL Server rejects a wrong
        ' login.
        Dim csb As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("PG_CONNECTION"), "Host=127.0.0.1;Username=postgres;Password=postgres")) With {.Database = db}
        pg = New NpgsqlConnection(csb.ConnectionString)
        pg.Open()
        EnvChange(1, db)
        EnvChange(4, packetSize.ToString())
        w.Write(CByte(&HE3)) : w.Write(CShort(8)) : w.Write(CByte(7)) : w.Write(CByte(5)) : w.Write(Collation) : w.Write(CByte(0))
        Dim name = "PostgreSQL stand-in"
        w.Write(CByte(&HAD)) : w.Write(CShort(10 + 2 * name.Length)) : w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        BVarChar(name) : w.Write(New Byte() {15, 0, 0, 0})
        Done(&HFD, 0, 0, -1)
    End Sub

    ' An RPC call: sp_executesql runs its statement, any other name calls the function of that name.
    Sub Rpc()
        pos = I32()
        Dim n = U16()
        Dim proc = If(n = &HFFFF, "sp_executesql", Encoding.Unicode.GetString(Bytes(2 * n)))
        If n = &HFFFF Then U16()
        U16()
        Dim ps As New List(Of NpgsqlParameter)
        Dim outs As New List(Of String)
        Do While pos < data.Length
            Dim name = Encoding.Unicode.GetString(Bytes(2 * U8())).TrimStart("@"c)
            If (U8() And 1) = 1 Then outs.Add(name)
            ps.Add(New NpgsqlParameter(name, ReadValue()))
        Loop
        Dim sql As String
        If proc.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            sql = CStr(ps(0).Value)
            ps.RemoveRange(0, Math.Min(2, ps.Count))
        Else
            sql = "SELECT * FROM " & proc & "(" & String.Join(", ", ps.Select(Function(p) p.ParameterName & " => @" & p.ParameterName)) & ")"
        End If
        Dim count = Execute(sql, ps, outs, &HFF)
        Done(&HFE, 0, 0, If(outs.Count = 0, count, -1))
    End Sub

    ' One parameter value of an RPC call.
    Function ReadValue() As Object
        Dim type = U8()
        Select Case type
            Case &H26, &H68, &H6F, &H6D ' INTN, BITN, DATETIMN, FLTN
                U8()
                Dim n = U8()
                If n = 0 Then Return DBNull.Value
                Dim b = Bytes(n)
                Select Case type
                    Case &H68 : Return b(0) <> 0
                    Case &H6F : Return New SqlDateTime(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4)).Value
                    Case &H6D : Return If(n = 4, CObj(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                End Select
                Select Case n
                    Case 8 : Return BitConverter.ToInt64(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                End Select
                Return CInt(b(0))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' n/var/char and var/binary
                Dim max = U16()
                If type <> &HA5 AndAlso type <> &HAD Then pos += 5
                Dim v As Byte() = Nothing
                If max = &HFFFF Then
                    Dim total = BitConverter.ToUInt64(data, pos)
                    pos += 8
                    If total <> UInt64.MaxValue Then
                        Dim ms As New MemoryStream
                        Dim chunk = I32()
                        Do While chunk > 0
                            ms.Write(Bytes(chunk))
                            chunk = I32()
                        Loop
                        v = ms.ToArray()
                    End If
                Else
                    Dim n = U16()
                    If n <> &HFFFF Then v = Bytes(n)
                End If
                If v Is Nothing Then Return DBNull.Value
                If type = &HA5 OrElse type = &HAD Then Return v
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(v)
        End Select
        ' Parameter types other than those listed, such as decimal or uniqueidentifier, fail here,
        ' whereas a real SQL Server accepts them.
        Throw New NotSupportedException("TDS type " & type & " is not served by the stand-in")
    End Function

    ' Runs the statement in PostgreSQL and writes its results; returns the rows affected.
    Function Execute(sql As String, ps As List(Of NpgsqlParameter), outs As List(Of String), doneToken As Byte) As Long
        Dim schemaOnly = Regex.IsMatch(sql, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        Dim keyInfo = Regex.IsMatch(sql, "SET\s+NO_BROWSETABLE\s+ON", RegexOptions.IgnoreCase)
        ' SET options are removed instead of applied (FMTONLY and NO_BROWSETABLE only steer the
        ' reader above); a real SQL Server applies them for the session.
        sql = Regex.Replace(Regex.Replace(sql, "\bSET\s+\w+\s+(ON|OFF)\b\s*;?", "", RegexOptions.IgnoreCase), "\[(\w+)\]", "$1")
        If sql.Trim() = "" Then Return -1
        Using cmd As New NpgsqlCommand(sql, pg)
            cmd.Parameters.AddRange(ps.ToArray())
            Using r = cmd.ExecuteReader(If(schemaOnly, CommandBehavior.SchemaOnly, 0) Or If(keyInfo, CommandBehavior.KeyInfo, 0))
                Do
                    If r.FieldCount = 0 Then Continue Do
                    Dim cols = r.GetColumnSchema()
                    If outs IsNot Nothing AndAlso outs.Count > 0 AndAlso cols.All(Function(c) outs.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase)) Then
                        ' The function's columns are the procedure's output parameters.
                        r.Read()
                        For Each c In cols
                            Dim i = ps.FindIndex(Function(p) String.Equals(p.ParameterName, c.ColumnName, StringComparison.OrdinalIgnoreCase))
                            w.Write(CByte(&HAC)) : w.Write(CShort(i)) : BVarChar("@" & ps(i).ParameterName) : w.Write(CByte(1)) : w.Write(0) : w.Write(CShort(0))
                            TypeInfo(c.DataType) : Value(c.DataType, r.GetValue(c.ColumnOrdinal.Value))
                        Next
                        Continue Do
                    End If
                    w.Write(CByte(&H81)) : w.Write(CShort(cols.Count))
                    For Each c In cols
                        w.Write(0) : w.Write(CShort(If(c.AllowDBNull = False, 8, 9))) : TypeInfo(c.DataType) : BVarChar(c.ColumnName)
                    Next
                    If keyInfo Then
                        ' TABNAME and COLINFO: the base table and key columns that SqlCommandBuilder needs.
                        Dim tables = cols.Select(Function(c) c.BaseTableName).Where(Function(t) Not String.IsNullOrEmpty(t)).Distinct().ToList()
                        w.Write(CByte(&HA4)) : w.Write(CShort(tables.Sum(Function(t) 3 + 2 * t.Length)))
                        For Each t In tables
                            w.Write(CByte(1)) : w.Write(CShort(t.Length)) : w.Write(Encoding.Unicode.GetBytes(t))
                        Next
                        w.Write(CByte(&HA5)) : w.Write(CShort(3 * cols.Count))
                        For i = 0 To cols.Count - 1
                            Dim table = tables.IndexOf(cols(i).BaseTableName) + 1
                            w.Write(CByte(i + 1)) : w.Write(CByte(table)) : w.Write(CByte(If(table = 0, 4, 0) Or If(cols(i).IsKey = True, 8, 0)))
                        Next
                    End If
                    Dim rows = 0L
                    Do While r.Read()
                        w.Write(CByte(&HD1))
                        For i = 0 To cols.Count - 1
                            Value(cols(i).DataType, r.GetValue(i))
                        Next
                        rows += 1
                    Loop
                    Done(doneToken, 1, &HC1, rows)
                Loop While r.NextResult()
                Return r.RecordsAffected
            End Using
        End Using
    End Function

    ' The TDS type for a column's .NET type: int, bigint, bit, datetime, varbinary(max), else nvarchar(max).
    Shared Function Kind(t As Type) As Byte
        ' A column of any other type, for example double or decimal, is described and sent as
        ' nvarchar(max) text, whereas a real SQL Server reports its own type, so SqlClient returns
        ' a string for it here.
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64 : Return &H26
            Case TypeCode.Boolean : Return &H68
            Case TypeCode.DateTime : Return &H6F
        End Select
        Return If(t Is GetType(Byte()), CByte(&HA5), CByte(&HE7))
    End Function

    Sub TypeInfo(t As Type)
        Dim k = Kind(t)
        w.Write(k)
        Select Case k
            Case &H26 : w.Write(CByte(If(t Is GetType(Long), 8, 4)))
            Case &H68 : w.Write(CByte(1))
            Case &H6F : w.Write(CByte(8))
            Case Else
                w.Write(CUShort(&HFFFF))
                If k = &HE7 Then w.Write(Collation)
        End Select
    End Sub

    Sub Value(t As Type, v As Object)
        Dim k = Kind(t)
        Dim isNull = v Is Nothing OrElse IsDBNull(v)
        If k = &HA5 OrElse k = &HE7 Then
            ' PLP: total length, one chunk, terminator.
            If isNull Then
                w.Write(UInt64.MaxValue)
                Return
            End If
            Dim b = If(k = &HA5, CType(v, Byte()), Encoding.Unicode.GetBytes(v.ToString()))
            w.Write(CULng(b.Length))
            If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
            w.Write(0)
        ElseIf isNull Then
            w.Write(CByte(0))
        ElseIf k = &H68 Then
            w.Write(CByte(1)) : w.Write(CBool(v))
        ElseIf k = &H6F Then
            Dim d As New SqlDateTime(CDate(v))
            w.Write(CByte(8)) : w.Write(d.DayTicks) : w.Write(d.TimeTicks)
        ElseIf t Is GetType(Long) Then
            w.Write(CByte(8)) : w.Write(CLng(v))
        Else
            w.Write(CByte(4)) : w.Write(CInt(v))
        End If
    End Sub
End Class

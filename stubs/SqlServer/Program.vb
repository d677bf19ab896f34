' Stand-in for Microsoft SQL Server on machines that have none: it speaks as much TDS 7.4 as Mono's SqlClient
' needs for what Form1 sends, and runs that T-SQL statement by statement, with PostgreSQL doing the data work.
' Usage: SqlServer [port]   (port 1433 unless given; PostgreSQL at PGHOST:PGPORT, else localhost:5432)
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Npgsql

''' <summary>
''' Accepts TDS connections on the loopback address, one background thread per Session, and answers
''' each client message in turn. The login is passed on to PostgreSQL, and SQL batches and RPC calls
''' are parsed with ScriptDom and run statement by statement. Variables, cursors, WHILE and IF are
''' kept in the session, while each expression or query is sent to PostgreSQL.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 1433))
        listener.Start()
        Do
            Dim session As New Session(listener.AcceptTcpClient())
            Call New Threading.Thread(AddressOf session.Serve) With {.IsBackground = True}.Start()
        Loop
    End Sub
End Module

Class Session
    ReadOnly Client As TcpClient
    ReadOnly Net As NetworkStream
    ReadOnly Out As New MemoryStream
    ReadOnly W As New BinaryWriter(Out)
    ReadOnly Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Cursors As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private Pg As NpgsqlConnection

    Sub New(client As TcpClient)
        Me.Client = client
        Net = client.GetStream()
    End Sub

    Sub Serve()
        Try
            Do
                Dim type As Byte, data = Receive(type)
                If data Is Nothing Then Exit Do
                Vars.Clear()
                Select Case type
                    Case &H12 : W.Write(New Byte() {0, 0, 16, 0, 6, 1, 0, 22, 0, 1, 2, 0, 23, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2, 0})
                    Case &H10 : Login(data)
                    Case 1 : Execute(Encoding.Unicode.GetString(data, BitConverter.ToInt32(data, 0), data.Length - BitConverter.ToInt32(data, 0)))
                    Case 3 : Rpc(data)
                    Case 6 : Done(&H20)
                End Select
                Send()
            Loop
        Catch ex As Exception
        Finally
            Pg?.Dispose()
            Client.Dispose()
        End Try
    End Sub

    ' One TDS message: its packets' data joined, or Nothing when the client has gone
    Function Receive(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream, header(7) As Byte
        Do
            If Not Fill(header) Then Return Nothing
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            If Not Fill(data) Then Return Nothing
            type = header(0)
            message.Write(data)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Function Fill(buffer As Byte()) As Boolean
        Dim n = 0
        While n < buffer.Length
            Dim m = Net.Read(buffer, n, buffer.Length - n)
            If m = 0 Then Return False
            n += m
        End While
        Return True
    End Function

    ' The reply built in Out, sent as tabular-result packets
    Sub Send()
        Dim data = Out.ToArray(), at = 0, id As Byte = 1
        Do
            Dim n = Math.Min(4088, data.Length - at)
            Net.Write(New Byte() {4, If(at + n = data.Length, 1, 0), (n + 8) \ 256, (n + 8) Mod 256, 0, 0, id, 0}, 0, 8)
            Net.Write(data, at, n)
            at += n : id = CByte((id + 1) Mod 256)
        Loop While at < data.Length
        Out.SetLength(0)
    End Sub

    ' A token with a length before its parts; a string part goes as B_VARCHAR
    Sub Token(kind As Byte, ParamArray parts() As Object)
        Dim body As New MemoryStream, b As New BinaryWriter(body)
        For Each p In parts
            If TypeOf p Is String Then
                b.Write(CByte(p.Length)) : b.Write(Encoding.Unicode.GetBytes(CStr(p)))
            Else
                b.Write(CType(If(TypeOf p Is Byte(), p, If(TypeOf p Is Byte, New Byte() {p}, BitConverter.GetBytes(p))), Byte()))
            End If
        Next
        W.Write(kind) : W.Write(CUShort(body.Length)) : W.Write(body.ToArray())
    End Sub

    Sub Done(status As Integer, Optional count As Long = 0)
        W.Write(CByte(&HFD)) : W.Write(CUShort(status)) : W.Write(CUShort(&HC1)) : W.Write(count)
    End Sub

    Sub Fail(message As String, number As Integer, level As Byte)
        Dim text = Encoding.Unicode.GetBytes(message)
        Token(&HAA, number, CByte(1), level, CUShort(message.Length), text, "", "", 1)
        Done(2)
    End Sub

    ' LOGIN7: user, password and database are handed on to PostgreSQL
    Sub Login(d As Byte())
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, at), BitConverter.ToUInt16(d, at + 2) * 2)
        Dim password = d.Skip(BitConverter.ToUInt16(d, 44)).Take(BitConverter.ToUInt16(d, 46) * 2).Select(Function(b) CByte(((b Xor &HA5) * 16 + (b Xor &HA5) \ 16) And 255)).ToArray()
        Dim cs As New NpgsqlConnectionStringBuilder With {
            .Host = If(Environment.GetEnvironmentVariable("PGHOST"), "localhost"),
            .Port = CInt(If(Environment.GetEnvironmentVariable("PGPORT"), "5432")),
            .Username = field(40), .Password = Encoding.Unicode.GetString(password), .Database = field(68), .Pooling = False}
        Try
            Pg = New NpgsqlConnection(cs.ConnectionString)
            Pg.Open()
            Token(&HE3, CByte(1), cs.Database, "")
            Token(&HE3, CByte(7), CByte(5), Collation, CByte(0))
            Token(&HAD, CByte(1), New Byte() {&H74, 0, 0, 4}, "Microsoft SQL Server", New Byte() {16, 0, 0, 0})
            Done(0)
        Catch ex As Exception
            ' Any failure to open PostgreSQL is reported as error 18456, as a SQL Server login
            ' failure is, but its text is PostgreSQL's message rather than SQL Server's "Login
            ' failed for user" wording.
            Fail(ex.Message, 18456, 14)
        End Try
    End Sub

    ' RPC sp_executesql: the statement (ntext), its declarations, then the parameters (nvarchar, as AddWithValue sends strings)
    Sub Rpc(d As Byte())
        Dim r As New BinaryReader(New MemoryStream(d)), names As New List(Of String), values As New List(Of Object)
        ' Unlike SQL Server, the procedure name or id is skipped without a check, so every RPC is
        ' run as sp_executesql, and only ntext and nvarchar parameters are accepted.
        r.ReadBytes(r.ReadInt32() - 4)
        If r.ReadUInt16() = &HFFFF Then r.ReadUInt16()
        r.ReadUInt16()
        While r.BaseStream.Position < d.Length
            names.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
            r.ReadByte()
            Dim type = r.ReadByte()
            r.ReadBytes(If(type = &H63, 4, 2) + 5)
            If type <> &H63 AndAlso type <> &HE7 Then Fail("Parameter type " & type & " is not supported here.", 8016, 16) : Return
            Dim n = If(type = &H63, r.ReadInt32(), r.ReadUInt16())
            values.Add(If(n = -1 OrElse n = &HFFFF, DBNull.Value, Encoding.Unicode.GetString(r.ReadBytes(n))))
        End While
        For i = 2 To names.Count - 1
            Vars(names(i)) = values(i)
        Next
        Execute(values(0))
    End Sub

    Sub Execute(sql As String)
        Try
            Dim errors As IList(Of ParseError) = Nothing
            Dim script = DirectCast(New TSql160Parser(True).Parse(New StringReader(sql), errors), TSqlScript)
            If errors.Count > 0 Then Throw New Exception(errors(0).Message)
            For Each batch In script.Batches
                For Each s In batch.Statements
                    Run(s)
                Next
            Next
            Done(0)
        Catch ex As Exception
            ' Each error ends the rest of the message and is reported as number 50000. SQL Server
            ' instead gives its own error number and carries on with the batch after most
            ' statement errors.
            Fail(ex.Message, 50000, 16)
        End Try
    End Sub

    ' Variables, the cursor, WHILE and IF are kept here; every expression and query goes to PostgreSQL
    Sub Run(s As Object)
        Select Case True
            ' SET options such as NOCOUNT have no effect, and CLOSE does nothing here, so a closed
            ' cursor still yields its remaining rows, while SQL Server refuses a fetch until the
            ' cursor is reopened.
            Case TypeOf s Is PredicateSetStatement, TypeOf s Is CloseCursorStatement
            Case TypeOf s Is DeclareVariableStatement
                For Each d In CType(s, DeclareVariableStatement).Declarations
                    Vars(d.VariableName.Value) = If(d.Value Is Nothing, DBNull.Value, Scalar(Command(d.Value, "SELECT ")))
                Next
            Case TypeOf s Is SetVariableStatement
                Vars(s.Variable.Name) = Scalar(Command(s.Expression, "SELECT "))
            Case TypeOf s Is DeclareCursorStatement
                Cursors(s.Name.Value) = s.CursorDefinition.Select
            Case TypeOf s Is OpenCursorStatement
                Cursors(s.Cursor.Name.Value) = New Queue(Of Object())(Query(SelectCommand(Cursors(s.Cursor.Name.Value), New List(Of String))).Rows)
            Case TypeOf s Is FetchCursorStatement
                Dim rows As Queue(Of Object()) = Cursors(s.Cursor.Name.Value)
                Vars("@@FETCH_STATUS") = If(rows.Count > 0, 0, -1)
                If rows.Count > 0 Then Assign(CType(s, FetchCursorStatement).IntoVariables.Select(Function(v) v.Name).ToList(), rows.Dequeue())
            Case TypeOf s Is DeallocateCursorStatement
                Cursors.Remove(s.Cursor.Name.Value)
            Case TypeOf s Is WhileStatement
                While Scalar(Command(s.Predicate, "SELECT "))
                    Run(s.Statement)
                End While
            Case TypeOf s Is IfStatement
                If Scalar(Command(s.Predicate, "SELECT ")) Then
                    Run(s.ThenStatement)
                ElseIf s.ElseStatement IsNot Nothing Then
                    Run(s.ElseStatement)
                End If
            Case TypeOf s Is BeginEndBlockStatement
                For Each t In CType(s, BeginEndBlockStatement).StatementList.Statements
                    Run(t)
                Next
            Case TypeOf s Is SelectStatement
                Dim targets As New List(Of String), found = Query(SelectCommand(CType(s, SelectStatement), targets))
                If targets.Count = 0 Then
                    Result(found.Types, found.Names, found.Rows)
                ElseIf found.Rows.Count > 0 Then
                    Assign(targets, found.Rows.Last())
                End If
            Case Else
                Dim c = Command(s)
                If TypeOf s Is CreateTableStatement Then c.CommandText = Regex.Replace(c.CommandText, "^CREATE\s+TABLE\s+(?="")", "CREATE TEMP TABLE ", RegexOptions.IgnoreCase)
                Query(c)
        End Select
    End Sub

    Sub Assign(names As List(Of String), row As Object())
        For i = 0 To names.Count - 1
            Vars(names(i)) = row(i)
        Next
    End Sub

    ' SELECT @v = expr ... loses its "@v =" (the values go to targets); TOP n becomes LIMIT n
    Function SelectCommand(s As SelectStatement, targets As List(Of String)) As NpgsqlCommand
        Dim q = TryCast(s.QueryExpression, QuerySpecification), skip As New List(Of Integer), limit = ""
        If q Is Nothing Then Return Command(s)
        For Each e In q.SelectElements.OfType(Of SelectSetVariable)()
            targets.Add(e.Variable.Name)
            skip.AddRange(Enumerable.Range(e.FirstTokenIndex, e.Expression.FirstTokenIndex - e.FirstTokenIndex))
        Next
        If q.TopRowFilter IsNot Nothing Then
            skip.AddRange(Enumerable.Range(q.TopRowFilter.FirstTokenIndex, q.TopRowFilter.LastTokenIndex - q.TopRowFilter.FirstTokenIndex + 1))
            limit = " LIMIT " & Command(q.TopRowFilter.Expression).CommandText
        End If
        Return Command(s, "", skip, limit)
    End Function

    ' The fragment's text for PostgreSQL: variables become parameters, #temp names are quoted, DATEADD's part is a string
    Function Command(f As TSqlFragment, Optional prefix As String = "", Optional skip As List(Of Integer) = Nothing, Optional suffix As String = "") As NpgsqlCommand
        Dim c As New NpgsqlCommand With {.Connection = Pg}, sql As New StringBuilder(prefix), names As New List(Of String), last = {"", ""}
        For i = f.FirstTokenIndex To f.LastTokenIndex
            Dim t = f.ScriptTokenStream(i), x = t.Text
            If skip IsNot Nothing AndAlso skip.Contains(i) Then Continue For
            Select Case t.TokenType
                Case TSqlTokenType.Variable
                    If Not Vars.ContainsKey(x) Then Throw New Exception("Must declare the scalar variable """ & x & """.")
                    If Not names.Contains(x) Then names.Add(x) : c.Parameters.Add(New NpgsqlParameter With {.Value = Vars(x)})
                    x = "$" & names.IndexOf(x) + 1
                Case TSqlTokenType.Identifier
                    If x.StartsWith("#") Then x = """" & x & """"
                    If last(1) = "(" AndAlso last(0).Equals("DATEADD", StringComparison.OrdinalIgnoreCase) Then x = "'" & x & "'"
                Case TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment
                    x = " "
            End Select
            If t.TokenType <> TSqlTokenType.WhiteSpace Then last = {last(1), t.Text}
            sql.Append(x)
        Next
        c.CommandText = sql.ToString().Trim().TrimEnd(";"c) & suffix
        Return c
    End Function

    Function Query(c As NpgsqlCommand) As (Types As Type(), Names As String(), Rows As List(Of Object()))
        Using r = c.ExecuteReader()
            Dim rows As New List(Of Object())
            While r.Read()
                Dim row(r.FieldCount - 1) As Object
                r.GetValues(row)
                rows.Add(row)
            End While
            Dim columns = Enumerable.Range(0, r.FieldCount)
            Return (columns.Select(Function(i) r.GetFieldType(i)).ToArray(), columns.Select(Function(i) r.GetName(i)).ToArray(), rows)
        End Using
    End Function

    Function Scalar(c As NpgsqlCommand) As Object
        Return Query(c).Rows(0)(0)
    End Function

    ' COLMETADATA and ROWs: whole numbers as INTN, decimals as DECIMALN, floats as FLTN, all else as NVARCHAR
    Sub Result(types As Type(), names As String(), rows As List(Of Object()))
        Dim scales(names.Length - 1) As Byte
        W.Write(CByte(&H81)) : W.Write(CUShort(names.Length))
        For i = 0 To names.Length - 1
            W.Write(0) : W.Write(CUShort(1))
            Select Case types(i)
                ' Unlike SQL Server, 16-bit integer columns go out as 4-byte integers, and
                ' decimals as precision 38 with the largest scale found in the rows instead of the
                ' declared ones. Any other type, dates included, is sent as NVARCHAR text.
                Case GetType(Integer), GetType(Short) : W.Write(New Byte() {&H26, 4})
                Case GetType(Long) : W.Write(New Byte() {&H26, 8})
                Case GetType(Double) : W.Write(New Byte() {&H6D, 8})
                Case GetType(Decimal)
                    Dim k = i
                    scales(i) = rows.Where(Function(row) Not IsDBNull(row(k))).Select(Function(row) CByte(Decimal.GetBits(row(k))(3) >> 16 And 255)).DefaultIfEmpty().Max()
                    W.Write(New Byte() {&H6A, 17, 38, scales(i)})
                Case Else : W.Write(CByte(&HE7)) : W.Write(CUShort(8000)) : W.Write(Collation)
            End Select
            W.Write(CByte(names(i).Length)) : W.Write(Encoding.Unicode.GetBytes(names(i)))
        Next
        For Each row In rows
            W.Write(CByte(&HD1))
            For i = 0 To names.Length - 1
                Dim v = row(i)
                Select Case types(i)
                    Case GetType(Integer), GetType(Short), GetType(Long), GetType(Double), GetType(Decimal)
                        If IsDBNull(v) Then W.Write(CByte(0)) : Continue For
                        If types(i) Is GetType(Long) Then W.Write(CByte(8)) : W.Write(CLng(v))
                        If types(i) Is GetType(Double) Then W.Write(CByte(8)) : W.Write(CDbl(v))
                        If types(i) Is GetType(Integer) OrElse types(i) Is GetType(Short) Then W.Write(CByte(4)) : W.Write(CInt(v))
                        If types(i) Is GetType(Decimal) Then
                            Dim bits = Decimal.GetBits(Math.Round(CDec(v), scales(i)) + New Decimal(0, 0, 0, False, scales(i)))
                            W.Write(CByte(17)) : W.Write(CByte(If(v < 0, 0, 1))) : W.Write(bits(0)) : W.Write(bits(1)) : W.Write(bits(2)) : W.Write(0)
                        End If
                    Case Else
                        If IsDBNull(v) Then W.Write(CUShort(&HFFFF)) : Continue For
                        Dim text = Encoding.Unicode.GetBytes(Convert.ToString(v))
                        W.Write(CUShort(text.Length)) : W.Write(text)
                End Select
            Next
        Next
        W.Write(CByte(&HFD)) : W.Write(CUShort(&H11)) : W.Write(CUShort(&HC1)) : W.Write(CLng(rows.Count))
    End Sub
End Class

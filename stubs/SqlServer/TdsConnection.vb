' Part of the SQL Server stand-in: one client connection. Reads TDS messages (PRELOGIN, LOGIN7, SQL
' batches, RPC sp_executesql, TransactionManager requests), runs each statement on PostgreSQL and
' answers with TDS tokens.
Imports System.IO
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Namespace SqlServerStandIn

    Friend Class TdsConnection
        Private Shared ReadOnly Compat As New Object
        Private Shared ReadOnly DatabaseOids As New Dictionary(Of String, Object)
        Private Shared ReadOnly Unicode As Encoding = Encoding.Unicode
        Private ReadOnly mClient As TcpClient
        Private ReadOnly mStream As NetworkStream
        Private ReadOnly mSettings As Settings
        Private mPg As NpgsqlConnection
        Private mTran As NpgsqlTransaction
        Private mTranId As Long
        Private mPacketSize As Integer = 4096
        Private mDatabase As String = "master"
        Private ReadOnly mFunctions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal client As TcpClient, ByVal settings As Settings)
            mClient = client
            mStream = client.GetStream()
            mSettings = settings
        End Sub

        Public Sub Run()
            Try
                Do
                    Dim type As Byte, status As Byte
                    Dim msg As Byte() = ReadMessage(type, status)
                    If msg Is Nothing Then Exit Do
                    ' The reset flag here only rolls back an open transaction and restores
                    ' search_path; SQL Server's reset also drops temporary tables and restores
                    ' session settings.
                    If (status And &H8) <> 0 Then ResetSession()
                    Dim w As New TokenWriter()
                    Select Case type
                        Case &H12 : SendPrelogin()
                            Continue Do
                        Case &H10 : Login(msg, w)
                        Case &H1 : Batch(Unicode.GetString(msg, HeadersLength(msg), msg.Length - HeadersLength(msg)), w)
                        Case &H3 : Rpc(msg, w)
                        Case &HE : TransMgr(msg, w)
                        Case &H6 : w.Done(&HFD, &H20, 0)
                    End Select
                    Send(w.ToArray())
                Loop
            Catch ex As IOException
            Catch ex As Exception
                Console.Error.WriteLine(ex)
            Finally
                If mPg IsNot Nothing Then mPg.Dispose()
                mClient.Close()
            End Try
        End Sub

#Region "Framing"
        Private Function ReadExact(ByVal n As Integer) As Byte()
            Dim buf(n - 1) As Byte
            Dim got As Integer = 0
            While got < n
                Dim r As Integer = mStream.Read(buf, got, n - got)
                If r = 0 Then Return Nothing
                got += r
            End While
            Return buf
        End Function

        Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
            Dim ms As New MemoryStream()
            Dim first As Boolean = True
            Do
                Dim hdr As Byte() = ReadExact(8)
                If hdr Is Nothing Then Return Nothing
                If first Then status = hdr(1)
                type = hdr(0)
                first = False
                Dim len As Integer = (CInt(hdr(2)) << 8) Or hdr(3)
                Dim body As Byte() = ReadExact(len - 8)
                If body Is Nothing Then Return Nothing
                ms.Write(body, 0, body.Length)
                If (hdr(1) And 1) <> 0 Then Exit Do
            Loop
            Return ms.ToArray()
        End Function

        Private Sub Send(ByVal payload As Byte())
            Dim max As Integer = mPacketSize - 8
            Dim pos As Integer = 0
            Dim id As Byte = 1
            Do
                Dim n As Integer = Math.Min(max, payload.Length - pos)
                Dim last As Boolean = pos + n >= payload.Length
                Dim pkt(n + 7) As Byte
                pkt(0) = 4
                pkt(1) = If(last, CByte(1), CByte(0))
                pkt(2) = CByte((n + 8) >> 8)
                pkt(3) = CByte((n + 8) And &HFF)
                pkt(6) = id
                Buffer.BlockCopy(payload, pos, pkt, 8, n)
                mStream.Write(pkt, 0, pkt.Length)
                pos += n
                id = CByte((id + 1) And &HFF)
                If last Then Exit Do
            Loop
        End Sub

        Private Shared Function HeadersLength(ByVal msg As Byte()) As Integer
            Return BitConverter.ToInt32(msg, 0)
        End Function
#End Region

#Region "Login"
        Private Sub SendPrelogin()
            ' VERSION, ENCRYPTION = NOT_SUP, INSTOPT, THREADID (empty), MARS off.
            Dim p As Byte() = {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                               16, 0, 3, &HE8, 0, 0, 2, 0, 0}
            Send(p)
        End Sub

        Private Sub Login(ByVal msg As Byte(), ByVal w As TokenWriter)
            ' Only the database name is read from LOGIN7; user name and password are ignored and
            ' every login connects with the credentials in the configured PostgreSQL string, where
            ' SQL Server would authenticate the user.
            Dim off As Integer = BitConverter.ToUInt16(msg, 68)
            Dim cch As Integer = BitConverter.ToUInt16(msg, 70)
            mDatabase = Unicode.GetString(msg, off, cch * 2)
            If mDatabase = "" Then mDatabase = "master"
            Dim csb As New NpgsqlConnectionStringBuilder(mSettings.PostgreSQL) With {.Database = mDatabase.ToLowerInvariant()}
            mPg = New NpgsqlConnection(csb.ConnectionString)
            mPg.Open()
            SyncLock Compat
                ' A database dropped and created again (db/load.sh) leaves pooled connections and type
                ' information behind: those are dropped and the types read afresh.
                Dim oid As Object = Nothing
                Try
                    oid = DatabaseOid()
                Catch ex As NpgsqlException
                End Try
                If oid Is Nothing OrElse (DatabaseOids.ContainsKey(csb.Database) AndAlso Not oid.Equals(DatabaseOids(csb.Database))) Then
                    NpgsqlConnection.ClearPool(mPg)
                    mPg = New NpgsqlConnection(csb.ConnectionString)
                    mPg.Open()
                    mPg.ReloadTypes()
                    oid = DatabaseOid()
                End If
                DatabaseOids(csb.Database) = oid
                If Scalar("SELECT to_regprocedure('getdate()') IS NULL", New List(Of NpgsqlParameter)) Then
                    Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "compat.sql")))
                End If
            End SyncLock
            w.EnvChangeText(1, mDatabase, "master")
            w.EnvChangeBytes(7, New Byte() {9, 4, &HD0, 0, &H34}, New Byte() {})
            w.EnvChangeText(2, "us_english", "")
            w.LoginAck()
            ' The packet size stays 4096 whatever the client asked for in LOGIN7, whereas SQL
            ' Server normally grants the requested size.
            w.EnvChangeText(4, mPacketSize.ToString(), mPacketSize.ToString())
            w.Done(&HFD, 0, 0)
        End Sub

        Private Function DatabaseOid() As Object
            Return Scalar("SELECT oid FROM pg_database WHERE datname = current_database()", New List(Of NpgsqlParameter))
        End Function

        Private Sub ResetSession()
            If mTran IsNot Nothing Then
                mTran.Rollback()
                mTran = Nothing
            End If
            If mPg IsNot Nothing Then Exec("SET search_path TO public")
        End Sub
#End Region

#Region "Requests"
        Private Sub Batch(ByVal text As String, ByVal w As TokenWriter)
            Run(text, New List(Of NpgsqlParameter), w, False)
        End Sub

        Private Sub Rpc(ByVal msg As Byte(), ByVal w As TokenWriter)
            Dim r As New BinaryReader(New MemoryStream(msg, HeadersLength(msg), msg.Length - HeadersLength(msg)), Unicode)
            Dim nameLen As Integer = r.ReadUInt16()
            Dim procName As String
            If nameLen = &HFFFF Then
                procName = If(r.ReadUInt16() = 10, "sp_executesql", "")
            Else
                procName = Unicode.GetString(r.ReadBytes(nameLen * 2))
            End If
            r.ReadUInt16()
            Dim names As New List(Of String), values As New List(Of Object)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim n As String = Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
                ' Each parameter's status byte, which marks output parameters, is skipped; no
                ' output values and no return status are sent back, unlike SQL Server.
                r.ReadByte()
                names.Add(n)
                values.Add(TdsValues.ReadParam(r))
            End While
            Dim pars As New List(Of NpgsqlParameter)
            Dim text As String
            If procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                text = CStr(values(0))
                For i As Integer = 2 To names.Count - 1
                    pars.Add(ToPg(names(i), values(i)))
                Next
            Else
                For i As Integer = 0 To names.Count - 1
                    pars.Add(ToPg(names(i), values(i)))
                Next
                ' The parameters reach the function by position, in the order the client sent
                ' them, whereas SQL Server matches named RPC parameters to the procedure's
                ' parameters by name.
                text = "exec " & procName & " " & String.Join(",", names)
            End If
            Run(text, pars, w, True)
        End Sub

        ''' <summary>A client value as a PostgreSQL parameter; text and NULL go untyped, as literals would.</summary>
        Private Shared Function ToPg(ByVal name As String, ByVal value As Object) As NpgsqlParameter
            Dim p As New NpgsqlParameter(name.TrimStart("@"c), value)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse TypeOf value Is String Then
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                If value Is Nothing Then p.Value = DBNull.Value
            End If
            Return p
        End Function

        Private Sub TransMgr(ByVal msg As Byte(), ByVal w As TokenWriter)
            Dim kind As Integer = BitConverter.ToUInt16(msg, HeadersLength(msg))
            Select Case kind
                Case 5
                    ' The isolation level carried in the begin request is ignored, so the
                    ' transaction gets PostgreSQL's default rather than the level SQL Server would
                    ' apply.
                    mTran = mPg.BeginTransaction()
                    mTranId += 1
                    w.EnvChangeBytes(8, BitConverter.GetBytes(mTranId), New Byte() {})
                Case 7, 8
                    If mTran IsNot Nothing Then
                        If kind = 7 Then mTran.Commit() Else mTran.Rollback()
                        mTran = Nothing
                    End If
                    w.EnvChangeBytes(CByte(If(kind = 7, 9, 10)), New Byte() {}, BitConverter.GetBytes(mTranId))
            End Select
            w.Done(&HFD, 0, 0)
        End Sub
#End Region

#Region "Statements"
        Private Const FmtOnlyPrefix As String = " SET FMTONLY OFF; SET NO_BROWSETABLE ON; SET FMTONLY ON;"
        Private Const FmtOnlySuffix As String = " SET FMTONLY OFF; SET NO_BROWSETABLE OFF;"

        ''' <summary>Runs a batch or an RPC statement and writes every result; an error ends it.</summary>
        Private Sub Run(ByVal text As String, ByVal pars As List(Of NpgsqlParameter), ByVal w As TokenWriter, ByVal inProc As Boolean)
            Dim doneToken As Byte = If(inProc, CByte(&HFF), CByte(&HFD))
            Try
                If text.StartsWith(FmtOnlyPrefix, StringComparison.OrdinalIgnoreCase) Then
                    Dim sel As String = text.Substring(FmtOnlyPrefix.Length)
                    If sel.EndsWith(FmtOnlySuffix, StringComparison.OrdinalIgnoreCase) Then sel = sel.Substring(0, sel.Length - FmtOnlySuffix.Length)
                    Schema(TSql.Rewrite(sel.Trim()), pars, w)
                    w.Done(doneToken, &H10, 0)
                Else
                    For Each st As Stmt In TSql.Translate(text)
                        RunStmt(st, pars, w, doneToken)
                    Next
                End If
                w.FinishDone(doneToken)
            Catch ex As PostgresException
                ' The first failing statement ends the whole request; SQL Server goes on with the
                ' next statement after many errors, a key violation among them.
                w.DropPending()
                w.ErrorToken(ErrorNumber(ex.SqlState), ex.MessageText)
                w.Done(doneToken, 2, 0)
            Catch ex As Exception When Not TypeOf ex Is IOException
                w.DropPending()
                w.ErrorToken(50000, ex.Message)
                w.Done(doneToken, 2, 0)
            End Try
            If inProc Then w.Done(&HFE, 0, 0)
        End Sub

        Private Shared Function ErrorNumber(ByVal state As String) As Integer
            Select Case state
                Case "42P01" : Return 208
                Case "42703" : Return 207
                Case "23505" : Return 2627
                Case "23503" : Return 547
                Case "23502" : Return 515
                Case "42883" : Return 2812
                ' Only these SQLSTATE codes get a SQL Server error number; every other failure is
                ' reported as 50000, the number SQL Server uses for user-raised messages.
                Case Else : Return 50000
            End Select
        End Function

        Private Sub RunStmt(ByVal st As Stmt, ByVal pars As List(Of NpgsqlParameter), ByVal w As TokenWriter, ByVal doneToken As Byte)
            Select Case st.Kind
                Case StmtKind.Use
                    ' USE only changes search_path to a schema of that name and sends no database
                    ' ENVCHANGE, so the client keeps reporting the login database; SQL Server
                    ' switches database and tells the client.
                    Exec("SET search_path TO " & If(st.Name.Equals(mDatabase, StringComparison.OrdinalIgnoreCase), "public", st.Name.ToLowerInvariant() & ", public"))
                Case StmtKind.IfExists
                    Dim ok As Boolean = CBool(Scalar("SELECT " & st.Text, pars))
                    For Each s As Stmt In If(ok, st.ThenPart, st.ElsePart)
                        RunStmt(s, pars, w, doneToken)
                    Next
                Case StmtKind.Exec
                    CallFunction(st, pars, w, doneToken)
                Case StmtKind.SetVar
                    pars.RemoveAll(Function(p) p.ParameterName.Equals(st.Name, StringComparison.OrdinalIgnoreCase))
                    pars.Add(New NpgsqlParameter(st.Name, Scalar("SELECT " & st.Text, pars)))
                Case Else
                    Query(st.Text, pars, w, doneToken)
            End Select
        End Sub

        Private Sub Exec(ByVal sql As String)
            Using cmd As New NpgsqlCommand(sql, mPg, mTran)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Function Scalar(ByVal sql As String, ByVal pars As List(Of NpgsqlParameter)) As Object
            Using cmd As NpgsqlCommand = Command(sql, pars)
                Return Guarded(Function() cmd.ExecuteScalar())
            End Using
        End Function

        Private Function Command(ByVal sql As String, ByVal pars As List(Of NpgsqlParameter)) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, mPg, mTran)
            For Each p As NpgsqlParameter In pars
                If sql.IndexOf("@" & p.ParameterName, StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.Add(p.Clone())
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Inside a transaction each statement runs behind a savepoint, so a failed statement leaves the
        ''' transaction usable, as SQL Server does.
        ''' </summary>
        Private Function Guarded(Of T)(ByVal work As Func(Of T)) As T
            If mTran Is Nothing Then Return work()
            Exec("SAVEPOINT stmt")
            Try
                Dim result As T = work()
                Exec("RELEASE SAVEPOINT stmt")
                Return result
            Catch ex As PostgresException
                Exec("ROLLBACK TO SAVEPOINT stmt")
                Throw
            End Try
        End Function

        Private Sub Query(ByVal sql As String, ByVal pars As List(Of NpgsqlParameter), ByVal w As TokenWriter, ByVal doneToken As Byte)
            Using cmd As NpgsqlCommand = Command(sql, pars)
                Guarded(Function()
                            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                                Do
                                    If rd.FieldCount > 0 Then
                                        w.Done(doneToken, &H10, TdsValues.WriteResult(rd, w))
                                    Else
                                        w.Done(doneToken, &H10, Math.Max(rd.RecordsAffected, 0))
                                    End If
                                Loop While rd.NextResult()
                            End Using
                            Return True
                        End Function)
            End Using
        End Sub

        ''' <summary>
        ''' exec sp_x a, b: the PostgreSQL function sp_x. A function that returns refcursors gives one
        ''' result set per cursor, in order; a void function gives none.
        ''' </summary>
        Private Sub CallFunction(ByVal st As Stmt, ByVal pars As List(Of NpgsqlParameter), ByVal w As TokenWriter, ByVal doneToken As Byte)
            Dim ret As String = Nothing
            If Not mFunctions.TryGetValue(st.Name, ret) Then
                ret = CStr(Scalar("SELECT prorettype::regtype::text FROM pg_proc WHERE proname = lower(@n) LIMIT 1",
                                  New List(Of NpgsqlParameter) From {New NpgsqlParameter("n", st.Name)}))
                If ret Is Nothing Then Throw New PostgresException("Could not find stored procedure '" & st.Name & "'.", "ERROR", "ERROR", "42883")
                mFunctions(st.Name) = ret
            End If
            Dim call_ As String = st.Name & "(" & String.Join(", ", st.Args) & ")"
            If ret = "void" Then
                Query("SELECT " & call_, pars, New TokenWriter(), doneToken)
                w.Done(doneToken, 0, 0)
            ElseIf ret = "refcursor" Then
                Dim own As Boolean = mTran Is Nothing
                If own Then mTran = mPg.BeginTransaction()
                Try
                    Dim cursors As New List(Of String)
                    Using cmd As NpgsqlCommand = Command("SELECT * FROM " & call_, pars), rd = cmd.ExecuteReader()
                        While rd.Read()
                            cursors.Add(rd.GetString(0))
                        End While
                    End Using
                    For Each c As String In cursors
                        Query("FETCH ALL FROM """ & c.Replace("""", """""") & """", New List(Of NpgsqlParameter), w, doneToken)
                    Next
                    If own Then mTran.Commit()
                Catch
                    If own Then mTran.Rollback()
                    Throw
                Finally
                    If own Then mTran = Nothing
                End Try
            Else
                Query("SELECT * FROM " & call_, pars, w, doneToken)
            End If
        End Sub

        ''' <summary>
        ''' The metadata-only answer that SqlCommandBuilder asks for: the columns of the select with
        ''' TABNAME and COLINFO, so that it knows the base table, its key and its identity column.
        ''' </summary>
        Private Sub Schema(ByVal sql As String, ByVal pars As List(Of NpgsqlParameter), ByVal w As TokenWriter)
            Using cmd As NpgsqlCommand = Command(sql, pars), rd = cmd.ExecuteReader(System.Data.CommandBehavior.SchemaOnly)
                Dim cols = rd.GetColumnSchema()
                Dim tableOid As UInteger = 0
                For Each c In cols
                    If c.TableOID <> 0 Then tableOid = c.TableOID : Exit For
                Next
                Dim keys As New HashSet(Of Integer), idents As New HashSet(Of Integer)
                Dim table As String = ""
                If tableOid <> 0 Then
                    rd.Close()
                    table = CStr(Scalar("SELECT relname::text FROM pg_class WHERE oid = " & tableOid, New List(Of NpgsqlParameter)))
                    Using k As New NpgsqlCommand("SELECT a.attnum, a.attidentity <> '' OR COALESCE(pg_get_expr(d.adbin, d.adrelid), '') LIKE 'nextval%'," &
                        " EXISTS (SELECT 1 FROM pg_index i WHERE i.indrelid = a.attrelid AND i.indisprimary AND a.attnum = ANY(i.indkey))" &
                        " FROM pg_attribute a LEFT JOIN pg_attrdef d ON d.adrelid = a.attrelid AND d.adnum = a.attnum WHERE a.attrelid = " & tableOid & " AND a.attnum > 0", mPg, mTran),
                        kr = k.ExecuteReader()
                        While kr.Read()
                            If kr.GetBoolean(1) Then idents.Add(kr.GetInt16(0))
                            If kr.GetBoolean(2) Then keys.Add(kr.GetInt16(0))
                        End While
                    End Using
                End If
                Dim metas As New List(Of ColumnMeta)
                For Each c In cols
                    Dim m As ColumnMeta = ColumnMeta.ForType(c.DataType, c.ColumnName)
                    Dim att As Integer = If(c.TableOID = tableOid, CInt(c.ColumnAttributeNumber), 0)
                    m.IsKey = att > 0 AndAlso keys.Contains(att)
                    m.FromTable = att > 0
                    If att > 0 AndAlso idents.Contains(att) Then m.Flags = m.Flags Or &H10
                    metas.Add(m)
                Next
                w.ColMetadata(metas)
                If table <> "" Then w.TabName(table)
                w.ColInfo(metas)
            End Using
        End Sub
#End Region

    End Class

End Namespace

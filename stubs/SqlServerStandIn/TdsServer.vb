' Part of a stand-in for SQL Server used to run and test GalaxyTrack (not the real server).
Imports System.Data.SqlTypes
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace SqlServerStandIn

    ''' <summary>A TDS 7.4 listener on 127.0.0.1 for System.Data.SqlClient; one thread per connection.</summary>
    Public Class TdsServer
        Friend ReadOnly User As String, Password As String
        Private ReadOnly Clients As New List(Of TcpClient)
        Private Listener As TcpListener
        Private PortNumber As Integer
        Private LastTransaction As Long

        Public Sub New(ByVal Port As Integer, ByVal User As String, ByVal Password As String)
            PortNumber = Port : Me.User = User : Me.Password = Password
        End Sub

        ''' <summary>The real port after Start.</summary>
        Public ReadOnly Property Port As Integer
            Get
                Return PortNumber
            End Get
        End Property

        Public ReadOnly Property Data As New SqlData

        Public Sub Start()
            Listener = New TcpListener(IPAddress.Loopback, PortNumber)
            Listener.Start()
            PortNumber = CType(Listener.LocalEndpoint, IPEndPoint).Port
            Dim l As TcpListener = Listener
            Dim th As New Thread(Sub() AcceptLoop(l)) With {.IsBackground = True, .Name = "TDS accept"}
            th.Start()
        End Sub

        ''' <summary>Stops listening and closes every open client connection.</summary>
        Public Sub [Stop]()
            If Listener IsNot Nothing Then Listener.Stop()
            SyncLock Clients
                For Each c As TcpClient In Clients
                    Try
                        c.Client.Shutdown(SocketShutdown.Both)
                    Catch
                    End Try
                    c.Close()
                Next
                Clients.Clear()
            End SyncLock
        End Sub

        Private Sub AcceptLoop(ByVal L As TcpListener)
            Try
                Do
                    Dim c As TcpClient = L.AcceptTcpClient()
                    c.NoDelay = True
                    SyncLock Clients
                        Clients.Add(c)
                    End SyncLock
                    Dim th As New Thread(Sub() Serve(c)) With {.IsBackground = True, .Name = "TDS client"}
                    th.Start()
                Loop
            Catch ' the listener was stopped
            End Try
        End Sub

        Private Sub Serve(ByVal C As TcpClient)
            Dim s As New Session(Me)
            Try
                s.Run(C.GetStream())
            Catch ' the client went away
            Finally
                s.Abandon()
                SyncLock Clients
                    Clients.Remove(C)
                End SyncLock
                C.Close()
            End Try
        End Sub

        Friend Function NewTransaction() As Long
            Return Interlocked.Increment(LastTransaction)
        End Function
    End Class

    ''' <summary>One client connection: login, then requests until the client closes.</summary>
    Friend Class Session
        Private ReadOnly Server As TdsServer
        Private Cat As Dictionary(Of String, Table)
        Private Snap As List(Of KeyValuePair(Of Table, List(Of Dictionary(Of String, Object))))
        Private Descriptor As Long
        Private PacketId As Byte

        Private Shared ReadOnly PreloginReply As Byte() = {0, 0, &H1A, 0, 6, 1, 0, &H20, 0, 1, 2, 0, &H21, 0, 1, 3, 0, &H22, 0, 0, 4, 0, &H22, 0, 1, &HFF,
                                                          &HB, 0, 8, &H34, 0, 0, 2, 0, 0}

        Public Sub New(ByVal Server As TdsServer)
            Me.Server = Server
        End Sub

        Public Sub Run(ByVal Ns As NetworkStream)
            Dim type As Integer
            Do
                Dim msg As Byte() = ReadMessage(Ns, type)
                If msg Is Nothing Then Return
                Dim w As New TokenWriter
                If Cat Is Nothing AndAlso type <> &H12 AndAlso type <> &H10 Then Return
                Select Case type
                    Case &H12 : w.B(PreloginReply)
                    Case &H10
                        If Not Login(msg, w) Then Send(Ns, w) : Return
                    Case &H1 : Batch(msg, w)
                    Case &H3 : Rpc(msg, w)
                    Case &HE : TransactionRequest(msg, w)
                    Case &H6 : w.Done(&HFD, &H20, 0, 0)
                    Case Else : Return
                End Select
                Send(Ns, w)
            Loop
        End Sub

        ''' <summary>A closed connection rolls back its open transaction.</summary>
        Public Sub Abandon()
            If Snap IsNot Nothing Then Server.Data.Restore(Snap)
            Snap = Nothing
        End Sub

        Private Shared Function ReadMessage(ByVal Ns As NetworkStream, ByRef Type As Integer) As Byte()
            Dim ms As New MemoryStream, hdr(7) As Byte
            Do
                If Not ReadFull(Ns, hdr) Then Return Nothing
                Type = hdr(0)
                Dim body(hdr(2) * 256 + hdr(3) - 9) As Byte
                If Not ReadFull(Ns, body) Then Return Nothing
                ms.Write(body, 0, body.Length)
                If (hdr(1) And 1) <> 0 Then Return ms.ToArray()
            Loop
        End Function

        Private Shared Function ReadFull(ByVal Ns As NetworkStream, ByVal Buffer As Byte()) As Boolean
            Dim got As Integer = 0
            While got < Buffer.Length
                Dim n As Integer = Ns.Read(Buffer, got, Buffer.Length - got)
                If n <= 0 Then Return False
                got += n
            End While
            Return True
        End Function

        ''' <summary>Sends a reply in packets of at most 4096 bytes.</summary>
        Private Sub Send(ByVal Ns As NetworkStream, ByVal W As TokenWriter)
            Dim data As Byte() = W.S.ToArray(), pos As Integer = 0
            Do
                ' Replies are always cut into packets of at most 4096 bytes (8-byte header plus
                ' 4088 data bytes), whatever packet size the client asked for at login, whereas
                ' SQL Server sends packets of the size agreed at login.
                Dim n As Integer = Math.Min(4088, data.Length - pos), last As Boolean = pos + n >= data.Length
                PacketId = CByte((PacketId + 1) And 255)
                Dim pkt(n + 7) As Byte
                pkt(0) = 4 : pkt(1) = If(last, CByte(1), CByte(0)) : pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And 255) : pkt(6) = PacketId
                Buffer.BlockCopy(data, pos, pkt, 8, n)
                Ns.Write(pkt, 0, pkt.Length)
                pos += n
                If last Then Exit Do
            Loop
        End Sub

        Private Function Login(ByVal Msg As Byte(), ByVal W As TokenWriter) As Boolean
            Dim field As Func(Of Integer, Byte()) = Function(i) Msg.Skip(BitConverter.ToUInt16(Msg, 36 + 4 * i)).Take(2 * BitConverter.ToUInt16(Msg, 38 + 4 * i)).ToArray()
            Dim user As String = Encoding.Unicode.GetString(field(1)), db As String = Encoding.Unicode.GetString(field(8))
            Dim password As String = Encoding.Unicode.GetString(field(2).Select(Function(b) CByte((((b Xor &HA5) << 4) Or ((b Xor &HA5) >> 4)) And 255)).ToArray())
            ' An empty database name opens the GalaxyTrack catalog here, whereas SQL Server would
            ' use the login's default database.
            If db = "" Then db = "GalaxyTrack"
            If Not user.Equals(Server.User, StringComparison.OrdinalIgnoreCase) OrElse password <> Server.Password Then
                W.Err(18456, 14, "Login failed for user '" & user & "'.")
                W.Done(&HFD, 2, 0, 0)
                Return False
            End If
            Cat = Server.Data.Catalog(db)
            If Cat Is Nothing Then
                W.Err(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed.")
                W.Err(18456, 14, "Login failed for user '" & user & "'.")
                W.Done(&HFD, 2, 0, 0)
                Return False
            End If
            W.B(&HE3, 8, 0, 7, 5) : W.B(TokenWriter.Collation) : W.B(0)
            Dim env As New TokenWriter
            env.B(1) : env.BVar(db) : env.BVar("master")
            W.B(&HE3) : W.U16(CInt(env.S.Length)) : W.B(env.S.ToArray())
            W.B(&HAD, &H32, 0, 1, &H74, 0, 0, 4, 20) : W.B(Encoding.Unicode.GetBytes("Microsoft SQL Server")) : W.B(&HB, 0, 8, &H34)
            W.Done(&HFD, 0, 0, 0)
            Return True
        End Function

        ''' <summary>A SQL batch: only a bare procedure name (optionally after EXEC), run without arguments.</summary>
        Private Sub Batch(ByVal Msg As Byte(), ByVal W As TokenWriter)
            Dim start As Integer = BitConverter.ToInt32(Msg, 0)
            Dim text As String = Encoding.Unicode.GetString(Msg, start, Msg.Length - start)
            Dim name As String = Procedures.BareName(text)
            Try
                ' A batch that is anything more than a procedure name, such as a SELECT or an EXEC
                ' with arguments, gets error 102 here, while SQL Server would run it.
                If name Is Nothing Then Throw Procedures.SyntaxError(text)
                Execute(W, Sub() Procedures.Run(Cat, name, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), W))
                W.B(&H79) : W.I32(0) : W.Done(&HFE, 1, &HE0, 0)
                W.Done(&HFD, 0, 0, 0)
            Catch f As SqlFault
                W.Err(f.Number, f.Severity, f.Message)
                W.Done(&HFD, 2, 0, 0)
            End Try
        End Sub

        ''' <summary>Runs procedure code under the data lock; any other failure becomes a SqlFault.</summary>
        Private Sub Execute(ByVal W As TokenWriter, ByVal Work As Action)
            Try
                SyncLock Server.Data.Sync
                    Work()
                End SyncLock
            Catch f As SqlFault
                Throw
            Catch ex As Exception
                Throw New SqlFault(50000, 16, ex.Message)
            End Try
        End Sub

        ''' <summary>An RPC request: a named procedure or sp_executesql (ProcID 10).</summary>
        Private Sub Rpc(ByVal Msg As Byte(), ByVal W As TokenWriter)
            Dim r As New PayloadReader(Msg, BitConverter.ToInt32(Msg, 0))
            Dim ps As New List(Of Param), name As String
            Try
                Dim n As Integer = r.U16()
                name = If(n = &HFFFF, If(r.U16() = 10, "sp_executesql", "?"), r.Str(n))
                name = Regex.Replace(name, "^(\[?dbo\]?\.)|[\[\]]", "", RegexOptions.IgnoreCase)
                r.U16()
                While r.Pos < Msg.Length
                    Dim p As New Param With {.Name = r.Str(r.U8()), .Status = r.U8()}
                    p.Value = r.Value()
                    ps.Add(p)
                End While
                Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                Dim outs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                If name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                    For Each p As Param In ps.Skip(2)
                        args(p.Name.TrimStart("@"c)) = p.Value
                    Next
                    Execute(W, Sub() Procedures.ExecuteSql(Cat, If(ps.Count > 0, CStr(ps(0).Value), ""), args, W, outs))
                Else
                    For Each p As Param In ps.Where(Function(x) (x.Status And 2) = 0) ' a DEFAULT (Value Nothing) parameter is not supplied
                        args(p.Name.TrimStart("@"c)) = p.Value
                    Next
                    Execute(W, Sub() Procedures.Run(Cat, name, args, W))
                End If
                ' The return status is always 0 here, whereas SQL Server sends the value the
                ' procedure returned.
                W.B(&H79) : W.I32(0)
                For i As Integer = 0 To ps.Count - 1
                    If (ps(i).Status And 1) = 0 Then Continue For
                    Dim v As Object = Nothing
                    ' Every output parameter of a named procedure, and any output that
                    ' sp_executesql did not set, sends its input value back, while SQL Server
                    ' returns what the procedure assigned to it.
                    If Not outs.TryGetValue(ps(i).Name.TrimStart("@"c), v) Then v = ps(i).Value
                    Dim t As String = If(TypeOf v Is String, "t", If(TypeOf v Is Long, "l", If(TypeOf v Is DateTime, "d", "i")))
                    W.B(&HAC) : W.U16(i) : W.BVar(ps(i).Name) : W.B(1) : W.I32(0) : W.U16(9) : W.TypeInfo(t) : W.Value(t, v)
                Next
                W.Done(&HFE, 0, &HE0, 0)
            Catch f As SqlFault
                W.Err(f.Number, f.Severity, f.Message)
                W.Done(&HFE, 2, &HE0, 0)
            End Try
        End Sub

        ''' <summary>Transaction manager request: 5 BEGIN, 7 COMMIT, 8 ROLLBACK.</summary>
        Private Sub TransactionRequest(ByVal Msg As Byte(), ByVal W As TokenWriter)
            Dim request As Integer = BitConverter.ToUInt16(Msg, BitConverter.ToInt32(Msg, 0))
            Select Case request
                Case 5
                    If Snap Is Nothing Then Snap = Server.Data.Snapshot() : Descriptor = Server.NewTransaction()
                    W.B(&HE3, 11, 0, 8, 8) : W.I64(Descriptor) : W.B(0)
                Case 7, 8
                    If request = 8 Then Abandon()
                    W.B(&HE3, 11, 0, CByte(If(request = 7, 9, 10)), 0, 8) : W.I64(Descriptor)
                    Snap = Nothing : Descriptor = 0
                Case Else
                    ' Save points and the other transaction manager requests that SQL Server
                    ' accepts get error 50000 here.
                    W.Err(50000, 16, "Transaction request " & request & " is not supported.")
                    W.Done(&HFD, 2, 0, 0)
                    Return
            End Select
            W.Done(&HFD, 0, 0, 0)
        End Sub

        Private Class Param
            Public Name As String, Status As Byte, Value As Object
        End Class
    End Class

    ''' <summary>Reads RPC parameter values (TYPE_INFO + value) from a request payload.</summary>
    Friend Class PayloadReader
        Private ReadOnly D As Byte()
        Public Pos As Integer

        Public Sub New(ByVal Data As Byte(), ByVal Pos As Integer)
            D = Data : Me.Pos = Pos
        End Sub

        Public Function Bytes(ByVal N As Integer) As Byte()
            Dim b(N - 1) As Byte
            Buffer.BlockCopy(D, Pos, b, 0, N)
            Pos += N
            Return b
        End Function

        Public Function U8() As Integer
            Pos += 1
            Return D(Pos - 1)
        End Function

        Public Function U16() As Integer
            Pos += 2
            Return BitConverter.ToUInt16(D, Pos - 2)
        End Function

        Public Function Str(ByVal Chars As Integer) As String
            Return Encoding.Unicode.GetString(Bytes(2 * Chars))
        End Function

        Public Function Value() As Object
            Dim t As Integer = U8()
            Select Case t
                Case &H26, &H68, &H6D, &H6F, &H24
                    U8()
                    Dim n As Integer = U8()
                    If n = 0 Then Return DBNull.Value
                    Dim b As Byte() = Bytes(n)
                    Select Case t
                        Case &H26 : Return If(n = 1, CObj(b(0)), If(n = 2, CObj(BitConverter.ToInt16(b, 0)), If(n = 4, CObj(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
                        Case &H68 : Return b(0) <> 0
                        Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                        Case &H24 : Return New Guid(b)
                        Case Else
                            If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                            Return New SqlDateTime(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4)).Value
                    End Select
                Case &H6A, &H6C
                    U8() : U8()
                    Dim scale As Integer = U8(), n As Integer = U8()
                    If n = 0 Then Return DBNull.Value
                    Dim sign As Integer = U8(), m(11) As Byte
                    Buffer.BlockCopy(Bytes(n - 1), 0, m, 0, Math.Min(12, n - 1))
                    Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), sign = 0, CByte(scale))
                Case &HE7, &HEF, &HA7, &HAF
                    Dim max As Integer = U16()
                    Bytes(5)
                    Dim data As Byte()
                    If max = &HFFFF Then
                        If BitConverter.ToInt64(Bytes(8), 0) = -1 Then Return DBNull.Value
                        Dim ms As New MemoryStream, chunk As Integer = BitConverter.ToInt32(Bytes(4), 0)
                        While chunk > 0
                            ms.Write(Bytes(chunk), 0, chunk)
                            chunk = BitConverter.ToInt32(Bytes(4), 0)
                        End While
                        data = ms.ToArray()
                    Else
                        Dim n As Integer = U16()
                        If n = &HFFFF Then Return DBNull.Value
                        data = Bytes(n)
                    End If
                    ' The collation bytes skipped above are ignored, so varchar and char data are
                    ' always read as Latin-1 (code page 28591), while SQL Server decodes them by
                    ' the collation the client sent.
                    Return If((t And &H40) <> 0, Encoding.Unicode, Encoding.GetEncoding(28591)).GetString(data)
                Case Else
                    ' Parameter types not listed above, such as varbinary, date, datetime2 or
                    ' table-valued parameters, end the request with error 8016 here, though SQL
                    ' Server accepts them.
                    Throw New SqlFault(8016, 16, "The incoming tabular data stream (TDS) remote procedure call (RPC) protocol stream is incorrect. Parameter type 0x" & t.ToString("X2") & " is not supported.")
            End Select
        End Function
    End Class

    ''' <summary>Builds reply tokens.</summary>
    Friend Class TokenWriter
        Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
        Public ReadOnly S As New MemoryStream

        Public Sub B(ParamArray Bytes As Byte())
            S.Write(Bytes, 0, Bytes.Length)
        End Sub

        Public Sub U16(ByVal V As Integer)
            B(CByte(V And 255), CByte((V >> 8) And 255))
        End Sub

        Public Sub I32(ByVal V As Integer)
            B(BitConverter.GetBytes(V))
        End Sub

        Public Sub I64(ByVal V As Long)
            B(BitConverter.GetBytes(V))
        End Sub

        Public Sub BVar(ByVal Text As String)
            B(CByte(Text.Length)) : B(Encoding.Unicode.GetBytes(Text))
        End Sub

        Public Sub Done(ByVal Token As Byte, ByVal Status As Integer, ByVal Command As Integer, ByVal Count As Long)
            B(Token) : U16(Status) : U16(Command) : I64(Count)
        End Sub

        ''' <summary>A DML row count (DONEINPROC with DONE_MORE | DONE_COUNT).</summary>
        Public Sub Count(ByVal N As Long)
            Done(&HFF, &H11, &HC5, N)
        End Sub

        Public Sub Err(ByVal Number As Integer, ByVal Severity As Byte, ByVal Message As String)
            Dim e As New TokenWriter
            e.I32(Number) : e.B(1, Severity) : e.U16(Message.Length) : e.B(Encoding.Unicode.GetBytes(Message))
            e.BVar("SqlServerStandIn") : e.BVar("") : e.I32(1)
            B(&HAA) : U16(CInt(e.S.Length)) : B(e.S.ToArray())
        End Sub

        ''' <summary>TYPE_INFO for t (nvarchar(4000)), i (int), l (bigint), d (datetime).</summary>
        Public Sub TypeInfo(ByVal T As String)
            Select Case T
                Case "i" : B(&H26, 4)
                Case "l" : B(&H26, 8)
                Case "d" : B(&H6F, 8)
                Case Else : B(&HE7, &H40, &H1F) : B(Collation)
            End Select
        End Sub

        Public Sub Value(ByVal T As String, ByVal V As Object)
            If V Is Nothing OrElse V Is DBNull.Value Then
                If T = "t" Then U16(&HFFFF) Else B(0)
                Return
            End If
            Select Case T
                Case "i" : B(4) : I32(CInt(V))
                Case "l" : B(8) : I64(CLng(V))
                Case "d"
                    Dim d As New SqlDateTime(CDate(V))
                    B(8) : I32(d.DayTicks) : I32(d.TimeTicks)
                Case Else
                    Dim bytes As Byte() = Encoding.Unicode.GetBytes(CStr(V))
                    U16(bytes.Length) : B(bytes)
            End Select
        End Sub

        ''' <summary>COLMETADATA, ROWs and a DONEINPROC with the SELECT row count.</summary>
        Public Sub Result(ByVal Names As String(), ByVal Types As String(), ByVal Rows As IList(Of Object()))
            B(&H81) : U16(Names.Length)
            For i As Integer = 0 To Names.Length - 1
                I32(0) : U16(9) : TypeInfo(Types(i)) : BVar(Names(i))
            Next
            For Each r As Object() In Rows
                B(&HD1)
                For i As Integer = 0 To r.Length - 1
                    Value(Types(i), r(i))
                Next
            Next
            Done(&HFF, &H11, &HC1, Rows.Count)
        End Sub
    End Class

End Namespace

' Stands in for SQL Server: a TDS 7.4 server on a loopback port that hands the SQL to SQLite (see
' Db.vb and Tsql.vb). It answers what System.Data.SqlClient (Mono's managed implementation) sends:
' PRELOGIN without encryption, LOGIN7 with a SQL Server login (any user and password), SQL batches,
' RPC sp_executesql, and ATTENTION.
' Start: mono SqlServer.exe <port> <dataFolder> <defaultDatabase> [<schemaFile>]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.Sqlite

Public Module Program
  Public Function Main(args As String()) As Integer
    If args.Length < 3 Then
      Console.Error.WriteLine("usage: mono SqlServer.exe <port> <dataFolder> <defaultDatabase> [<schemaFile>]")
      Return 2
    End If
    SQLitePCL.raw.SetProvider(New SQLitePCL.SQLite3Provider_e_sqlite3())
    Db.DataFolder = Path.GetFullPath(args(1))
    Db.DefaultDatabase = args(2)
    If args.Length > 3 Then Db.SchemaFile = Path.GetFullPath(args(3))
    Directory.CreateDirectory(Db.DataFolder)
    Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
    listener.Start()
    Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & CType(listener.LocalEndpoint, IPEndPoint).Port & " (data " & Db.DataFolder & ")")
    Do
      Dim client = listener.AcceptTcpClient()
      Dim th As New Thread(AddressOf New Session(client).Serve) With {.IsBackground = True}
      th.Start()
    Loop
  End Function
End Module

''' <summary>One client connection: reads TDS messages and answers each in full.</summary>
Public Class Session
  Private ReadOnly Client As TcpClient
  Private ReadOnly Net As NetworkStream
  Private PacketSize As Integer = 4096
  Private Conn As SqliteConnection

  Public Sub New(c As TcpClient)
    Client = c
    Client.NoDelay = True
    Net = c.GetStream()
  End Sub

  Public Sub Serve()
    Try
      Do
        Dim type As Integer
        Dim msg = ReadMessage(type)
        If msg Is Nothing Then Exit Do
        Select Case type
          Case &H12 : Send(PreLoginReply())
          Case &H10 : Send(Login(msg))
          Case &H1 : Send(Batch(msg))
          Case &H3 : Send(Rpc(msg))
          ' ATTENTION only gets a DONE with the attention bit, and nothing is cancelled because
          ' each answer has already been sent whole, unlike SQL Server, which stops the running
          ' request.
          Case &H6 : Send(DoneOnly(&HFD, &H20))
          Case Else : Send(ErrorReply(&HFD, New TsqlException(50000, "The stand-in does not handle TDS message type " & type & ".")))
        End Select
      Loop
    Catch ex As IOException
    Catch ex As Exception
      Console.Error.WriteLine("session ended: " & ex.ToString())
    Finally
      If Conn IsNot Nothing Then Conn.Dispose()
      Client.Close()
    End Try
  End Sub

  ' ---- packets ----

  Private Function ReadExact(n As Integer) As Byte()
    Dim buf(n - 1) As Byte
    Dim got As Integer = 0
    While got < n
      Dim k = Net.Read(buf, got, n - got)
      If k <= 0 Then Return Nothing
      got += k
    End While
    Return buf
  End Function

  ''' <summary>One message: packets joined until the one with the end-of-message bit. The
  ''' RESETCONNECTION bit of a pooled connection is ignored: there is no session state to reset.</summary>
  Private Function ReadMessage(ByRef type As Integer) As Byte()
    Dim ms As New MemoryStream
    Do
      Dim hdr = ReadExact(8)
      If hdr Is Nothing Then Return Nothing
      type = hdr(0)
      Dim len As Integer = hdr(2) * 256 + hdr(3)
      If len > 8 Then
        Dim body = ReadExact(len - 8)
        If body Is Nothing Then Return Nothing
        ms.Write(body, 0, body.Length)
      End If
      If (hdr(1) And 1) = 1 Then Return ms.ToArray()
    Loop
  End Function

  Private Sub Send(data As Byte())
    Dim max As Integer = PacketSize - 8
    Dim pos As Integer = 0, id As Integer = 1
    Do
      Dim n = Math.Min(max, data.Length - pos)
      Dim last As Boolean = (pos + n >= data.Length)
      Dim pkt(n + 7) As Byte
      pkt(0) = 4
      pkt(1) = If(last, CByte(1), CByte(0))
      pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And 255)
      ' Every packet of every session carries the same SPID, where SQL Server gives each session
      ' its own.
      pkt(4) = 0 : pkt(5) = 52
      pkt(6) = CByte(id And 255) : pkt(7) = 0
      Array.Copy(data, pos, pkt, 8, n)
      Net.Write(pkt, 0, pkt.Length)
      pos += n : id += 1
      If last Then Exit Do
    Loop
  End Sub

  ' ---- login ----

  Private Function PreLoginReply() As Byte()
    ' VERSION 15.0.2000, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT ok, THREADID empty, MARS off.
    Dim opts As Integer() = {0, 1, 2, 3, 4}
    Dim data As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
    Dim w As New TdsWriter
    Dim offset As Integer = opts.Length * 5 + 1
    For k As Integer = 0 To opts.Length - 1
      w.U8(opts(k)) : w.U8(offset >> 8) : w.U8(offset And 255)
      w.U8(data(k).Length >> 8) : w.U8(data(k).Length And 255)
      offset += data(k).Length
    Next
    w.U8(&HFF)
    For Each d In data : w.Bytes(d) : Next
    Return w.ToArray()
  End Function

  Private Shared Function LoginString(msg As Byte(), at As Integer) As String
    Dim off As Integer = BitConverter.ToUInt16(msg, at), cch As Integer = BitConverter.ToUInt16(msg, at + 2)
    Return Encoding.Unicode.GetString(msg, off, cch * 2)
  End Function

  Private Function Login(msg As Byte()) As Byte()
    Dim user As String = LoginString(msg, 40)
    ' The password bytes are nibble-swapped and XORed with 0xA5; any password is accepted.
    Dim pwOff As Integer = BitConverter.ToUInt16(msg, 44), pwLen As Integer = BitConverter.ToUInt16(msg, 46) * 2
    Dim pw(pwLen - 1) As Byte
    For k As Integer = 0 To pwLen - 1
      Dim b As Integer = msg(pwOff + k) Xor &HA5
      pw(k) = CByte(((b And &HF) << 4) Or (b >> 4))
    Next
    Dim database As String = LoginString(msg, 68)
    If database = "" Then database = Db.DefaultDatabase
    Dim wanted As Integer = BitConverter.ToInt32(msg, 8)
    Dim w As New TdsWriter
    Try
      Conn = Db.Open(database)
    Catch ex As Exception
      w.ErrorToken(New TsqlException(4060, "Cannot open database """ & database & """ requested by the login. " & ex.Message), 11)
      w.Done(&HFD, 2, 0, 0)
      Return w.ToArray()
    End Try
    If wanted >= 512 AndAlso wanted <= 32767 Then PacketSize = wanted Else wanted = PacketSize
    w.EnvChange(1, database, "master")
    Dim cw As New TdsWriter
    cw.U8(7) : cw.U8(5) : cw.Bytes(TdsWriter.Collation) : cw.U8(0)
    w.U8(&HE3) : w.U16(cw.Length) : w.Bytes(cw.ToArray())
    Dim ack As New TdsWriter
    ack.U8(1) : ack.Bytes(New Byte() {&H74, 0, 0, 4}) : ack.BVarChar("Microsoft SQL Server") : ack.Bytes(New Byte() {15, 0, 7, &HD0})
    w.U8(&HAD) : w.U16(ack.Length) : w.Bytes(ack.ToArray())
    w.EnvChange(4, wanted.ToString(), "4096")
    w.Done(&HFD, 0, 0, 0)
    Return w.ToArray()
  End Function

  ' ---- requests ----

  Private Shared Function SkipHeaders(msg As Byte()) As Integer
    Return If(msg.Length >= 4, BitConverter.ToInt32(msg, 0), 0)
  End Function

  Private Function Batch(msg As Byte()) As Byte()
    Dim start = SkipHeaders(msg)
    Dim sql = Encoding.Unicode.GetString(msg, start, msg.Length - start)
    Return Answer(Db.Run(Conn, sql, New Dictionary(Of String, Object)), False)
  End Function

  Private Function Rpc(msg As Byte()) As Byte()
    Dim r As New TdsReader(msg, SkipHeaders(msg))
    Dim nameLen As Integer = r.U16()
    Dim procName As String
    If nameLen = &HFFFF Then
      procName = If(r.U16() = 10, "sp_executesql", "#proc")
    Else
      procName = r.Chars(nameLen)
    End If
    r.U16() ' option flags
    Dim values As New List(Of Object)
    Dim names As New List(Of String)
    Dim unset As New List(Of Boolean)
    Try
      While r.Pos < msg.Length AndAlso msg(r.Pos) <> &H80 AndAlso msg(r.Pos) <> &HFF
        names.Add(r.Chars(r.U8()))
        unset.Add((r.U8() And 2) <> 0)   ' fDefaultValue: the client had no value (Value Nothing)
        values.Add(r.Value())
      End While
    Catch ex As TsqlException
      Return ErrorReply(&HFE, ex)
    End Try
    ' Only sp_executesql is run; any other procedure name gets error 2812, where SQL Server would
    ' run a procedure that exists.
    If Not String.Equals(procName, "sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
      Return ErrorReply(&HFE, New TsqlException(2812, "Could not find stored procedure '" & procName & "'."))
    End If
    Dim params As New Dictionary(Of String, Object)
    For k As Integer = 2 To values.Count - 1
      params(names(k).TrimStart("@"c).ToUpperInvariant()) = If(unset(k), New NotSupplied With {.Decl = CStr(values(1))}, values(k))
    Next
    Return Answer(Db.Run(Conn, CStr(values(0)), params), True)
  End Function

  ''' <summary>Tokens for a batch's or an RPC's results: each statement ends in DONE (DONEINPROC in an
  ''' RPC, then RETURNSTATUS and DONEPROC); an error ends it all with the error flag.</summary>
  Private Function Answer(results As List(Of StmtResult), isRpc As Boolean) As Byte()
    Dim w As New TdsWriter
    Dim doneTok As Integer = If(isRpc, &HFF, &HFD)
    Dim failed As Boolean = False
    For k As Integer = 0 To results.Count - 1
      Dim r = results(k)
      If r.Err IsNot Nothing Then
        w.ErrorToken(r.Err, 16)
        failed = True
        Exit For
      End If
      If r.Rs IsNot Nothing Then
        Try
          Dim rw As New TdsWriter
          rw.Results(r.Rs)
          w.Bytes(rw.ToArray())
        Catch ex As Exception
          w.ErrorToken(New TsqlException(241, "Conversion failed: " & ex.Message), 16)
          failed = True
          Exit For
        End Try
      End If
      Dim last As Boolean = (k = results.Count - 1) AndAlso Not isRpc
      w.Done(doneTok, If(last, 0, 1) Or If(r.HasCount, &H10, 0), r.CurCmd, r.Count)
    Next
    If isRpc Then
      If Not failed Then w.U8(&H79) : w.I32(0)
      w.Done(&HFE, If(failed, 2, 0), &HE0, 0)
    ElseIf failed Then
      w.Done(&HFD, 2, 0, 0)
    ElseIf results.Count = 0 Then
      w.Done(&HFD, 0, 0, 0)
    End If
    Return w.ToArray()
  End Function

  Private Function ErrorReply(tok As Integer, err As TsqlException) As Byte()
    Dim w As New TdsWriter
    w.ErrorToken(err, 16)
    w.Done(tok, 2, 0, 0)
    Return w.ToArray()
  End Function

  Private Function DoneOnly(tok As Integer, status As Integer) As Byte()
    Dim w As New TdsWriter
    w.Done(tok, status, 0, 0)
    Return w.ToArray()
  End Function
End Class

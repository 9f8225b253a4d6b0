' Stands in for SQL Server (part of the SQL Server stand-in): reading RPC parameter values and
' writing the TDS tokens of the answers (COLMETADATA, ROW, DONE, ERROR, ENVCHANGE).
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>Reads an RPC request: parameter names and typed values.</summary>
Public Class TdsReader
  Private ReadOnly B As Byte()
  Public Pos As Integer
  Private Shared ReadOnly Base As New DateTime(1900, 1, 1)
  Private Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)

  Public Sub New(data As Byte(), start As Integer)
    B = data : Pos = start
  End Sub

  Public Function U8() As Integer
    Pos += 1
    Return B(Pos - 1)
  End Function
  Public Function U16() As Integer
    Pos += 2
    Return BitConverter.ToUInt16(B, Pos - 2)
  End Function
  Public Function I32() As Integer
    Pos += 4
    Return BitConverter.ToInt32(B, Pos - 4)
  End Function
  Public Function Take(n As Integer) As Byte()
    Dim r(n - 1) As Byte
    Array.Copy(B, Pos, r, 0, n)
    Pos += n
    Return r
  End Function
  Public Function Chars(n As Integer) As String
    Return Encoding.Unicode.GetString(Take(n * 2))
  End Function

  ''' <summary>Reads a PLP value (nvarchar(max) and the like): chunks until a zero-length one.</summary>
  Private Function Plp() As Byte()
    Dim total As Long = BitConverter.ToInt64(B, Pos)
    Pos += 8
    If total = -1 Then Return Nothing
    Dim ms As New MemoryStream
    Do
      Dim n As Integer = I32()
      If n = 0 Then Exit Do
      ms.Write(B, Pos, n)
      Pos += n
    Loop
    Return ms.ToArray()
  End Function

  ''' <summary>TYPE_INFO then the value of one parameter, as the value bound in SQLite: Long,
  ''' Double, String (datetimes as 'yyyy-MM-dd HH:mm:ss.fff'), Byte() or DBNull.</summary>
  Public Function Value() As Object
    Dim type As Integer = U8()
    Dim raw As Byte() = Nothing
    Dim isChar As Boolean = False, isUnicode As Boolean = False
    Select Case type
      Case &H30, &H32 : raw = Take(1)                         ' tinyint, bit
      Case &H34 : raw = Take(2)                               ' smallint
      Case &H38, &H3B : raw = Take(4)                         ' int, real
      Case &H7F, &H3E, &H3D : raw = Take(8)                   ' bigint, float, datetime
      Case &H26, &H68, &H6D, &H6F                             ' intn, bitn, fltn, datetimn
        U8()
        Dim n = U8()
        If n > 0 Then raw = Take(n)
      Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD                 ' n/var/char, var/binary
        Dim max = U16()
        isUnicode = (type = &HE7 OrElse type = &HEF)
        isChar = isUnicode OrElse type = &HA7 OrElse type = &HAF
        If isChar Then Take(5)
        If max = &HFFFF Then
          raw = Plp()
        Else
          Dim n = U16()
          If n <> &HFFFF Then raw = Take(n)
        End If
      Case &H23, &H63, &H22                                   ' text, ntext, image
        I32()
        isUnicode = (type = &H63)
        isChar = (type <> &H22)
        If isChar Then Take(5)
        Dim n = I32()
        If n <> -1 Then raw = Take(n)
      Case Else
        ' Only the type codes listed above are read. A parameter of another type, such as decimal
        ' or uniqueidentifier, fails here with 8016, although SQL Server accepts it.
        Throw New TsqlException(8016, "The stand-in does not handle parameter type 0x" & type.ToString("X2") & ".")
    End Select
    If raw Is Nothing Then Return DBNull.Value
    ' varchar values are always decoded with code page 1252, whatever collation the parameter
    ' carries, whereas SQL Server uses that collation's code page. Any character value shaped like
    ' a date is also turned into the stored datetime text.
    If isChar Then Return Tsql.NormalizeDate(If(isUnicode, Encoding.Unicode.GetString(raw), Ansi.GetString(raw)))
    Select Case type
      Case &H3B : Return CDbl(BitConverter.ToSingle(raw, 0))
      Case &H3E : Return BitConverter.ToDouble(raw, 0)
      Case &H3D : Return ToDate(raw)
      Case &H6D : Return If(raw.Length = 4, CDbl(BitConverter.ToSingle(raw, 0)), BitConverter.ToDouble(raw, 0))
      Case &H6F
        If raw.Length = 8 Then Return ToDate(raw)
        Return Base.AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2)).ToString(Tsql.DateFormat, CultureInfo.InvariantCulture)
      Case &H22, &HA5, &HAD : Return raw
    End Select
    Select Case raw.Length
      Case 1 : Return CLng(raw(0))
      Case 2 : Return CLng(BitConverter.ToInt16(raw, 0))
      Case 4 : Return CLng(BitConverter.ToInt32(raw, 0))
      Case Else : Return BitConverter.ToInt64(raw, 0)
    End Select
  End Function

  ''' <summary>datetime: days since 1900-01-01, then 1/300 seconds since midnight.</summary>
  Private Shared Function ToDate(raw As Byte()) As String
    Dim d = Base.AddDays(BitConverter.ToInt32(raw, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(raw, 4) * 10 / 3.0))
    Return d.ToString(Tsql.DateFormat, CultureInfo.InvariantCulture)
  End Function
End Class

''' <summary>Builds the token stream of one answer.</summary>
Public Class TdsWriter
  Private ReadOnly Ms As New MemoryStream
  Private Shared ReadOnly Base As New DateTime(1900, 1, 1)
  ' Finnish_Swedish_CI_AS (LCID 0x041D; ignore case, kana and width): code page 1252 for varchar.
  Public Shared ReadOnly Collation As Byte() = {&H1D, &H4, &HD0, &H0, &H0}

  Public ReadOnly Property Length As Integer
    Get
      Return CInt(Ms.Length)
    End Get
  End Property
  Public Function ToArray() As Byte()
    Return Ms.ToArray()
  End Function
  Public Sub U8(v As Integer)
    Ms.WriteByte(CByte(v And 255))
  End Sub
  Public Sub U16(v As Integer)
    U8(v) : U8(v >> 8)
  End Sub
  Public Sub I32(v As Integer)
    Bytes(BitConverter.GetBytes(v))
  End Sub
  Public Sub Bytes(b As Byte())
    Ms.Write(b, 0, b.Length)
  End Sub
  Public Sub BVarChar(s As String)
    U8(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
  End Sub

  Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
    U8(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length))
    U8(type) : BVarChar(newValue) : BVarChar(oldValue)
  End Sub

  Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
    U8(token) : U16(status) : U16(curCmd) : Bytes(BitConverter.GetBytes(count))
  End Sub

  Public Sub ErrorToken(err As TsqlException, severity As Integer)
    Dim body As New TdsWriter
    body.I32(err.Number) : body.U8(1) : body.U8(severity)
    body.U16(err.Message.Length) : body.Bytes(Encoding.Unicode.GetBytes(err.Message))
    ' The server name is fixed, the procedure name is empty and the line number is always 1. SQL
    ' Server reports its own name and the procedure and line of the failing statement.
    body.BVarChar("SQLSTANDIN") : body.BVarChar("") : body.I32(1)
    U8(&HAA) : U16(body.Length) : Bytes(body.ToArray())
  End Sub

  ''' <summary>COLMETADATA and one ROW per row. Text goes as nvarchar(max), so notes of any length fit.</summary>
  Public Sub Results(rs As ResultSet)
    U8(&H81) : U16(rs.Names.Length)
    For c As Integer = 0 To rs.Names.Length - 1
      ' Every column is marked nullable, and every text column goes out as nvarchar(max) with one
      ' fixed collation. SQL Server sends each column's declared type, nullability and collation.
      I32(0) : U16(1)   ' user type; flags: nullable
      Select Case rs.Types(c)
        Case ColType.Int4 : U8(&H26) : U8(4)
        Case ColType.Int2 : U8(&H26) : U8(2)
        Case ColType.Int8 : U8(&H26) : U8(8)
        Case ColType.Bit : U8(&H68) : U8(1)
        Case ColType.DateTime : U8(&H6F) : U8(8)
        Case ColType.Float : U8(&H6D) : U8(8)
        Case Else : U8(&HE7) : U16(&HFFFF) : Bytes(Collation)
      End Select
      BVarChar(rs.Names(c))
    Next
    For Each row In rs.Rows
      U8(&HD1)
      For c As Integer = 0 To row.Length - 1
        Dim v = row(c)
        Dim t = rs.Types(c)
        If TypeOf v Is DBNull Then
          If t = ColType.Text Then Bytes(BitConverter.GetBytes(-1L)) Else U8(0)
          Continue For
        End If
        Select Case t
          Case ColType.Int4 : U8(4) : I32(Convert.ToInt32(v, CultureInfo.InvariantCulture))
          Case ColType.Int2 : U8(2) : U16(Convert.ToInt16(v, CultureInfo.InvariantCulture))
          Case ColType.Int8 : U8(8) : Bytes(BitConverter.GetBytes(Convert.ToInt64(v, CultureInfo.InvariantCulture)))
          Case ColType.Bit : U8(1) : U8(If(Convert.ToDouble(v, CultureInfo.InvariantCulture) <> 0, 1, 0))
          Case ColType.Float : U8(8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture)))
          Case ColType.DateTime
            Dim d As DateTime = DateTime.Parse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
            Dim days As Integer = (d.Date - Base).Days
            Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond))
            If ticks >= 25920000 Then days += 1 : ticks -= 25920000
            U8(8) : I32(days) : Bytes(BitConverter.GetBytes(CUInt(ticks)))
          Case Else
            Dim s As String = If(TypeOf v Is Byte(), Encoding.UTF8.GetString(CType(v, Byte())), Convert.ToString(v, CultureInfo.InvariantCulture))
            Dim b = Encoding.Unicode.GetBytes(s)
            Bytes(BitConverter.GetBytes(CLng(b.Length)))
            If b.Length > 0 Then I32(b.Length) : Bytes(b)
            I32(0)
        End Select
      Next
    Next
  End Sub
End Class

' Stands in for SQL Server (part of the SQL Server stand-in): one SQLite database file per database
' name, run through Microsoft.Data.Sqlite. A statement's result is read in full before it is
' answered, and its columns get SQL Server types from the declared column types.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>SQL Server column types the stand-in answers with.</summary>
Public Enum ColType
  Int4
  Int2
  Int8
  Bit
  DateTime
  Float
  Text
End Enum

Public Class ResultSet
  Public Names As String()
  Public Types As ColType()
  Public Rows As New List(Of Object())
End Class

''' <summary>What one statement gave: rows (Rs), a row count, or an error.</summary>
Public Class StmtResult
  Public Rs As ResultSet
  Public CurCmd As Integer
  Public Count As Long
  Public HasCount As Boolean
  Public Err As TsqlException
End Class

Public Module Db
  Public DataFolder As String
  Public DefaultDatabase As String
  Public SchemaFile As String
  Private ReadOnly CreateLock As New Object
  Private ReadOnly Swedish As CompareInfo = CultureInfo.GetCultureInfo("sv-SE").CompareInfo

  Private Function FileFor(name As String) As String
    For Each f In Directory.GetFiles(DataFolder, "*.db")
      If String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase) Then Return f
    Next
    Return Path.Combine(DataFolder, name & ".db")
  End Function

  ''' <summary>Opens the named database; a missing one is created, from the schema file when given.</summary>
  Public Function Open(name As String) As SqliteConnection
    SyncLock CreateLock
      Dim file = FileFor(name)
      ' A database file that does not exist is created here, where SQL Server would refuse the
      ' login with error 4060 instead.
      Dim isNew As Boolean = Not IO.File.Exists(file)
      Dim conn As New SqliteConnection("Data Source=" & file & ";Pooling=False")
      conn.Open()
      ' SQLite's own NOCASE folds ASCII only; this one also folds å ä ö, and ignores trailing
      ' blanks as SQL Server's comparison does.
      conn.CreateCollation("NOCASE", Function(a As String, b As String) Swedish.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), CompareOptions.IgnoreCase Or CompareOptions.IgnoreKanaType Or CompareOptions.IgnoreWidth))
      conn.CreateFunction(Of Object, Object, Object)("like", Function(p, v) LikeMatch(p, v, Nothing), True)
      conn.CreateFunction(Of Object, Object, Object, Object)("like", Function(p, v, e) LikeMatch(p, v, e), True)
      NonQuery(conn, "PRAGMA journal_mode=WAL")
      NonQuery(conn, "PRAGMA busy_timeout=10000")
      If isNew AndAlso Not String.IsNullOrEmpty(SchemaFile) Then
        For Each r In Run(conn, IO.File.ReadAllText(SchemaFile), New Dictionary(Of String, Object))
          If r.Err IsNot Nothing Then Console.Error.WriteLine("Schema error in " & name & ": " & r.Err.Message)
        Next
      End If
      Return conn
    End SyncLock
  End Function

  Private Sub NonQuery(conn As SqliteConnection, sql As String)
    Using cmd = conn.CreateCommand()
      cmd.CommandText = sql
      cmd.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>Runs every statement of a batch; stops at the first error, which ends the list.</summary>
  Public Function Run(conn As SqliteConnection, sql As String, params As Dictionary(Of String, Object)) As List(Of StmtResult)
    Dim results As New List(Of StmtResult)
    Try
      For Each stmt In Tsql.Split(sql)
        Dim r = RunOne(conn, stmt, params)
        results.Add(r)
        ' Any error ends the batch here, while SQL Server by default goes on with the next
        ' statement after many statement-level errors, such as a duplicate key.
        If r.Err IsNot Nothing Then Exit For
      Next
    Catch ex As TsqlException
      results.Add(New StmtResult With {.Err = ex})
    End Try
    Return results
  End Function

  Private Function RunOne(conn As SqliteConnection, stmt As List(Of Token), params As Dictionary(Of String, Object)) As StmtResult
    Dim res As New StmtResult
    Select Case stmt(0).Upper()
      Case "SELECT" : res.CurCmd = &HC1
      Case "INSERT" : res.CurCmd = &HC3
      Case "DELETE" : res.CurCmd = &HC4
      Case "UPDATE" : res.CurCmd = &HC5
    End Select
    Try
      Dim binds As New List(Of String)
      Dim sql = Tsql.ToSqlite(stmt, params, binds)
      Using cmd = conn.CreateCommand()
        cmd.CommandText = sql
        For k As Integer = 0 To binds.Count - 1
          cmd.Parameters.AddWithValue("@p" & (k + 1), params(binds(k)))
        Next
        Using rdr = cmd.ExecuteReader()
          If rdr.FieldCount > 0 Then
            Dim rs As New ResultSet
            ReDim rs.Names(rdr.FieldCount - 1)
            For c As Integer = 0 To rdr.FieldCount - 1
              rs.Names(c) = rdr.GetName(c)
            Next
            While rdr.Read()
              Dim row(rdr.FieldCount - 1) As Object
              rdr.GetValues(row)
              rs.Rows.Add(row)
            End While
            rs.Types = ColumnTypes(conn, sql, rs)
            res.Rs = rs
            res.Count = rs.Rows.Count
            res.HasCount = True
          ElseIf res.CurCmd > &HC1 Then
            res.Count = rdr.RecordsAffected
            res.HasCount = True
          End If
        End Using
      End Using
    Catch ex As TsqlException
      res.Err = ex
    Catch ex As SqliteException
      res.Err = MapError(ex)
    End Try
    Return res
  End Function

  ''' <summary>Declared column types (read from the prepared statement) decide; expressions such as
  ''' COUNT(*) or MIN(date) have none, and get their type from their values.</summary>
  Private Function ColumnTypes(conn As SqliteConnection, sql As String, rs As ResultSet) As ColType()
    Dim types(rs.Names.Length - 1) As ColType
    Dim decl(rs.Names.Length - 1) As String
    Dim stmt As SQLitePCL.sqlite3_stmt = Nothing
    If SQLitePCL.raw.sqlite3_prepare_v2(conn.Handle, sql, stmt) = 0 Then
      Using stmt
        For c As Integer = 0 To decl.Length - 1
          decl(c) = SQLitePCL.raw.sqlite3_column_decltype(stmt, c).utf8_to_string()
        Next
      End Using
    End If
    For c As Integer = 0 To types.Length - 1
      Dim d As String = If(decl(c), "").ToUpperInvariant()
      If d = "" Then
        types(c) = FromValues(rs, c)
      ElseIf d.Contains("SMALLINT") OrElse d.Contains("TINYINT") Then
        types(c) = ColType.Int2
      ElseIf d.Contains("BIGINT") Then
        types(c) = ColType.Int8
      ElseIf d.Contains("INT") Then
        types(c) = ColType.Int4
      ElseIf d.StartsWith("BIT") OrElse d.StartsWith("BOOL") Then
        types(c) = ColType.Bit
      ElseIf d.Contains("DATE") OrElse d.Contains("TIME") Then
        types(c) = ColType.DateTime
      ElseIf d.Contains("FLOA") OrElse d.Contains("REAL") OrElse d.Contains("DOUB") OrElse d.Contains("DEC") OrElse d.Contains("NUM") OrElse d.Contains("MONEY") Then
        types(c) = ColType.Float
      Else
        types(c) = ColType.Text
      End If
    Next
    Return types
  End Function

  Private ReadOnly StoredDate As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}\.\d{3}$")

  Private Function FromValues(rs As ResultSet, c As Integer) As ColType
    Dim t As ColType = ColType.Text
    Dim seen As Boolean = False
    For Each row In rs.Rows
      Dim v = row(c)
      If TypeOf v Is DBNull Then Continue For
      Dim vt As ColType
      If TypeOf v Is Long Then
        vt = If(CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue, ColType.Int4, ColType.Int8)
      ElseIf TypeOf v Is Double Then
        vt = ColType.Float
      ElseIf TypeOf v Is String AndAlso StoredDate.IsMatch(CStr(v)) Then
        vt = ColType.DateTime
      Else
        Return ColType.Text
      End If
      If Not seen Then
        t = vt : seen = True
      ElseIf t <> vt Then
        If (t = ColType.Int4 OrElse t = ColType.Int8) AndAlso (vt = ColType.Int8 OrElse vt = ColType.Int4) Then
          t = ColType.Int8
        ElseIf (t = ColType.Float OrElse vt = ColType.Float) AndAlso t <> ColType.DateTime AndAlso vt <> ColType.DateTime Then
          t = ColType.Float
        Else
          Return ColType.Text
        End If
      End If
    Next
    Return t
  End Function

  ''' <summary>SQLite's messages as SQL Server's errors, with the numbers the program reads.</summary>
  Private Function MapError(ex As SqliteException) As TsqlException
    Dim msg As String = ex.Message
    Dim m = Regex.Match(msg, "SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
    If m.Success Then msg = m.Groups(1).Value
    m = Regex.Match(msg, "^no such column: (?:.*\.)?(.+)$")
    If m.Success Then Return New TsqlException(207, "Invalid column name '" & m.Groups(1).Value & "'.")
    m = Regex.Match(msg, "^table (.+) has no column named (.+)$")
    If m.Success Then Return New TsqlException(207, "Invalid column name '" & m.Groups(2).Value & "'.")
    m = Regex.Match(msg, "^no such table: (?:main\.)?(.+)$")
    If m.Success Then Return New TsqlException(208, "Invalid object name '" & m.Groups(1).Value & "'.")
    m = Regex.Match(msg, "^duplicate column name: (.+)$")
    If m.Success Then Return New TsqlException(2705, "Column names in each table must be unique. Column name '" & m.Groups(1).Value & "' is specified more than once.")
    m = Regex.Match(msg, "^table (.+) already exists$")
    If m.Success Then Return New TsqlException(2714, "There is already an object named '" & m.Groups(1).Value.Trim(""""c) & "' in the database.")
    ' Every uniqueness failure is called a PRIMARY KEY violation, where SQL Server names a UNIQUE
    ' KEY constraint as such and answers a unique index with error 2601.
    m = Regex.Match(msg, "^UNIQUE constraint failed: (.+)$")
    If m.Success Then Return New TsqlException(2627, "Violation of PRIMARY KEY constraint. Cannot insert duplicate key (" & m.Groups(1).Value & ").")
    m = Regex.Match(msg, "^NOT NULL constraint failed: (.+)\.(.+)$")
    If m.Success Then Return New TsqlException(515, "Cannot insert the value NULL into column '" & m.Groups(2).Value & "', table '" & m.Groups(1).Value & "'; column does not allow nulls.")
    m = Regex.Match(msg, "near ""(.*)"": syntax error")
    If m.Success Then Return New TsqlException(102, "Incorrect syntax near '" & m.Groups(1).Value & "'.")
    ' Anything not matched above gets number 50000, which SQL Server keeps for user-raised errors,
    ' so a caller cannot tell these apart by number.
    Return New TsqlException(50000, msg)
  End Function
End Module

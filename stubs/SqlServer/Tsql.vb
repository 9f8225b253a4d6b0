' Stands in for SQL Server (part of the SQL Server stand-in): turns the T-SQL that SyncMasterNET
' sends into SQLite statements. Only the shapes the program and its schema use are handled:
' [bracketed] names, TOP n, '+' joining strings, N'..' literals, @parameters matched without regard
' to case, 'yyyy-MM-dd' date literals (stored as 'yyyy-MM-dd HH:mm:ss.fff' text so that they compare
' as SQL Server's datetime does), several statements in one batch, and text columns in CREATE/ALTER
' TABLE made case-insensitive (COLLATE NOCASE, which Db replaces with a Unicode-aware collation).
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Token
  Public Kind As Char        ' W word, Q quoted name, S string, N number, P @parameter, O operator
  Public Text As String
  Public SpaceBefore As Boolean
  Public Function Upper() As String
    Return Text.ToUpperInvariant()
  End Function
  Public Function IsOp(s As String) As Boolean
    Return Kind = "O"c AndAlso Text = s
  End Function
End Class

Public Class TsqlException
  Inherits Exception
  Public Number As Integer
  Public Sub New(num As Integer, msg As String)
    MyBase.New(msg)
    Number = num
  End Sub
End Class

''' <summary>A parameter sent without a value (SqlParameter.Value Nothing): SQL Server answers 8178.</summary>
Public Class NotSupplied
  Public Decl As String
End Class

Public Module Tsql
  Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"
  Private ReadOnly DateRx As New Regex("^\d{4}-\d{2}-\d{2}([ T]\d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?)?$")
  Private ReadOnly TextTypes As String() = {"VARCHAR", "NVARCHAR", "CHAR", "NCHAR", "TEXT", "NTEXT"}
  Private ReadOnly StmtStarts As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP"}

  ''' <summary>A 'yyyy-MM-dd[ HH:mm[:ss[.fff]]]' text becomes the stored datetime form; other text is kept.</summary>
  Public Function NormalizeDate(s As String) As String
    If s Is Nothing OrElse Not DateRx.IsMatch(s) Then Return s
    Dim d As DateTime
    If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
    Return s
  End Function

  Private Function IsWordChar(c As Char) As Boolean
    Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c OrElse c = "@"c
  End Function

  Public Function Tokenize(sql As String) As List(Of Token)
    Dim list As New List(Of Token)
    Dim i As Integer = 0, n As Integer = sql.Length, space As Boolean = False
    While i < n
      Dim c As Char = sql(i)
      If Char.IsWhiteSpace(c) Then
        space = True : i += 1 : Continue While
      End If
      If c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
        While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
        space = True : Continue While
      End If
      If c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
        Dim e As Integer = sql.IndexOf("*/", i + 2)
        i = If(e < 0, n, e + 2) : space = True : Continue While
      End If
      Dim t As New Token With {.SpaceBefore = space}
      space = False
      If c = "["c OrElse c = """"c Then
        Dim close As Char = If(c = "["c, "]"c, """"c)
        Dim sb As New StringBuilder
        i += 1
        While i < n
          If sql(i) = close Then
            If i + 1 < n AndAlso sql(i + 1) = close Then
              sb.Append(close) : i += 2 : Continue While
            End If
            Exit While
          End If
          sb.Append(sql(i)) : i += 1
        End While
        i += 1
        t.Kind = "Q"c : t.Text = sb.ToString()
      ElseIf c = "'"c Then
        Dim sb As New StringBuilder
        i += 1
        While i < n
          If sql(i) = "'"c Then
            If i + 1 < n AndAlso sql(i + 1) = "'"c Then
              sb.Append("'"c) : i += 2 : Continue While
            End If
            Exit While
          End If
          sb.Append(sql(i)) : i += 1
        End While
        If i >= n Then Throw New TsqlException(105, "Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
        i += 1
        t.Kind = "S"c : t.Text = sb.ToString()
      ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
        Dim s As Integer = i
        While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
        If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) Then
          i += 1
          If i < n AndAlso (sql(i) = "+"c OrElse sql(i) = "-"c) Then i += 1
          While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
        End If
        t.Kind = "N"c : t.Text = sql.Substring(s, i - s)
      ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
        Dim s As Integer = i
        i += 1
        While i < n AndAlso IsWordChar(sql(i)) : i += 1 : End While
        t.Kind = If(c = "@"c, "P"c, "W"c) : t.Text = sql.Substring(s, i - s)
      Else
        Dim two As String = If(i + 1 < n, sql.Substring(i, 2), "")
        If two = "<=" OrElse two = ">=" OrElse two = "<>" OrElse two = "!=" OrElse two = "||" Then
          t.Text = two : i += 2
        Else
          t.Text = c : i += 1
        End If
        t.Kind = "O"c
      End If
      list.Add(t)
    End While
    Return list
  End Function

  ''' <summary>Splits a batch into statements: at ';', at GO, and where a new statement keyword
  ''' begins at the outer level (T-SQL needs no ';' between statements).</summary>
  Public Function Split(sql As String) As List(Of List(Of Token))
    Dim all As New List(Of List(Of Token))
    Dim cur As New List(Of Token)
    Dim depth As Integer = 0
    For Each t In Tokenize(sql)
      If t.IsOp("(") Then depth += 1
      If t.IsOp(")") Then depth -= 1
      Dim u As String = If(t.Kind = "W"c, t.Upper(), "")
      ' GO is taken as a separator here. SQL Server itself does not know GO: only client tools
      ' such as sqlcmd split batches on it, and the server answers it with a syntax error.
      If depth = 0 AndAlso (t.IsOp(";") OrElse u = "GO") Then
        If cur.Count > 0 Then all.Add(cur)
        cur = New List(Of Token)
        Continue For
      End If
      If depth = 0 AndAlso cur.Count > 0 AndAlso Array.IndexOf(StmtStarts, u) >= 0 Then
        Dim prev = cur(cur.Count - 1).Upper(), first = cur(0).Upper()
        Dim inside As Boolean = (u = "SELECT" AndAlso (first = "INSERT" OrElse prev = "UNION" OrElse prev = "ALL" OrElse prev = "EXCEPT" OrElse prev = "INTERSECT" OrElse prev = "AS")) OrElse
                                ((u = "UPDATE" OrElse u = "DELETE") AndAlso prev = "ON")
        If Not inside Then
          all.Add(cur)
          cur = New List(Of Token)
        End If
      End If
      cur.Add(t)
    Next
    If cur.Count > 0 Then all.Add(cur)
    Return all
  End Function

  ''' <summary>[name], since SQLite reads an unknown "name" as a string, but never an unknown [name].</summary>
  Private Function Quote(name As String) As String
    If name.Contains("]") Then Return """" & name.Replace("""", """""") & """"
    Return "[" & name & "]"
  End Function

  ''' <summary>One statement to SQLite text. Parameters are renamed @p1, @p2.. in the order of
  ''' binds, looked up in params by upper-cased name without '@'.</summary>
  Public Function ToSqlite(toks As List(Of Token), params As Dictionary(Of String, Object), binds As List(Of String)) As String
    Dim sb As New StringBuilder
    Dim first As String = If(toks.Count > 0, toks(0).Upper(), "")
    Dim ddl As Boolean = (first = "CREATE" OrElse first = "ALTER")
    Dim limit As String = Nothing
    Dim i As Integer = 0
    While i < toks.Count
      Dim t = toks(i)
      Dim prev As Token = If(i > 0, toks(i - 1), Nothing)
      Dim nxt As Token = If(i + 1 < toks.Count, toks(i + 1), Nothing)
      Dim outText As String = t.Text
      Select Case t.Kind
        Case "Q"c
          outText = Quote(t.Text)
        Case "S"c
          ' Every string literal shaped like a date is rewritten to the stored datetime text. This
          ' happens even where SQL Server would keep it as a plain string, for example when it is
          ' inserted into a varchar column.
          outText = "'" & NormalizeDate(t.Text).Replace("'", "''") & "'"
        Case "P"c
          Dim key = t.Text.Substring(1).ToUpperInvariant()
          If Not params.ContainsKey(key) Then Throw New TsqlException(137, "Must declare the scalar variable """ & t.Text & """.")
          If TypeOf params(key) Is NotSupplied Then Throw New TsqlException(8178, "The parameterized query '(" & CType(params(key), NotSupplied).Decl & ")' expects the parameter '" & t.Text & "', which was not supplied.")
          Dim ix = binds.IndexOf(key)
          If ix < 0 Then binds.Add(key) : ix = binds.Count - 1
          outText = "@p" & (ix + 1)
        Case "O"c
          ' '+' becomes '||' only next to a string literal or a string parameter. Between two text
          ' columns it stays '+', which SQLite treats as numeric addition, whereas SQL Server
          ' joins the two strings.
          If t.Text = "+" AndAlso (IsText(prev, params) OrElse IsText(nxt, params)) Then outText = "||"
        Case "W"c
          Dim u = t.Upper()
          If u = "N" AndAlso nxt IsNot Nothing AndAlso nxt.Kind = "S"c AndAlso Not nxt.SpaceBefore Then
            i += 1 : Continue While
          End If
          ' Only TOP n or TOP (n) in a statement that starts with SELECT becomes a trailing LIMIT.
          ' TOP in UPDATE or DELETE, and the PERCENT and WITH TIES forms, are not translated,
          ' although SQL Server handles them.
          If u = "TOP" AndAlso first = "SELECT" AndAlso limit Is Nothing AndAlso nxt IsNot Nothing Then
            If nxt.Kind = "N"c Then
              limit = nxt.Text : i += 2 : Continue While
            ElseIf nxt.IsOp("(") AndAlso i + 3 < toks.Count AndAlso toks(i + 3).IsOp(")") Then
              limit = toks(i + 2).Text : i += 4 : Continue While
            End If
          End If
          If ddl AndAlso Array.IndexOf(TextTypes, u) >= 0 AndAlso i >= 2 AndAlso (prev.Kind = "Q"c OrElse prev.Kind = "W"c) Then
            Dim p2 = toks(i - 2)
            If p2.IsOp("(") OrElse p2.IsOp(",") OrElse p2.Upper() = "ADD" OrElse p2.Upper() = "COLUMN" Then
              sb.Append(" "c).Append(t.Text)
              If nxt IsNot Nothing AndAlso nxt.IsOp("(") Then
                Dim j As Integer = i + 1
                While j < toks.Count AndAlso Not toks(j).IsOp(")") : j += 1 : End While
                If j = i + 3 AndAlso toks(i + 2).Kind = "N"c Then sb.Append("(").Append(toks(i + 2).Text).Append(")")
                i = j
              End If
              sb.Append(" COLLATE NOCASE")
              i += 1 : Continue While
            End If
          End If
      End Select
      sb.Append(" "c).Append(outText)
      i += 1
    End While
    If limit IsNot Nothing Then sb.Append(" LIMIT ").Append(limit)
    Return sb.ToString().Trim()
  End Function

  Private Function IsText(t As Token, params As Dictionary(Of String, Object)) As Boolean
    If t Is Nothing Then Return False
    If t.Kind = "S"c Then Return True
    If t.Kind = "P"c Then
      Dim v As Object = Nothing
      Return params.TryGetValue(t.Text.Substring(1).ToUpperInvariant(), v) AndAlso TypeOf v Is String
    End If
    Return False
  End Function

  ''' <summary>T-SQL LIKE (%, _, [set], [^set]), case-insensitive as SQL Server's default collation.</summary>
  Public Function LikeMatch(pattern As Object, value As Object, escape As Object) As Object
    If pattern Is Nothing OrElse value Is Nothing OrElse TypeOf pattern Is DBNull OrElse TypeOf value Is DBNull Then Return Nothing
    Dim p As String = Convert.ToString(pattern, CultureInfo.InvariantCulture)
    ' Only the first character of the escape text is used. SQL Server rejects an escape text
    ' longer than one character.
    Dim esc As String = If(escape Is Nothing OrElse TypeOf escape Is DBNull, "", Convert.ToString(escape))
    Dim rx As New StringBuilder("^")
    Dim i As Integer = 0
    While i < p.Length
      Dim c As Char = p(i)
      If esc.Length > 0 AndAlso c = esc(0) AndAlso i + 1 < p.Length Then
        rx.Append(Regex.Escape(p(i + 1).ToString())) : i += 2 : Continue While
      End If
      If c = "%"c Then
        rx.Append(".*")
      ElseIf c = "_"c Then
        rx.Append(".")
      ElseIf c = "["c AndAlso p.IndexOf("]"c, i + 1) > i + 1 Then
        Dim e As Integer = p.IndexOf("]"c, i + 1)
        Dim body As String = p.Substring(i + 1, e - i - 1)
        Dim neg As Boolean = body.StartsWith("^")
        If neg Then body = body.Substring(1)
        rx.Append("[").Append(If(neg, "^", "")).Append(body.Replace("\", "\\").Replace("[", "\[")).Append("]")
        i = e
      Else
        rx.Append(Regex.Escape(c.ToString()))
      End If
      i += 1
    End While
    rx.Append("$")
    Dim s As String = Convert.ToString(value, CultureInfo.InvariantCulture)
    Return If(Regex.IsMatch(s, rx.ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant), 1L, 0L)
  End Function
End Module

' Every writer appends one line through SkrivRad, which creates the status folder first, so no
' caller has to. LogSynk and LogERR share logsynk.txt, and LogERR also raises the shared error
' count cntErr. LogLast adds one line per finished table and a bare COMPLETED line to close a run.
' KörningKlar, AntalSynkade and HämtaStarttid read loglast.txt back through Rader, which drops
' blank lines, to tell whether the last run finished and where to resume.
Imports System.IO
''' <summary>
''' Writes the status files of a run under gsPathData\status\: the run log logsynk.txt, the
''' per-table log loglast.txt that a broken run is resumed from, the run summary logall.txt and
''' the calendar permissions logusers.txt.
''' </summary>
Module Logg

    Private Function StatusFil(ByVal Namn As String) As String
        ' CreateDirectory does nothing when the folder already exists, so calling it on every
        ' write costs only a check.
        Directory.CreateDirectory(gsPathData & "\status")
        Return gsPathData & "\status\" & Namn
    End Function

    Private Sub SkrivRad(ByVal Namn As String, ByVal Rad As String)
        File.AppendAllText(StatusFil(Namn), Rad & vbCrLf)
    End Sub

    Public Sub LogSynk(ByVal Typ As String, ByVal Text As String, Optional ByVal PostID As Integer = 0, Optional ByVal Tabell As String = "")
        Dim Rad As String = Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Typ & " " & Text
        ' The PostID and table suffix is added when either one is given, so PostID 0 with no table
        ' ends the line at the text.
        If PostID <> 0 Or Len(Tabell) > 0 Then Rad &= "  PostID=" & PostID & "  Table=" & Tabell
        SkrivRad("logsynk.txt", Rad)
    End Sub

    Public Sub LogERR(ByVal Kod As String, ByVal Meddelande As String, ByVal Rutin As String)
        cntErr += 1
        SkrivRad("logsynk.txt", Format(Now, "yyyy-MM-dd HH:mm:ss") & " ERR " & Kod & "  " & Meddelande & "  (" & Rutin & ")")
    End Sub

    Public Sub LogLast(ByVal Tabell As String, ByVal Start As Date, ByVal Slut As Date, ByVal Status As String, ByVal PostID As Integer)
        If Tabell = "COMPLETED" Then
            SkrivRad("loglast.txt", Tabell)
        Else
            ' HämtaStarttid relies on this field order, Tabell;Start;Slut;Status;PostID, when it
            ' reads field 1 as the start time.
            SkrivRad("loglast.txt", Tabell & ";" & Format(Start, "yyyy-MM-dd HH:mm:ss") & ";" & Format(Slut, "yyyy-MM-dd HH:mm:ss") & ";" & Trim(Status) & ";" & PostID)
        End If
    End Sub

    Private Function Rader(ByVal Filnamn As String) As String()
        If Not File.Exists(Filnamn) Then Return New String() {}
        Return File.ReadAllLines(Filnamn).Where(Function(r) Len(r) > 0).ToArray()
    End Function

    ''' <summary>
    ''' True when the last line of the file is COMPLETED; otherwise LastUserSync gets that line.
    ''' </summary>
    Public Function KörningKlar(ByVal Filnamn As String, ByRef LastUserSync As String) As Boolean
        Dim Sista As String = Rader(Filnamn).LastOrDefault()
        If Sista = "COMPLETED" Then Return True
        ' When the file is missing or empty, LastUserSync keeps whatever value the caller passed
        ' in.
        If Sista IsNot Nothing Then LastUserSync = Sista
        Return False
    End Function

    Public Function AntalSynkade() As Integer
        Return Rader(StatusFil("loglast.txt")).Count(Function(r) r <> "COMPLETED")
    End Function

    Public Function HämtaStarttid() As Date
        Dim Första As String = Rader(StatusFil("loglast.txt")).FirstOrDefault()
        ' Falls back to LogStart when no table has been logged yet or the file opens with
        ' COMPLETED.
        If Första Is Nothing OrElse Första = "COMPLETED" Then Return LogStart
        Return CDate(Split(Första, ";")(1))
    End Function

    Public Sub LogAll(ByVal Start As Date, ByVal Slut As Date, ByVal Synkade As Integer, ByVal Status As String, ByVal Fel As Integer, ByVal Kalendrar As Integer)
        SkrivRad("logall.txt", Format(Start, "yyyy-MM-dd HH:mm:ss") & ";" & Format(Slut, "yyyy-MM-dd HH:mm:ss") & ";" & Synkade & ";" & Trim(Status) & ";" & Fel & ";" & Kalendrar)
    End Sub

    Public Sub LogUsers(ByVal Mailbox As String, ByVal Användare As String, ByVal Behörighet As String)
        SkrivRad("logusers.txt", Mailbox & ";" & Användare & ";" & Behörighet)
    End Sub
End Module

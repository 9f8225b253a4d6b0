''' <summary>
''' Jobs 3 and 7: the unattended sync of every calendar (steps 1 to 5), its resume after a broken
''' run, the licence's calendar limit, and START SYNC for one user. Each run is a child process.
''' ANNA's calendar holds the cases, BO has no mailbox (Felkod 6), CARL an empty one (Felkod 8).
''' JONAS is in a second database, TOM, whose Kopplade table is empty.
''' </summary>
Module SyncTests
    ''' <summary>
    ''' Set by the first test and read by the later ones through Status, since all of them inspect
    ''' the same child run's output.
    ''' </summary>
    Private Data As String
    Private Const Db As String = "SYNK"
    Private Const A As String = "anna@example.com"
    ''' <summary>
    ''' Fixed once, so every test uses the same day even if the run crosses midnight.
    ''' </summary>
    Private ReadOnly T As Date = Today
    ''' <summary>
    ''' Computed in NewSqlRowBecomesAppointment and checked in NewAppointmentsBecomeSqlRows, which
    ''' relies on running after it.
    ''' </summary>
    Private Fredag As Date

    Private Function Möten(ByVal Ämne As String) As List(Of XElement)
        ' Appointments in ANNA's mailbox with the given subject.
        Return Kalender(A).Where(Function(m) m.Element("Subject").Value = Ämne).ToList()
    End Function

    Private Function PostAv(ByVal Tabell As String, ByVal Text As String) As Integer
        Return CInt(Sql(Db, "SELECT [PostID] FROM [" & Tabell & "] WHERE [Text]=@p0", Text))
    End Function

    Public Sub NewSqlRowBecomesAppointment()
        Data = Ini()
        ' Two databases: the SYNK constant and TOM, which gets no Kopplade rows.
        Inställningar(0, Db, "TOM")
        Planering(Db, "ANNA", "BO", "CARL", "GRUPP", "PROJ")
        Användare(Db, 1, "ANNA", A)
        Användare(Db, 2, "BO", "bo@example.com")
        Användare(Db, 3, "CARL", "carl@example.com")
        ' GRUPP and PROJ are linked tables, so their bookings reach a resource through Resurser
        ' (GRUPP) or through a project (PROJ).
        Sql(Db, "INSERT INTO [Kopplade] ([TabellID]) VALUES ('GRUPP')")
        Sql(Db, "INSERT INTO [Kopplade] ([TabellID]) VALUES ('PROJ')")
        Planering("TOM", "JONAS")
        Användare("TOM", 1, "JONAS", "jonas@example.com")
        ' Project P100 is PostID 10, and the location of appointment a6 names it.
        Sql(Db, "INSERT INTO [tblUppdrag] ([PostID],[UppdragTxt],[Tabell],[ProjektID],[ProjektPL]) VALUES (10, 'P100 Nybygge', 'PROJ', 'P100', 0)")
        ' Row 1 has no EntryID and must become an appointment.
        Bokning(Db, "ANNA", 1, "Ny i SQL", T.AddDays(1).AddHours(9), T.AddDays(1).AddHours(10.5))
        ' Row 2 was changed an hour ago and its appointment a day ago, so SQL is newer. Row 3
        ' below is the reverse.
        Bokning(Db, "ANNA", 2, "Ändrad i SQL", T.AddDays(2).AddHours(8), T.AddDays(2).AddHours(9), HexId(A, "a2"), Now.AddHours(-1))
        Bokning(Db, "ANNA", 3, "Gammal text", T.AddDays(3).AddHours(8), T.AddDays(3).AddHours(9), HexId(A, "a3"), Now.AddDays(-1))
        ' Row 4 points at an appointment id missing from the mailbox, so the row must be
        ' soft-deleted.
        Bokning(Db, "ANNA", 4, "Försvunnen", T.AddDays(5), T.AddDays(5), HexId(A, "borta"), Now.AddDays(-1))
        ' Row 5 is deleted in SQL while appointment a7 still exists, so the appointment must go.
        Bokning(Db, "ANNA", 5, "Raderad i SQL", T.AddDays(6), T.AddDays(6), HexId(A, "a7"), Now.AddHours(-1), Deleted:=True)
        ' A booking in the linked table GRUPP with ANNA among its resources.
        Bokning(Db, "GRUPP", 1, "Gruppmöte", T.AddDays(7).AddHours(10), T.AddDays(7).AddHours(11), Resurser:=";ANNA;")
        ' The first Friday at least eight days ahead, so appointment a5 (Friday to Tuesday
        ' midnight) spans a weekend.
        Fredag = T.AddDays(8)
        Do While Fredag.DayOfWeek <> DayOfWeek.Friday
            Fredag = Fredag.AddDays(1)
        Loop
        Brevlåda(A, SyncUser,
                 Möte("a2", "Gammal text", T.AddDays(2).AddHours(8), T.AddDays(2).AddHours(9), Now.AddDays(-1)),
                 Möte("a3", "Ändrad i Outlook", T.AddDays(3).AddHours(8), T.AddDays(4).AddHours(12), Now.AddHours(-1), Kategori:="Service"),
                 Möte("a5", "Ny i Outlook", Fredag, Fredag.AddDays(4), Now.AddHours(-1), Heldag:=True),
                 Möte("a6", "Projektmöte", T.AddDays(9).AddHours(13), T.AddDays(9).AddHours(15), Now.AddHours(-1), Plats:="P100"),
                 Möte("a7", "Raderad i SQL", T.AddDays(6), T.AddDays(7), Now.AddDays(-1), Heldag:=True))
        ' CARL's mailbox exists but is empty. BO gets none.
        Brevlåda("carl@example.com", SyncUser)
        Brevlåda("jonas@example.com", SyncUser, Möte("j1", "Ny hos Jonas", T.AddDays(2).AddHours(13), T.AddDays(2).AddHours(14), Now.AddHours(-1)))
        Brevlåda(SyncUser, SyncUser)
        ' Runs the whole sync in a child process. LicenceCalendarLimit passes 0 here, and that run
        ' stops after the first calendar.
        KörBarn("synk", 10)

        Dim Ny = Möten("Ny i SQL")
        Lika(1, Ny.Count, "one appointment for the new row")
        ' Startdatum plus Startkl give the appointment's start.
        Lika(Format(T.AddDays(1).AddHours(9), "yyyy-MM-ddTHH:mm:ss"), Ny(0).Element("Start").Value, "its start from Startdatum and Startkl")
        Lika(HexId(A, Ny(0).@Id), Fält(Db, "ANNA", 1, "EntryID"), "its EntryID stored on the row")
    End Sub

    Public Sub NewAppointmentsBecomeSqlRows()
        Dim Post = PostAv("ANNA", "Ny i Outlook")
        Lika(HexId(A, "a5"), Fält(Db, "ANNA", Post, "EntryID"), "the appointment's EntryID")
        Lika(Fredag, Fält(Db, "ANNA", Post, "Startdatum"), "all-day start")
        Lika(16, Fält(Db, "ANNA", Post, "Tid"), "Friday to Monday is two working days of 8 hours")
        ' 16 hours times 60 gives 960 minutes.
        Lika(960, Fält(Db, "ANNA", Post, "Duration"), "Duration in minutes")
        ' The location names project P100, so the row goes to the project's table.
        Dim Proj = PostAv("PROJ", "Projektmöte")
        Lika(";ANNA;", Fält(Db, "PROJ", Proj, "Resurser"), "the resource in the project booking")
        Lika(";ANNA:" & HexId(A, "a6") & ";", Fält(Db, "PROJ", Proj, "EntryID"), "this resource's EntryID pair")
        Lika(10, Fält(Db, "PROJ", Proj, "Uppref"), "the project")
        Lika(120, Fält(Db, "PROJ", Proj, "Duration"), "13:00 to 15:00 on one day")
        Lika("P100 Nybygge", Fält(Db, "PROJ", Proj, "Plats"), "the location")
        Lika("P100 Nybygge", Möten("Projektmöte")(0).Element("Location").Value, "the appointment names the project")
        ' The project's own Startdatum is updated from its booking's date.
        Lika(T.AddDays(9), Sql(Db, "SELECT [Startdatum] FROM [tblUppdrag] WHERE [PostID]=10"), "project start from its bookings")
        ' Nothing, because no row exists: a project booking isn't duplicated in the resource's
        ' table.
        Lika(Nothing, Sql(Db, "SELECT [PostID] FROM [ANNA] WHERE [Text]='Projektmöte'"), "not also in the resource's table")
        Lika(HexId("jonas@example.com", "j1"), Sql("TOM", "SELECT [EntryID] FROM [JONAS] WHERE [Text]='Ny hos Jonas'"), "a database with no linked tables")
    End Sub

    Public Sub NewerSideWinsBothWays()
        Dim a2 = Kalender(A).Single(Function(m) m.@Id = "a2")
        Lika("Ändrad i SQL", a2.Element("Subject").Value, "SQL newer: the appointment takes the row's text")
        ' After pushing the row to the appointment, the row stores the appointment's new
        ' LastModifiedTime, compared to the second.
        Lika(Format(CDate(a2.Element("LastModifiedTime").Value), "yyyy-MM-dd HH:mm:ss"), Format(Fält(Db, "ANNA", 2, "LastModTime"), "yyyy-MM-dd HH:mm:ss"), "the row keeps the appointment's new time")
        Lika("Ändrad i Outlook", Fält(Db, "ANNA", 3, "Text"), "Outlook newer: the row takes the subject")
        ' Times are stored as hhmm: 08:00 is 800 and 12:00 is 1200.
        Lika(800, Fält(Db, "ANNA", 3, "Startkl"), "start time")
        Lika(1200, Fält(Db, "ANNA", 3, "Slutkl"), "end time")
        Lika(T.AddDays(4), Fält(Db, "ANNA", 3, "Slutdatum"), "end date")
        ' 08:00-16:00 is 480 minutes, plus 08:00-12:00 at 240, which gives 720.
        Lika(720, Fält(Db, "ANNA", 3, "Duration"), "two days of working time, 08:00-16:00 and 08:00-12:00")
        ' 720 minutes is 12 hours.
        Lika(12, Fält(Db, "ANNA", 3, "Tid"), "hours")
        Lika(1, Fält(Db, "ANNA", 3, "Filter"), "category Service is filter 1")
    End Sub

    Public Sub DeletesReachTheOtherSide()
        Lika(True, Fält(Db, "ANNA", 4, "Deleted"), "a vanished appointment soft-deletes its row")
        Lika(0, Möten("Raderad i SQL").Count, "a row deleted in SQL removes its appointment")
        Kontroll(Status(Data, "logsynk.txt").Contains("DEL Deleted in EP"), "logged")
    End Sub

    Public Sub LinkedTableBookingForThisResource()
        Dim Grupp = Möten("Gruppmöte")
        Lika(1, Grupp.Count, "the linked booking's appointment")
        Lika(";ANNA:" & HexId(A, Grupp(0).@Id) & ";", Fält(Db, "GRUPP", 1, "EntryID"), "this resource's EntryID pair")
    End Sub

    Public Sub MissingAndEmptyMailboxesAndTheRunLogs()
        Dim Sista = Status(Data, "loglast.txt").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Each loglast line starts with the table name and ends with the Felkod and one more
        ' field.
        Kontroll(Sista(0).StartsWith("ANNA;") And Sista(0).EndsWith(";0;1"), "ANNA synced: " & Sista(0))
        Kontroll(Sista.Any(Function(r) r.StartsWith("BO;") And r.EndsWith(";6;2")), "no mailbox is Felkod 6")
        Kontroll(Sista.Any(Function(r) r.StartsWith("CARL;") And r.EndsWith(";8;3")), "an empty mailbox twice is Felkod 8")
        Kontroll(Sista.Any(Function(r) r.StartsWith("JONAS;") And r.EndsWith(";0;1")), "JONAS synced in the second database")
        Lika("COMPLETED", Sista.Last(), "a whole run ends COMPLETED")
        Dim Logg = Status(Data, "logsynk.txt")
        Kontroll(Logg.Contains("ADD New in EP") And Logg.Contains("MOD Sync SQL -> Outlook") And Logg.Contains("MOD Sync Outlook -> SQL"), "run log")
        Kontroll(Logg.Contains("ERR Error=6") And Logg.Contains("ERR Error=8"), "errors logged")
        ' Four calendars: ANNA, BO, CARL and JONAS.
        Kontroll(Status(Data, "logall.txt").Contains(";4" & vbCrLf), "summary with four calendars")
    End Sub

    Public Sub BrokenRunResumesAfterLastUserAndCompletedStartsOver()
        Sql(Db, "UPDATE [tblEpost] SET [Sync]=0 WHERE [Tabell]='CARL'")
        ' Row 20 is new, so whether ANNA was synced shows in its EntryID.
        Bokning(Db, "ANNA", 20, "Efter avbrott", T.AddDays(10), T.AddDays(10))
        ' A loglast holding only an ANNA line and no COMPLETED looks like a run broken after ANNA,
        ' so the next run starts with the following user.
        File.WriteAllText(Path.Combine(Data, "status", "loglast.txt"), "ANNA;2026-01-01 10:00:00;2026-01-01 10:01:00;0;1" & vbCrLf)
        KörBarn("synk", 10)
        Lika("", Fält(Db, "ANNA", 20, "EntryID") & "", "ANNA was done before the break")
        Kontroll(Status(Data, "loglast.txt").Contains(vbCrLf & "BO;"), "resumed with the next user")
        Kontroll(Status(Data, "logsynk.txt").Contains("continue after the last"), "logged")
        ' The previous run ended COMPLETED, so this one starts from the first user again.
        KörBarn("synk", 10)
        Kontroll(Len(Fält(Db, "ANNA", 20, "EntryID") & "") > 0, "after a completed run all users sync again")
    End Sub

    Public Sub LicenceCalendarLimit()
        Bokning(Db, "ANNA", 21, "Inom gränsen", T.AddDays(11), T.AddDays(11))
        ' A limit of 0: the first calendar still syncs, then Felkod 3 ends the run.
        KörBarn("synk", 0)
        Dim Sista = Status(Data, "loglast.txt")
        Kontroll(Len(Fält(Db, "ANNA", 21, "EntryID") & "") > 0, "the first calendar syncs")
        Kontroll(Not Sista.Contains("BO;") And Not Sista.Contains("COMPLETED"), "Felkod 3 stops before the next: " & Sista)
    End Sub

    Public Sub StartSyncInTheWindowForOneUser()
        Sql("", "UPDATE [tblSetSynk] SET [VisaPrg]=1")
        Bokning(Db, "ANNA", 22, "Från fönstret", T.AddDays(12), T.AddDays(12))
        ' Removes the earlier run's log, so the check below sees only this run and nothing resumes
        ' after a previous user.
        File.Delete(Path.Combine(Data, "status", "loglast.txt"))
        KörBarn("fönster", 10)
        Kontroll(Len(Fält(Db, "ANNA", 22, "EntryID") & "") > 0, "the chosen user's new row became an appointment")
        Kontroll(Not Status(Data, "loglast.txt").Contains("BO;"), "only the chosen user")
    End Sub
End Module

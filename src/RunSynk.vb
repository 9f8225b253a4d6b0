Imports Microsoft.Exchange.WebServices.Data
Imports System.Data.SqlClient

''' <summary>
''' Runs one whole synchronisation pass. StartSynk rotates the log and resets counters, then decides
''' from loglast.txt whether to run every user or resume after the last one. It counts the calendars
''' and hands over to SyncAllCalendars. SyncAllCalendars switches gsSchema per database before each
''' ConnectToDB call, loads lookups and the user list, and calls SyncCalendar per user. SyncCalendar
''' runs five steps and fills one slot of the ten-slot sResult ring shown by ResultatKalender. All
''' of these share module-wide globals such as myConn, gsSynka, AvbrytSynk, Felkod, DubbelFel, cnt
''' and UserNr, so the call order matters.
''' </summary>
Module RunSynk
    ''' <summary>
    ''' Kept at module level so ResultatKalender can show the position of the user being synced as
    ''' "UserNr + 1 (total)".
    ''' </summary>
    Private UserNr As Integer

    Public Sub StartSynk()
        Dim MaxSize As Integer
        Dim LastUser As Boolean
        Dim LastUserSync As String = ""
        Try

            ' logsynk.txt
            If Dir(gsPathData & "\status\logsynk.txt") <> "" Then
                ' The log is rotated once it exceeds 20 * 1024 * 1024 = 20,971,520 bytes; the copy
                ' gets today's date as a _yyyyMMdd suffix and the live file is deleted so logging
                ' starts fresh.
                Dim LogSize As Integer = FileLen(gsPathData & "\status\logsynk.txt")
                MaxSize = 20 * 1024 * 1024
                If LogSize > MaxSize Then
                    FileCopy(gsPathData & "\status\logsynk.txt", gsPathData & "\status\logsynk" & Format(Now, "_yyyyMMdd") & ".txt")
                    Kill(gsPathData & "\status\logsynk.txt")
                End If
            End If

            ' cnt is the slot index into the sResult ring used by SyncCalendar; the ADD/MOD/DEL
            ' counters are per table and are reset again after each table.
            cnt = 0
            cntADD = 0
            cntMOD = 0
            cntDEL = 0

            frmMain.Cursor = Cursors.WaitCursor
            Dim LastPeriod As Integer = Application.ProductVersion.IndexOf(".")
            LastPeriod = Application.ProductVersion.IndexOf(".", LastPeriod + 1)
            LogSynk("RUN", "======================================  Start Syncmaster " & Application.ProductVersion.Substring(0, LastPeriod))
            LogSynk("---", "Path database=" & gsPathDB)

            If Dir(gsPathData & "\status\loglast.txt") <> "" Then
                ' KörningKlar gets the loglast path and LastUserSync, which SyncAllCalendars later
                ' splits on ";" to find the user to resume after. On True the file is deleted and
                ' everyone is synced; on False the file is kept.
                LastUser = KörningKlar(gsPathData & "\status\loglast.txt", LastUserSync)
                If LastUser = True Then
                    Kill(gsPathData & "\status\loglast.txt")
                    LogSynk("---", "Sync all ")
                Else
                    LogSynk("---", "Not sync all, continue after the last")
                End If
            Else
                LastUser = True
                LogSynk("---", "Sync all ")
            End If

            If Settings.VisaPrg = 0 Then
                LogSynk("---", "Run Sync Master not visible")
            Else
                LogSynk("---", "Run Sync Master visible")
            End If

            If Settings.TypAuth = 0 Then
                LogSynk("---", "Login Modern Authentication")
            Else
                LogSynk("---", "Login Basic Authentication")
            End If

            ' In single-user mode the count is fixed at 1; otherwise it is summed across every
            ' configured database, and the database combo is then put back on its first entry.
            If OneUserOnly = True Then
                cntAll = 1
            Else
                cntAll = CalendarToSync()
                frmMain.CboDatabas.SelectedIndex = 0
            End If

            LogSynk("---", "Number of calendars=" & cntAll)
            SyncAllCalendars(LastUser, LastUserSync)
            SynkKlar()

            frmMain.Cursor = Cursors.Default
            AvslutaPrg()

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "StartSynk")
        End Try

    End Sub

    ''' <summary>
    ''' Sums COUNT(*) of rows with Sync=1 over every database in gsDBList, setting gsSchema before
    ''' each ConnectToDB. The Finally returns whatever was summed so far, so if the first database
    ''' gives 5 and the second fails, 5 is returned.
    ''' </summary>
    Private Function CalendarToSync() As Integer
        Dim Antal As Integer
        Dim cntAll As Integer = 0

        Try
            For SyOmg = 0 To gsDBList.Count - 1
                gsSchema = gsDBList(SyOmg)
                ConnectToDB()
                If myConn.State = ConnectionState.Closed Then myConn.Open()
                myCmd = myConn.CreateCommand()
                myCmd.CommandText = "SELECT COUNT(*) FROM [tblEpost] WHERE [Sync]=1"
                Antal = myCmd.ExecuteScalar
                cntAll = cntAll + Antal
                myConn.Close()
            Next
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "CalendarToSync")
        Finally
            CalendarToSync = cntAll
        End Try

    End Function

    ''' <summary>
    ''' AllaSynkade is a by-value copy, so setting it at the resume point affects only the remaining
    ''' databases of this pass.
    ''' </summary>
    Private Sub SyncAllCalendars(AllaSynkade As Boolean, LastUserSync As String)
        Dim Lista() As String
        Dim PostID As Integer
        Dim LastUser As String = ""

        Try
            For SyOmg = 0 To gsDBList.Count - 1
                ' In single-user mode the database comes from the combo box, and both loops exit
                ' after the first user.
                If OneUserOnly = True Then
                    gsSchema = gsDBList(frmMain.CboDatabas.SelectedIndex)
                Else
                    gsSchema = gsDBList(SyOmg)
                End If

                ConnectToDB()
                If myConn.State = ConnectionState.Closed Then myConn.Open()
                gsSynka.Databas = gsSchema

                ' Categories, linked entries and the user list are loaded, and Exchange is
                ' connected, once per database before any user is processed.
                LaddaKategorier()
                LaddaKopplade()
                LoadListUsers()
                ExchangeServerConnection()
                LogSynk("---", "Connected to SQL Server " & myConn.DataSource)
                LogSynk("DB-", "Open database=" & gsSynka.Databas)

                ' In resume mode DoSync starts False in every database until the saved user name
                ' is met; once it is met, AllaSynkade becomes True and later databases sync all
                ' users.
                If AllaSynkade = True Then
                    DoSync = True
                Else
                    LastUser = Split(LastUserSync, ";")(0).ToUpper
                    DoSync = False
                End If

                For UserNr = 0 To ListUsers.Count - 1
                    If Settings.VisaPrg <> 0 Then
                        ' Percentage of users done in this database, for example with 4 users the
                        ' first gives Int(1 / 4 * 100) = 25.
                        Dim Progress As Integer = Int((UserNr + 1) / ListUsers.Count * 100)
                        frmMain.ProgressBar1.Value = Progress
                        frmMain.ProgressBar1.PerformStep()
                    End If

                    If OneUserOnly = True Then
                        ' The users combo is offset by one from ListUsers, so combo entry 1 maps
                        ' to ListUsers(0).
                        Dim UserIndex As Integer = frmMain.CboUsers.SelectedIndex - 1
                        Lista = Split(ListUsers(UserIndex), ";")
                        DoSync = True
                    Else
                        Lista = Split(ListUsers(UserNr), ";")
                    End If

                    ' Entries have the form "Tabell;Exchange;PostID" as built by LoadListUsers;
                    ' both User and TabellID take the Tabell part.
                    gsSynka.User = Lista(0)
                    gsSynka.TabellID = Lista(0)
                    gsSynka.ExchangeID = Lista(1)
                    PostID = Lista(2)

                    gsNamn = gsSynka.TabellID
                    AvbrytSynk = False
                    Felkod = 0

                    If DoSync = True Then
                        Person.Uppref = 0
                        DubbelFel = 0
                        Try
                            ' cntSynkTab counts tables synced without cancelling. Past
                            ' Licens.NoTab, Felkod 3 is set and only the user loop is left, so the
                            ' next database is still opened.
                            If cntSynkTab <= Licens.NoTab Then
                                Försök = 1
                                SyncCalendar(PostID)
                            Else
                                Felkod = 3
                                Exit For
                            End If

                            ' A cancelled first attempt gets exactly one retry, after a 5-second
                            ' pause and with Försök = 2.
                            If AvbrytSynk = True Then
                                AvbrytSynk = False
                                Sleep(5000)
                                Försök = 2
                                SyncCalendar(PostID)
                            End If

                        Catch ex As Exception
                            ' Only this HResult is acted on: a message containing "401" leads to
                            ' RefreshToken and anything else is logged. Other HResults produce no
                            ' log entry, and the loop goes on to the next user.
                            If ex.HResult = -2146233088 Then
                                If ex.Message.IndexOf("401") > -1 Then
                                    RefreshToken()
                                Else
                                    LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                                End If
                            End If
                        End Try
                    Else
                        ' The saved user itself is not synced again; the case-insensitive match
                        ' only switches syncing on from the next user.
                        If gsSynka.User.ToUpper = LastUser Then
                            DoSync = True
                            AllaSynkade = True     ' Nästa user ska synkas på vanligt sätt
                        End If
                    End If
                    If OneUserOnly = True Then Exit For
                Next
                If OneUserOnly = True Then Exit For
            Next

            ' COMPLETED is recorded only when the licence limit was not passed.
            If cntSynkTab <= Licens.NoTab Then LogLast("COMPLETED", Now(), Now(), 0, 0)

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SyncAllCalendars")
        End Try

    End Sub

    ''' <summary>
    ''' Uses three separate connections: look up the table name for the project in tblUppdrag, take
    ''' MIN(Startdatum) and MAX(Slutdatum) over its non-deleted rows with that Uppref, and write
    ''' both dates back to tblUppdrag.
    ''' </summary>
    Public Sub UpdateProjectStatus(Uppref As Integer)
        Dim SqlConn As SqlClient.SqlConnection = Nothing
        Dim myCmd As SqlClient.SqlCommand
        Dim DR As SqlClient.SqlDataReader = Nothing
        Dim MinDatum As Date
        Dim MaxDatum As Date
        Dim Tabell As String = ""

        Try
            ConnectToDBUpp(SqlConn)
            If SqlConn.State = ConnectionState.Closed Then SqlConn.Open()
            myCmd = SqlConn.CreateCommand()
            myCmd.Connection = SqlConn

            myCmd.CommandText = "SELECT [Tabell] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
            DR = myCmd.ExecuteReader()
            While DR.Read()
                ' If no tblUppdrag row matches, Tabell stays empty and the next query fails and is
                ' logged.
                Tabell = DR("Tabell")
            End While
            DR.Close()
            SqlConn.Close()

            ConnectToDBUpp(SqlConn)
            If SqlConn.State = ConnectionState.Closed Then SqlConn.Open()
            myCmd = SqlConn.CreateCommand()
            myCmd.Connection = SqlConn

            myCmd.CommandText = "SELECT MIN([Startdatum]) AS MinDatum, MAX([Slutdatum]) AS MaxDatum FROM [" & Tabell & "] Where [Uppref]=" & Uppref & " AND ([Deleted]=0 OR [Deleted] IS NULL)"
            DR = myCmd.ExecuteReader()
            While DR.Read()
                ' With no matching rows the aggregates come back as DBNull; assigning that to a
                ' Date throws, so the update is skipped and the error is logged.
                MinDatum = DR("MinDatum")
                MaxDatum = DR("MaxDatum")
            End While
            DR.Close()
            SqlConn.Close()

            ConnectToDBUpp(SqlConn)
            If SqlConn.State = ConnectionState.Closed Then SqlConn.Open()
            myCmd = SqlConn.CreateCommand()
            myCmd.Connection = SqlConn

            ' The dates are passed as DateTime parameters; PostID is an Integer joined into the
            ' text.
            myCmd.CommandText = "UPDATE [tblUppdrag]SET [Startdatum]=@MinDate,
                                        [Slutdatum]=@MaxDate WHERE [PostID]=" & Uppref

            With myCmd.Parameters
                .Clear()
                .Add("@MinDate", SqlDbType.DateTime).Value = MinDatum
                .Add("@MaxDate", SqlDbType.DateTime).Value = MaxDatum
            End With
            myCmd.ExecuteNonQuery()

        Catch ex As SqlClient.SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "UpdateProjectStatus")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "UpdateProjectStatus")
        Finally
            ' Runs on success as well, closing the third connection, which is not closed inside
            ' the Try.
            If DR IsNot Nothing Then DR.Close()
            If SqlConn IsNot Nothing Then SqlConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds ListUsers sorted by Tabell. The list is cleared only after the reader opens, so if
    ''' the query fails the previous list stays in place.
    ''' </summary>
    Public Sub LoadListUsers()
        Try
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd = myConn.CreateCommand()
            myCmd.Connection = myConn

            myCmd.CommandText = "SELECT [PostID],[Tabell],[Exchange] FROM [tblEpost] WHERE [Sync]=1 ORDER BY [Tabell]"
            myCmd.Parameters.Clear()
            myReader = myCmd.ExecuteReader()
            ListUsers.Clear()

            While myReader.Read()
                ListUsers.Add(myReader("Tabell") & ";" & myReader("Exchange") & ";" & myReader("PostID"))
            End While
            myReader.Close()
            myConn.Close()

        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "LoadListUsers")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "LoadListUsers")
        End Try
    End Sub

    Private Sub SyncCalendar(PostID As Integer)

        Try
            Dim gResult As String = ""

            TabStart = Now
            cnt = cnt + 1
            ' cnt cycles 1..10 (10 becomes 11 and then 1), so slot 0 of sResult is never written
            ' here.
            If cnt > 10 Then cnt = 1
            sResult(cnt).Start = Format(TabStart, "yyyy-MM-dd HH:mm:ss")
            sResult(cnt).Slut = ""
            sResult(cnt).Tid = ""
            sResult(cnt).Tabell = gsSynka.TabellID

            If Settings.VisaPrg <> 0 Then
                frmMain.lblTabell.Text = gsSynka.TabellID
                frmMain.lblTabell.Refresh()
                frmMain.Refresh()
            End If

            LogSynk("---", "Start sync ---------------------- Table: " & gsSynka.TabellID & "  Nr:" & cntSynkTab + 1)

            ' The first read decides whether anything is done. An empty mailbox is treated as a
            ' cancel and jumps to SetupInfo, so the caller retries it once after 5 seconds.
            ReadAppointment(exch)
            If AvbrytSynk = False Then

                LogSynk("---", "Number of records=" & NoItems)

                If NoItems = 0 Then
                    AvbrytSynk = True
                    GoTo SetupInfo
                End If

                LogSynk("---", "Step 1")
                VisaResultat = False
                SökNyaEP()           ' Step 1
                If Settings.VisaPrg <> 0 Then frmMain.ListEP.Refresh()

                LogSynk("---", "Step 2")
                ' Both sides are read again before each comparison, so step 5 works on data that
                ' already includes the changes from step 3.
                ReadData()             ' Step 2
                ReadAppointment(exch)
                If AvbrytSynk = False Then

                    If Settings.VisaPrg <> 0 Then
                        frmMain.ListEP.Refresh()
                        frmMain.ListMS.Refresh()
                    End If

                    LogSynk("---", "Step 3")
                    JämförEP_Outlook()   ' Step 3
                    If AvbrytSynk = False Then

                        LogSynk("---", "Step 4")
                        ReadData()           ' Step 4
                        ReadAppointment(exch)
                        If AvbrytSynk = False Then

                            If Settings.VisaPrg <> 0 Then
                                frmMain.ListEP.Refresh()
                                frmMain.ListMS.Refresh()
                            End If

                            LogSynk("---", "Step 5")
                            JämförOutlook_EP()   ' Step 5

                        End If
                    End If
                End If
            End If

SetupInfo:
            ' DubbelFel counts cancelled attempts for this user and is reset per user in
            ' SyncAllCalendars; a cancel right after a token renewal is not counted.
            If AvbrytSynk = True Then
                LogSynk("---", "Sync canceled")
                If RenewToken = False Then DubbelFel = DubbelFel + 1 ' Nu tokan förnyad i synkperioden
            Else
                ' Only a completed table counts toward the licence limit checked in
                ' SyncAllCalendars.
                cntSynkTab = cntSynkTab + 1
                LogSynk("---", "Result:   ADD=" & cntADD & "   MOD=" & cntMOD & "   DEL=" & cntDEL)
                RenewToken = False
            End If
            LogSynk("---", "End sync")

            ' Two counted cancels means both attempts failed, for example an empty mailbox twice,
            ' and this becomes Felkod 8 unless a code is already set.
            If DubbelFel = 2 AndAlso Felkod <= 0 Then Felkod = 8

            TabSlut = Now
            ' Str puts a leading space before non-negative numbers, so Felkod 3 gives " 3".
            gStatus = Str(Felkod)                     ' int to string
            If Felkod > 0 Then
                MemStatus = gStatus
                ' Codes 1 to 8 map to the messages in sStatus; codes 6 to 8 also name the Exchange
                ' mailbox.
                If Felkod <= 8 Then
                    Select Case Felkod
                        Case 1 : gResult = sStatus(1)
                        Case 2 : gResult = sStatus(2)
                        Case 3 : gResult = sStatus(3)
                        Case 4 : gResult = sStatus(4)
                        Case 5 : gResult = sStatus(5)
                        Case 6 : gResult = sStatus(6) & Space(1) & gsSynka.ExchangeID
                        Case 7 : gResult = sStatus(7) & Space(1) & gsSynka.ExchangeID
                        Case 8 : gResult = sStatus(8) & Space(1) & gsSynka.ExchangeID
                    End Select
                    LogERR("Error=" & Felkod, gResult, "Main")
                End If
            End If

            ' Written for every attempt, so a retried table produces two entries.
            LogLast(gsSynka.TabellID, TabStart, TabSlut, gStatus, PostID)

            cntADD = 0
            cntMOD = 0
            cntDEL = 0

            If Settings.VisaPrg <> 0 Then
                ResultatKalender()                                    ' Flyttar ner resultatfönstret ett steg
            End If

        Catch ex As Exception
            ' On any error the Exchange service is rebuilt and reconnected so the next user starts
            ' on a new connection.
            LogERR("Error=" & ex.HResult, ex.Message, "SyncCalendar")
            exch = New ExchangeService(ExchangeVersion.Exchange2013_SP1)
            ExchangeServerConnection()
        End Try

    End Sub

    ''' <summary>
    ''' Finishes the current sResult slot and adds it as a row in the visible results list.
    ''' </summary>
    Private Sub ResultatKalender()
        Dim Start, Slut As DateTime
        Dim Timmar As TimeSpan
        Dim strTime As String

        sResult(cnt).Slut = Format(Now, "yyyy-MM-dd HH:mm:ss")


        ' Start and Slut go back from text to DateTime. For example 23:59:50 to 00:00:10 the next
        ' day crosses dates and shows "00.00:00:20", while 10:00:00 to 10:01:30 shows "00:01:30".
        Start = sResult(cnt).Start
        Slut = sResult(cnt).Slut
        Timmar = Slut - Start
        If Format(Start, "yyyy-MM-dd") <> Format(Slut, "yyyy-MM-dd") Then
            strTime = Timmar.ToString("dd\.hh\:mm\:ss")
        Else
            strTime = Timmar.ToString("hh\:mm\:ss")
        End If
        sResult(cnt).Tid = strTime
        sResult(cnt).Status = Felkod

        frmMain.LblCounter.Text = UserNr + 1 & " (" & ListUsers.Count & ")"

        With frmMain.ListView3
            ' The list holds at most ten rows, matching the ten-slot ring; when full it is emptied
            ' instead of scrolling.
            If .Items.Count >= 10 Then
                .Items.Clear()
            End If
            ' Codes 6 and above carry the Exchange ID, as in the log message from SyncCalendar.
            If Felkod < 6 Then
                .Items.Add(New ListViewItem({"", sResult(cnt).Start, sResult(cnt).Slut, sResult(cnt).Tid, sResult(cnt).Tabell, sStatus(sResult(cnt).Status)}))
            Else
                .Items.Add(New ListViewItem({"", sResult(cnt).Start, sResult(cnt).Slut, sResult(cnt).Tid, sResult(cnt).Tabell, sStatus(sResult(cnt).Status) & Space(1) & gsSynka.ExchangeID}))
            End If
            .Refresh()
        End With
    End Sub

    ''' <summary>
    ''' Only in visible mode: VisaResultat is set before the final reread so the lists of the last
    ''' synced user stay on screen, sorted by column 1.
    ''' </summary>
    Private Sub SynkKlar()
        If Settings.VisaPrg <> 0 Then
            VisaResultat = True
            ReadData()
            ReadAppointment(exch)

            With frmMain
                .ListEP.ListViewItemSorter = New ListViewItemComparer(1)
                .ListEP.Sorting = Windows.Forms.SortOrder.None
                .ListEP.Sort()
                .ListEP.Refresh()

                .ListMS.ListViewItemSorter = New ListViewItemComparer(1)
                .ListMS.Sorting = Windows.Forms.SortOrder.None
                .ListMS.Sort()
                .ListMS.Refresh()

                .ProgressBar1.Value = 100
                .ProgressBar1.PerformStep()
                .lblTabell.Text = "Synchronization Completed"
                .lblTabell.Refresh()
            End With

        End If
    End Sub
End Module

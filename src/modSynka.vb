Imports System.Data.SqlClient
Imports Microsoft.Exchange.WebServices.Data

Module modSynka
    ''' <summary>
    ''' Shared by SetColData and SparaNyPost. SetColData fills ColData with the column list and
    ''' ValData with the matching parameter list, and SparaNyPost splices both into its INSERT text.
    ''' SetColData must therefore run before every insert, and the two lists must keep the same
    ''' order and count.
    ''' </summary>
    Private ColData As String, ValData As String

    ''' <summary>
    ''' Walks every ListEP row and looks for ListMS rows with the same entry ID, comparing EP column
    ''' 7 with Outlook column 6. A matched free-time row is deleted in Outlook. A matched row in a
    ''' linked table that no longer lists this resource is detached. Otherwise the side with the
    ''' later modification time wins, unless the stamps are within two seconds or no compared field
    ''' differs. An unmatched row that is not free time is then locked, detached or soft-deleted in
    ''' SQL.
    ''' </summary>
    Public Sub JämförEP_Outlook()
        ' Synka från SyncMaster till Outlook
        Dim RadEP As Integer, RadMS As Integer, CntMS As Integer
        Dim EPÄndrad, MSÄndrad, MSSlutdatum As Date
        Dim EWSid As String
        Dim intskillnad As Integer
        Dim boolPostFunnen As Boolean
        Dim MSEntryID As String, EPEntryID As String
        Dim EPTabell As String = ""
        Dim EPPostID As Integer
        Dim EPLedig As Boolean
        Dim datum As Date
        Dim Iteminfo As String
        Dim intindex1, intstart As Integer

        Try
            ' Both counts are taken once, before the loops; the loops only read the two lists, so
            ' the counts stay valid for the whole pass.
            Dim CntEP As Integer = frmMain.ListEP.Items.Count
            CntMS = frmMain.ListMS.Items.Count

            For RadEP = 0 To CntEP - 1
                ' Obs! Endast det primära entryID kommer att kollas
                EPEntryID = frmMain.ListEP.Items(RadEP).SubItems(7).Text
                ' CBool parses the column text, so it must read True, False or a number; any other
                ' text throws, and the outer catch ends the whole pass with AvbrytSynk set.
                EPLedig = CBool(frmMain.ListEP.Items(RadEP).SubItems(6).Text)     ' om Ledig tid

                ' Kontrollera att posten finns på båda ställen
                Iteminfo = frmMain.ListEP.Items(RadEP).SubItems(19).Text
                ' The table ID is upper-cased and IndexOf is case-sensitive, so the resource list
                ' in column 19 must hold IDs in upper case for this resource to count as present;
                ' -1 here selects the detach branch below.
                intindex1 = Iteminfo.IndexOf(gsSynka.TabellID.ToUpper)
                boolPostFunnen = False

                ' The inner loop does not stop at the first match, so every ListMS row carrying
                ' the same entry ID is handled in turn, and boolPostFunnen stays True once any of
                ' them matched.
                For RadMS = 0 To CntMS - 1
                    MSEntryID = frmMain.ListMS.Items(RadMS).SubItems(6).Text

                    If EPEntryID = MSEntryID Then
                        boolPostFunnen = True

                        If EPLedig Then
                            ' Ledig tid - posten ska raderas i MS
                            EWSid = ProgramEWS.ConvertHexEntryIdToEwsId(exch, MSEntryID, gsSynka.ExchangeID)
                            ' The hex entry ID is turned into an EWS item ID for the mailbox in
                            ' gsSynka.ExchangeID; an empty result skips the delete and writes no
                            ' log line.
                            If Len(EWSid) > 0 Then
                                ProgramEWS.DelAppointment(EWSid, exch)
                                LogSynk("---", "DEL Deleted in Outlook", CInt(frmMain.ListEP.Items(RadEP).SubItems(9).Text), "")
                            End If
                        Else    ' Är det EP eller MS-posten som är senast ändrad?
                            ' EPTabell and EPPostID identify the SQL row for every later read and
                            ' UPDATE on this path.
                            EPTabell = frmMain.ListEP.Items(RadEP).SubItems(10).Text
                            EPPostID = CInt(frmMain.ListEP.Items(RadEP).SubItems(9).Text)

                            ' A linked-table row whose resource list no longer contains this
                            ' resource is detached. Its appointment is removed from Outlook and
                            ' this resource's pair is cut from the stored entry ID, while the
                            ' booking itself stays for the other resources.
                            If intindex1 = -1 And ÄrTabellKopplad(EPTabell) Then
                                ' Ska lösgöras från gruppbokning
                                EWSid = ProgramEWS.ConvertHexEntryIdToEwsId(exch, MSEntryID, gsSynka.ExchangeID)
                                If Len(EWSid) > 0 Then
                                    ProgramEWS.DelAppointment(EWSid, exch)
                                    LogSynk("---", "DEL Deleted in Outlook", EPPostID, "")
                                End If

                                ' Person is refilled for this table and post before the entry ID
                                ' is edited, so SparaPost writes back whatever HämtaPost put into
                                ' Resurser and Aktiv together with the trimmed entry ID.
                                HämtaPost(EPTabell, EPPostID)
                                ' Ta bort resursens entryID ur strängen
                                Person.EntryID = Replace(Person.EntryID, ";" & gsSynka.TabellID.ToUpper & ":" & EPEntryID & ";", ";")
                                ' Pairs have the form ";TABLE:entryid;". With TabellID RES1 and
                                ' EPEntryID ABC, ";RES1:ABC;RES2:XY;" becomes ";RES2:XY;". A lone
                                ' ";RES1:ABC;" collapses to ";", which this line turns into an
                                ' empty string that SparaPost stores as NULL.
                                If Len(Person.EntryID) = 1 Then Person.EntryID = ""
                                SparaPost(EPTabell, EPPostID)

                            Else
                                EPÄndrad = CDate(frmMain.ListEP.Items(RadEP).SubItems(8).Text)  ' senaste ändringstid
                                MSÄndrad = CDate(frmMain.ListMS.Items(RadMS).SubItems(7).Text)  ' senaste ändringstid
                                ' Absolute difference in whole seconds between the EP and Outlook
                                ' modification stamps; 10:00:00 against 10:00:05 gives 5.
                                intskillnad = CInt(Math.Abs(DateDiff("s", EPÄndrad, MSÄndrad)))

                                ' Stamps up to two seconds apart count as the same edit. When they
                                ' differ by more, CompareAllFields still decides: if no compared
                                ' field differs, intskillnad is forced to 0 and the row is left
                                ' alone, so a stamp-only difference starts no write.
                                If intskillnad > 2 Then
                                    If Not CompareAllFields(RadEP, RadMS) Then intskillnad = 0
                                End If

                                If intskillnad > 2 Then
                                    Dim LåsDatum As Boolean = CBool(frmMain.ListEP.Items(RadEP).SubItems(20).Text)
                                    ' SQL wins when its stamp is newer, when column 20 is set, or
                                    ' when Settings.OneWay is on; in every other case Outlook
                                    ' wins. Or does not short-circuit, so all three operands are
                                    ' evaluated.
                                    If EPÄndrad > MSÄndrad Or LåsDatum Or Settings.OneWay Then
                                        ' Synkronisera från SQL till Outlook
                                        InitieraPerson()

                                        ' Person was just reset, and the EP list columns are
                                        ' copied into it; column 10 holds the table name and
                                        ' column 9 the post ID of the same row.
                                        With frmMain.ListEP.Items(RadEP)
                                            Person.Text = .SubItems(5).Text
                                            Person.StartDatum = CDate(.SubItems(1).Text)
                                            Person.SlutDatum = CDate(.SubItems(2).Text)
                                            Person.Startkl = CInt(.SubItems(3).Text)
                                            Person.Slutkl = CInt(.SubItems(4).Text)
                                            Person.LarmKl = CInt(.SubItems(16).Text)
                                            Person.Anteckning = .SubItems(11).Text
                                            Person.Uppref = CInt(.SubItems(12).Text)
                                            Person.Filter = CInt(.SubItems(13).Text)
                                            Person.Ledig = CInt(.SubItems(14).Text)
                                            EPTabell = .SubItems(10).Text   ' Tabellnamnet
                                            EPPostID = CInt(.SubItems(9).Text)   ' postID
                                        End With
                                        ' HämtaPost runs after the list values are set, so
                                        ' anything it assigns to Person replaces the values just
                                        ' copied from the list.
                                        HämtaPost(EPTabell, EPPostID)

                                        ' With Settings.DataToNote, the note sent to Outlook is
                                        ' the text SkrivDataToNote builds instead of the list's
                                        ' note column.
                                        If Settings.DataToNote Then Person.Anteckning = ProgramEWS.SkrivDataToNote()

                                        EWSid = ProgramEWS.ConvertHexEntryIdToEwsId(exch, MSEntryID, gsSynka.ExchangeID)

                                        ' datum is passed to UpdateAppointment and read right
                                        ' after as the time of the Outlook change.
                                        ProgramEWS.UpdateAppointment(EWSid, exch, datum)
                                        LogSynk("---", "MOD Sync SQL -> Outlook", EPPostID, EPTabell)
                                        ' #12:00:00 AM# is the default Date, meaning no time came
                                        ' back, so the current time is used. Formatting and
                                        ' parsing again drops fractions of a second, so
                                        ' 10:15:30.789 is stored as 10:15:30.
                                        If datum = #12:00:00 AM# Then
                                            Person.LastModTime = CDate(Format(Now, "yyyy-MM-dd HH:mm:ss"))
                                        Else
                                            Person.LastModTime = CDate(Format(datum, "yyyy-MM-dd HH:mm:ss"))
                                        End If
                                        ' LastModified records this resource's table ID as the
                                        ' last writer, and SparaLastModTime then saves the stamp
                                        ' for this table and post.
                                        Person.LastModified = gsSynka.TabellID
                                        SparaLastModTime(EPTabell, EPPostID)

                                    Else
                                        ' Synkronisera från Outlook till SQL
                                        InitieraPerson()

                                        ' Outlook to SQL: the dates are cut to their date part
                                        ' through Format, while the clock times come from the same
                                        ' start and end values further down.
                                        With frmMain.ListMS.Items(RadMS)
                                            Person.Text = .SubItems(4).Text
                                            ' startdatum
                                            Dim msdatum As Date = CDate(.SubItems(1).Text)
                                            Person.StartDatum = CDate(Format(msdatum, "yyyy-MM-dd"))
                                            ' Slutdatum
                                            MSSlutdatum = CDate(.SubItems(2).Text)
                                            Person.SlutDatum = CDate(Format(MSSlutdatum, "yyyy-MM-dd"))

                                            ' For an all-day event, Tid counts calendar days
                                            ' inclusive at eight hours each. A start on one day
                                            ' and an end on the next gives DateDiff 1, plus 1 = 2
                                            ' days, so Tid is 16 hours and Duration 960 minutes.
                                            If CBool(.SubItems(3).Text) = True Then
                                                ' heldagshändelse
                                                Person.Tid = DateDiff("d", Person.StartDatum, Person.SlutDatum) + 1
                                                Person.Tid = Person.Tid * 8
                                                Person.Duration = Person.Tid * 60
                                            Else
                                                ' Starttid
                                                Dim klockslag As Date = CDate(frmMain.ListMS.Items(RadMS).SubItems(1).Text)
                                                ' HHmm packs the clock time into an integer: 08:30
                                                ' becomes 830 and 14:05 becomes 1405, the same form
                                                ' as Startkl and Slutkl in SQL.
                                                Person.Startkl = CInt(Format(klockslag, "HHmm"))
                                                klockslag = CDate(frmMain.ListMS.Items(RadMS).SubItems(2).Text)
                                                Person.Slutkl = CInt(Format(klockslag, "HHmm"))
                                                Person.VisaTim = True

                                                ' Duration is the minute count HeladagenKl returns
                                                ' for the full start and end moments.
                                                Person.Duration = HeladagenKl(msdatum, MSSlutdatum)
                                                ' CInt rounds halves to the even number. 90 minutes
                                                ' gives 1.5 and Tid 2, 150 minutes gives 2.5 and Tid
                                                ' 2, and 30 minutes gives 0.5 and Tid 0, which the
                                                ' next line raises to one hour.
                                                Person.Tid = CInt(Person.Duration / 60)

                                                If Person.Tid < 1 Then Person.Tid = 1
                                                Person.VisaTim = True
                                            End If
                                        End With

                                        ' The alarm time and the plan flag come from the EP row,
                                        ' not from Outlook. Only when PlanModify is set does the
                                        ' stored Planned value survive; otherwise Planned follows
                                        ' the new Duration.
                                        Person.LarmKl = CInt(frmMain.ListEP.Items(RadEP).SubItems(16).Text)
                                        Person.PlanModify = CBool(frmMain.ListEP.Items(RadEP).SubItems(18).Text)
                                        If Person.PlanModify Then
                                            Person.Planned = CInt(frmMain.ListEP.Items(RadEP).SubItems(17).Text)
                                        Else
                                            Person.Planned = Person.Duration
                                        End If

                                        ' The Outlook categories in column 10 are lower-cased and
                                        ' stripped of the sync category and of commas, and the
                                        ' remaining text goes to SökFilter. "Sync, Service" with
                                        ' KatSynka "Sync" becomes " service", leading space
                                        ' included.
                                        Iteminfo = frmMain.ListMS.Items(RadMS).SubItems(10).Text
                                        Iteminfo = Iteminfo.ToLower
                                        If Len(Settings.KatSynka) > 0 Then Iteminfo = Replace(Iteminfo, Settings.KatSynka.ToLower, "")
                                        Iteminfo = Replace(Iteminfo, ",", "")
                                        Person.Filter = SökFilter(Iteminfo)

                                        EWSid = ProgramEWS.ConvertHexEntryIdToEwsId(exch, MSEntryID, gsSynka.ExchangeID)

                                        ' The value 3 in Outlook column 11 sets Ledig to -1.
                                        ' SynkaTillSQL assigns Ledig again from the filter
                                        ' category on every path, so this value does not reach its
                                        ' UPDATE.
                                        If CInt(frmMain.ListMS.Items(RadMS).SubItems(11).Text) = 3 Then
                                            Person.Ledig = -1
                                        End If

                                        ' Outlook's own modification time becomes the SQL stamp,
                                        ' so both sides carry the same time after this write.
                                        Person.LastModTime = CDate(frmMain.ListMS.Items(RadMS).SubItems(7).Text)

                                        EPTabell = frmMain.ListEP.Items(RadEP).SubItems(10).Text   ' Tabellnamnet
                                        EPPostID = CInt(frmMain.ListEP.Items(RadEP).SubItems(9).Text)   ' postID

                                        ' SynkaTillSQL logs its own errors and does not rethrow,
                                        ' so the MOD log line below is written even when its
                                        ' UPDATE failed.
                                        SynkaTillSQL(EPTabell, EPPostID, EWSid)
                                        LogSynk("---", "MOD Sync Outlook -> SQL", EPPostID, EPTabell)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next

                ' Posten funns inte i Outlook och är inte ledig tid
                If Not boolPostFunnen And Not EPLedig Then
                    ' SQL-side removals happen only with Settings.DelOutlook on and a non-empty
                    ' ListMS, so an empty calendar list never locks, detaches or deletes anything.
                    If Settings.DelOutlook And frmMain.ListMS.Items.Count > 0 Then  ' Raderas i EP
                        ' This inner Try keeps a failure on one row from ending the pass: the
                        ' error is logged, AvbrytSynk is set and the loop moves on to the next EP
                        ' row.
                        Try
                            EPTabell = frmMain.ListEP.Items(RadEP).SubItems(10).Text
                            EPPostID = CInt(frmMain.ListEP.Items(RadEP).SubItems(9).Text)
                            EPLedig = CBool(frmMain.ListEP.Items(RadEP).SubItems(6).Text)

                            If Not EPLedig Then
                                HämtaPost(EPTabell, EPPostID)

                                ' Locked rows (LåsDatum) stay in SQL. Only the link to the
                                ' vanished appointment goes: this resource's pair in a linked
                                ' table, or the whole entry ID in an unlinked one.
                                If Person.LåsDatum Then
                                    ' SKA EJ raderas i resursen
                                    ' EntryID som ska raderas sätts till blankt
                                    ConnectToDB()
                                    ' The shared connection is opened only if it is closed and is
                                    ' attached to the shared myCmd; both are closed again after
                                    ' the UPDATE.
                                    If myConn.State = ConnectionState.Closed Then myConn.Open()
                                    myCmd.Connection = myConn

                                    If ÄrTabellKopplad(EPTabell) Then
                                        Person.EntryID = Replace(Person.EntryID, ";" & gsSynka.TabellID.ToUpper & ":" & EPEntryID & ";", ";")
                                        If Len(Person.EntryID) = 1 Then Person.EntryID = ""
                                    Else
                                        Person.EntryID = ""
                                    End If

                                    ' An empty string, not NULL, is stored when the entry ID ended
                                    ' up as Nothing.
                                    If Person.EntryID Is Nothing Then Person.EntryID = ""

                                    With myCmd.Parameters
                                        .Clear()
                                        .Add("@EntryID", SqlDbType.Text).Value = Person.EntryID
                                        .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                                        .Add("@Lastmodtime", SqlDbType.DateTime).Value = Now
                                    End With

                                    ' Only the entry ID and the last-modified pair change. The log
                                    ' line and the counter are produced only when exactly one row
                                    ' was updated.
                                    myCmd.CommandText = "UPDATE [" & EPTabell & "]SET [EntryID]=@EntryID, [LastModified]=@LastModified, [LastModTime]=@Lastmodtime WHERE [PostID]=" & EPPostID
                                    If myCmd.ExecuteNonQuery = 1 Then
                                        LogSynk("---", "MOD Locked in EP, reset EntryID", EPPostID, EPTabell)
                                        cntMOD += 1
                                    End If

                                    myCmd.Connection.Close()
                                    myConn.Close()

                                Else
                                    ' Iteminfo still holds this row's resource list from column
                                    ' 19, because the inner loop overwrites it only on a match and
                                    ' this branch runs only when none was found. The resource must
                                    ' appear there as ";ID;" and the row must still carry an entry
                                    ' ID.
                                    If ÄrTabellKopplad(EPTabell) Then
                                        intstart = Iteminfo.IndexOf(";" & gsSynka.TabellID.ToUpper & ";")

                                        If intstart > -1 And Not (Person.EntryID Is Nothing Or Person.EntryID = "") Then
                                            ConnectToDB()
                                            If myConn.State = ConnectionState.Closed Then myConn.Open()
                                            myCmd.Connection = myConn

                                            ' Raderas i det primära tabellnamnet (syskon)
                                            Iteminfo = frmMain.ListEP.Items(RadEP).SubItems(19).Text

                                            ' Removes this resource from the shared booking:
                                            ' ";RES1;RES2;" becomes ";RES2;", and a list of only
                                            ' ";RES1;" becomes ";" and then empty. The booking row
                                            ' stays for the remaining resources.
                                            Iteminfo = Replace(Iteminfo, ";" & gsSynka.TabellID.ToUpper & ";", ";")
                                            If Len(Iteminfo) = 1 Then Iteminfo = ""

                                            Person.EntryID = Replace(Person.EntryID, ";" & gsSynka.TabellID.ToUpper & ":" & EPEntryID & ";", ";")
                                            If Len(Person.EntryID) = 1 Then Person.EntryID = ""
                                            If Person.EntryID Is Nothing Then Person.EntryID = ""

                                            With myCmd.Parameters
                                                .Clear()
                                                .Add("@Resurser", SqlDbType.Text).Value = Iteminfo
                                                .Add("@EntryID", SqlDbType.Text).Value = Person.EntryID
                                                .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                                                .Add("@Lastmodtime", SqlDbType.DateTime).Value = Now
                                            End With

                                            myCmd.CommandText = "UPDATE [" & EPTabell & "]SET [Resurser]=@Resurser, [EntryID]=@EntryID, [LastModified]=@LastModified, [LastModTime]=@Lastmodtime WHERE [PostID]=" & EPPostID
                                            If myCmd.ExecuteNonQuery = 1 Then
                                                LogSynk("---", "DEL Delete resource in EP", EPPostID, EPTabell)
                                                cntDEL += 1
                                            End If

                                            myCmd.Connection.Close()
                                            myConn.Close()
                                        End If

                                    Else
                                        ' A row in an unlinked table is soft-deleted through its
                                        ' Deleted flag rather than removed, and SökNyaEP's queries
                                        ' skip rows with Deleted set.
                                        ConnectToDB()
                                        If myConn.State = ConnectionState.Closed Then myConn.Open()
                                        myCmd.Connection = myConn

                                        With myCmd.Parameters
                                            .Clear()
                                            .Add("@Deleted", SqlDbType.Bit).Value = True
                                            .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                                            .Add("@Lastmodtime", SqlDbType.DateTime).Value = Now
                                        End With

                                        myCmd.CommandText = "UPDATE [" & EPTabell & "]SET [Deleted]=@Deleted, [LastModified]=@LastModified, [LastModTime]=@Lastmodtime WHERE [PostID]=" & EPPostID
                                        If myCmd.ExecuteNonQuery = 1 Then
                                            LogSynk("---", "DEL Deleted in EP", EPPostID, EPTabell)
                                            cntDEL += 1
                                        End If

                                        myCmd.Connection.Close()
                                        myConn.Close()
                                    End If
                                End If
                            End If
                        Catch ex As SqlException
                            ' The row's error is logged with this method's name, and the loop
                            ' continues after AvbrytSynk is set.
                            LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
                            AvbrytSynk = True
                        Catch ex As Exception
                            LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
                            AvbrytSynk = True
                        End Try

                    End If
                End If

            Next

        Catch ex As SqlException
            ' An exception outside the per-row Try ends the whole pass at the current row.
            LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
            AvbrytSynk = True
        Catch ex As Exception
            ' Only exceptions with this HResult reach the token check. A message containing "401"
            ' refreshes the token without a log entry, and other messages are logged. Exceptions
            ' with any other HResult are not logged, and AvbrytSynk is set in every case.
            If ex.HResult = -2146233088 Then ' Token är slut och förnyas
                If ex.Message.IndexOf("401") > -1 Then
                    RefreshToken()
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "JämförEP_Outlook")
                End If
            End If
            AvbrytSynk = True
        End Try
    End Sub

    ''' <summary>
    ''' Brings new Outlook appointments into SQL: every ListMS row whose entry ID matches no ListEP
    ''' row becomes a new record. A row whose location resolves to a project goes into that
    ''' project's table with this resource in Resurser and a ";TABLE:entryid;" pair. The rest go
    ''' into this resource's own table with the bare entry ID. One catch surrounds the loop, so the
    ''' first failure ends the remaining rows.
    ''' </summary>
    Public Sub JämförOutlook_EP()
        'Synka från Outlook till EP
        Dim RadEP As Integer, RadMS As Integer
        Dim EPStartdatum, EPSlutdatum As Date
        Dim Iteminfo As String
        Dim EWSid As String
        Dim post As Integer
        Dim EPTabell As String = ""
        Dim datum As Date
        Dim boolPostFunnen As Boolean
        Dim MSEntryID, EPEntryID As String

        Try
            Dim CntEP As Integer = frmMain.ListEP.Items.Count

            For RadMS = 0 To frmMain.ListMS.Items.Count - 1
                MSEntryID = frmMain.ListMS.Items(RadMS).SubItems(6).Text
                boolPostFunnen = False

                ' The scan stops at the first EP row with the same entry ID; rows that already
                ' exist are handled by JämförEP_Outlook.
                For RadEP = 0 To CntEP - 1
                    EPEntryID = frmMain.ListEP.Items(RadEP).SubItems(7).Text

                    If EPEntryID = MSEntryID Then
                        boolPostFunnen = True
                        Exit For
                    End If
                Next

                If Not boolPostFunnen Then
                    ' Lägg till post i EP
                    InitieraPerson()

                    ' All-day events count working days from start to end at eight hours each. A
                    ' Friday start with a Monday end counts Friday and Monday, giving 16 hours and
                    ' 960 minutes. A Saturday start sets Person.Helg inside BeräknaArbetsdagar, so
                    ' every day counts.
                    If CBool(frmMain.ListMS.Items(RadMS).SubItems(3).Text) = True Then
                        ' heldagshändelse
                        EPStartdatum = CDate(frmMain.ListMS.Items(RadMS).SubItems(1).Text)
                        EPSlutdatum = CDate(frmMain.ListMS.Items(RadMS).SubItems(2).Text)

                        Person.StartDatum = CDate(Format(EPStartdatum, "yyyy-MM-dd"))
                        Person.SlutDatum = CDate(Format(EPSlutdatum, "yyyy-MM-dd"))
                        Person.Startkl = 0
                        Person.Slutkl = 0
                        Person.Tid = BeräknaArbetsdagar(EPStartdatum, EPSlutdatum)
                        Person.Tid = Person.Tid * 8
                        Person.Duration = Person.Tid * 60
                    Else
                        ' Starttid och sluttid
                        EPStartdatum = CDate(frmMain.ListMS.Items(RadMS).SubItems(1).Text)
                        EPSlutdatum = CDate(frmMain.ListMS.Items(RadMS).SubItems(2).Text)

                        Person.StartDatum = CDate(Format(EPStartdatum, "yyyy-MM-dd"))
                        Person.SlutDatum = CDate(Format(EPSlutdatum, "yyyy-MM-dd"))

                        ' "HH:mm" with the colon removed gives the same integer form as Startkl:
                        ' 14:05 becomes 1405, and 00:15 becomes 15.
                        Dim strTid As String = Format(EPStartdatum, "HH:mm")
                        Person.Startkl = CInt(Replace(strTid, ":", ""))
                        strTid = Format(EPSlutdatum, "HH:mm")
                        Person.Slutkl = CInt(Replace(strTid, ":", ""))

                        ' The start and end moments are rebuilt from the date-only values plus
                        ' CnvTimMin of the packed times and parsed again. HeladagenKl turns them
                        ' into minutes, and Tid rounds as in JämförEP_Outlook with a floor of one
                        ' hour.
                        Person.Duration = HeladagenKl(CDate(Person.StartDatum & " " & CnvTimMin(Person.Startkl)), CDate(Person.SlutDatum & " " & CnvTimMin(Person.Slutkl)))
                        Person.Tid = CInt(Person.Duration / 60)

                        If Person.Tid < 1 Then Person.Tid = 1
                        Person.VisaTim = True
                    End If

                    ' A new booking starts with Planned equal to its Duration.
                    Person.Planned = Person.Duration
                    Person.Text = frmMain.ListMS.Items(RadMS).SubItems(4).Text
                    Person.EntryID = frmMain.ListMS.Items(RadMS).SubItems(6).Text
                    Person.Resurser = ""

                    ' Column 12 holds the EWS item ID. The appointment is bound with a property
                    ' set asking only for TextBody, so the note is the plain-text body, trimmed. A
                    ' failed bind throws and ends the loop through the outer catch.
                    Dim rId As String = frmMain.ListMS.Items(RadMS).SubItems(12).Text
                    Dim noteAppointment = Appointment.Bind(exch, New ItemId(rId), New PropertySet(ItemSchema.TextBody))
                    Person.Anteckning = Trim(noteAppointment.TextBody)

                    Iteminfo = frmMain.ListMS.Items(RadMS).SubItems(10).Text
                    Iteminfo = Iteminfo.ToLower

                    If Len(Settings.KatSynka) > 0 Then Iteminfo = Replace(Iteminfo, Settings.KatSynka.ToLower, "")
                    Iteminfo = Replace(Iteminfo, ",", "")
                    Person.Filter = SökFilter(Iteminfo)
                    Person.Created = gsSynka.TabellID
                    Person.CreatedTime = CDate(frmMain.ListMS.Items(RadMS).SubItems(7).Text)

                    ' Column 9, stored as Plats, is first looked up as a project reference by
                    ' HämtaUppdragRef and otherwise by SökProjektnamn. A positive result makes the
                    ' booking a project booking with Uppdrag and Uppref set.
                    Iteminfo = Trim(frmMain.ListMS.Items(RadMS).SubItems(9).Text)

                    Dim ir As Integer
                    If Len(Iteminfo) > 0 Then
                        ' EPTabell, empty at the start, is passed to both lookups and names the
                        ' table the record is inserted into when a reference is found.
                        ir = HämtaUppdragRef(Iteminfo, EPTabell)
                        If ir > 0 Then
                            Person.Uppdrag = True
                            Person.Uppref = ir
                        Else
                            ir = SökProjektnamn(Iteminfo, EPTabell)
                            If ir > 0 Then
                                Person.Uppdrag = True
                                Person.Uppref = ir
                                ' After a match by project name, the Outlook appointment is
                                ' updated; datum, passed to that call, becomes Person.LastModTime
                                ' below.
                                EWSid = ProgramEWS.ConvertHexEntryIdToEwsId(exch, MSEntryID, gsSynka.ExchangeID)
                                ProgramEWS.UpdateAppointment(EWSid, exch, datum)
                            End If
                        End If

                        Person.Plats = Iteminfo
                        Person.LastModTime = datum
                    End If

                    ' Two entry ID formats result. In a project table the ID is stored as the pair
                    ' ";TABLE:entryid;" with Resurser ";TABLE;", the form JämförEP_Outlook and
                    ' SökNyaEP parse. In the resource's own table it is the bare entry ID.
                    ' SparaNyPost returns the new PostID through post for the log line.
                    If Person.Uppref > 0 Then
                        Person.Ledig = 0
                        Person.Tabell = EPTabell
                        Person.Resurser = ";" & gsSynka.TabellID.ToUpper & ";"
                        Person.EntryID = ";" & gsSynka.TabellID.ToUpper & ":" & MSEntryID & ";"
                        SparaNyPost(EPTabell, post)
                        LogSynk("---", "ADD New in EP", post, EPTabell)
                    Else
                        Person.Resurser = ""
                        Person.EntryID = MSEntryID

                        SparaNyPost(gsSynka.TabellID, post)
                        LogSynk("---", "ADD New in EP", post, gsSynka.TabellID)
                    End If

                End If
            Next
        Catch ex As Exception
            ' A message containing "401" with this HResult refreshes the token; every other failure
            ' is logged. Either way the loop ends and AvbrytSynk is set.
            If ex.HResult = -2146233088 Then ' Token är slut och förnyas
                If ex.Message.IndexOf("401") > -1 Then
                    RefreshToken()
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "JämförOutlook_EP")
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "JämförOutlook_EP")
            End If
            AvbrytSynk = True
        End Try
    End Sub

    ''' <summary>
    ''' Counts the days from Date1 to Date2 inclusive, skipping Saturdays and Sundays, unless Date1
    ''' itself falls on a weekend; then Person.Helg is set and every day counts. Saturday to Monday
    ''' gives 3, Monday to Sunday gives 5, and a Date2 before Date1 gives 0. The loop compares full
    ''' Date values, times included.
    ''' </summary>
    Function BeräknaArbetsdagar(Date1 As Date, Date2 As Date) As Integer
        Dim Dagar As Integer = 0, i As Date
        i = Date1

        ' With Monday as the first day, Weekday returns 1 for Monday through 7 for Sunday, so
        ' values above 5 are weekend days. Person.Helg is only ever set here, never cleared, so a
        ' True already on Person also makes every day count.
        If Weekday(i, FirstDayOfWeek.Monday) > 5 Then Person.Helg = True

        Do While i <= Date2
            If Weekday(i, FirstDayOfWeek.Monday) <= 5 Or Person.Helg Then
                Dagar += 1
            End If
            i = DateAdd("d", 1, i)
        Loop
        Return Dagar
    End Function

    ''' <summary>
    ''' Returns True when the EP row and the Outlook row differ in any compared field: text, start
    ''' and end dates, packed times, note, project reference, filter and free-time flag. With
    ''' Settings.DataToNote, Person is loaded with the EP row to build its note.
    ''' JämförEP_Outlook calls it only when the stamps differ by more than two seconds, and it
    ''' treats False as nothing to sync.
    ''' </summary>
    Function CompareAllFields(RadEP As Integer, RadMS As Integer) As Boolean
        Dim EP_PostInfo, MS_PostInfo As PersonType
        Dim MSStartDate, MSEndDate As Date
        Dim Iteminfo As String
        Dim TabellUpp As String = ""
        Dim intret As Integer
        Dim Anteckning As String
        Dim ändrad As Boolean = False

        ' Data i EP
        With frmMain.ListEP.Items(RadEP)
            EP_PostInfo.Text = .SubItems(5).Text
            MSStartDate = CDate(.SubItems(1).Text)
            EP_PostInfo.StartDatum = CDate(Format(MSStartDate, "yyyy-MM-dd"))
            MSEndDate = CDate(.SubItems(2).Text)
            EP_PostInfo.SlutDatum = CDate(Format(MSEndDate, "yyyy-MM-dd"))
            EP_PostInfo.Startkl = CInt(.SubItems(3).Text)
            EP_PostInfo.Slutkl = CInt(.SubItems(4).Text)
            EP_PostInfo.Anteckning = .SubItems(11).Text
            EP_PostInfo.Uppref = CInt(.SubItems(12).Text)
            EP_PostInfo.Filter = CInt(.SubItems(13).Text)
            EP_PostInfo.Ledig = CInt(.SubItems(14).Text)
        End With

        ' Data i Outlook
        With frmMain.ListMS.Items(RadMS)
            MS_PostInfo.Text = .SubItems(4).Text
            MSStartDate = CDate(.SubItems(1).Text)
            MS_PostInfo.StartDatum = CDate(Format(MSStartDate, "yyyy-MM-dd"))
            MSEndDate = CDate(.SubItems(2).Text)
            MS_PostInfo.SlutDatum = CDate(Format(MSEndDate, "yyyy-MM-dd"))
            ' An all-day Outlook event ends at midnight of the following day, so the end is moved
            ' back one day and the times are set to 0. A one-day event then matches an EP row with
            ' equal start and end dates and zero times.
            If CBool(.SubItems(3).Text) Then   ' heldag
                MSEndDate = DateAdd("d", -1, MSEndDate)
                MS_PostInfo.SlutDatum = CDate(Format(MSEndDate, "yyyy-MM-dd"))
                MS_PostInfo.Startkl = 0
                MS_PostInfo.Slutkl = 0
            Else
                Dim datum As Date
                datum = CDate(frmMain.ListMS.Items(RadMS).SubItems(1).Text)
                MS_PostInfo.Startkl = CInt(Format(datum, "HHmm"))
                datum = CDate(frmMain.ListMS.Items(RadMS).SubItems(2).Text)
                MS_PostInfo.Slutkl = CInt(Format(datum, "HHmm"))
            End If

            MS_PostInfo.Anteckning = .SubItems(8).Text

            ' Column 9 goes through the same two lookups as in JämförOutlook_EP, so a text that
            ' resolves to a project is compared by its reference. An empty text compares as
            ' reference 0.
            Iteminfo = Trim(.SubItems(9).Text)
            If Len(Iteminfo) > 0 Then
                Dim intref As Integer = HämtaUppdragRef(Iteminfo, TabellUpp)
                If intref > 0 Then
                    MS_PostInfo.Uppref = intref
                Else
                    intret = SökProjektnamn(Iteminfo, TabellUpp)
                    If intret > 0 Then MS_PostInfo.Uppref = intret
                End If
            Else
                MS_PostInfo.Uppref = 0
            End If

            ' The categories are normalised exactly as in JämförEP_Outlook before SökFilter, so
            ' both paths produce the same filter number for the same text.
            Iteminfo = .SubItems(10).Text
            Iteminfo = Iteminfo.ToLower

            If Len(Settings.KatSynka) > 0 Then Iteminfo = Replace(Iteminfo, Settings.KatSynka.ToLower, "")
            Iteminfo = Replace(Iteminfo, ",", "")
            MS_PostInfo.Filter = SökFilter(Iteminfo)

            ' Outlook status 3 counts as free time (True), and any other value as False.
            If CInt(.SubItems(11).Text) = 3 Then
                MS_PostInfo.Ledig = True
            Else
                MS_PostInfo.Ledig = False
            End If
        End With

        ' The note compared against Outlook's note is the one a SQL -> Outlook write sends: the
        ' row's own note, or with Settings.DataToNote the text SkrivDataToNote builds from the row.
        Anteckning = EP_PostInfo.Anteckning
        If Settings.DataToNote Then
            HämtaPost(frmMain.ListEP.Items(RadEP).SubItems(10).Text, CInt(frmMain.ListEP.Items(RadEP).SubItems(9).Text))
            Anteckning = ProgramEWS.SkrivDataToNote()
        End If

        If EP_PostInfo.Text <> MS_PostInfo.Text Then ändrad = True
        If EP_PostInfo.StartDatum <> MS_PostInfo.StartDatum Then ändrad = True
        If EP_PostInfo.SlutDatum <> MS_PostInfo.SlutDatum Then ändrad = True
        If EP_PostInfo.Startkl <> MS_PostInfo.Startkl Then ändrad = True
        If EP_PostInfo.Slutkl <> MS_PostInfo.Slutkl Then ändrad = True
        If Anteckning <> MS_PostInfo.Anteckning Then ändrad = True
        If EP_PostInfo.Uppref <> MS_PostInfo.Uppref Then ändrad = True
        If EP_PostInfo.Filter <> MS_PostInfo.Filter Then ändrad = True
        If EP_PostInfo.Ledig <> MS_PostInfo.Ledig Then ändrad = True

        Return ändrad
    End Function

    ''' <summary>
    ''' Creates Outlook appointments for SQL bookings in the DateFrom to DateTo window that have
    ''' none yet. The first pass reads this resource's own table for rows with an empty entry ID.
    ''' The second pass reads each table in ListaKopplade for rows that list this resource but carry
    ''' no pair for it. Excluded categories and rows with a preliminary or offer status are skipped.
    ''' ListEP serves as the work list and is cleared at the start, so anything it held before is
    ''' lost.
    ''' </summary>
    Public Sub SökNyaEP()
        Dim TblCommand, TblComm1 As String
        Dim strStart, strSlut As String
        Dim rad, ir As Integer
        Dim mainTable As String
        Dim LastModTime As Date
        Dim datum As Date
        Dim boolSynka As Boolean
        Dim strFilternamn, strUndantag As String
        Dim intpos As Integer

        'Töm listviewen
        frmMain.ListEP.Items.Clear()
        frmMain.ListEP.Refresh()

        Try
            ' Söker i ej kortade resurstabeller
            mainTable = "[" & gsSynka.TabellID & "]"

            ' Period att kontrollera saknade EntryID på
            TblComm1 = "((" & mainTable & ".[Startdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & mainTable & ".[Startdatum] <= '" & Format(DateTo, "yyyy-MM-dd") & "')"
            ' A row qualifies if it starts between DateFrom and DateTo, or starts before DateFrom
            ' and ends on or after it. A booking starting three days before DateFrom and ending
            ' one day after it qualifies by this second clause; one ending the day before DateFrom
            ' does not.
            TblComm1 &= " OR (" & mainTable & ".[Slutdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & mainTable & ".[Startdatum] < '" & Format(DateFrom, "yyyy-MM-dd") & "'))"

            ' [EntryID] LIKE '' matches only the empty string, so rows with a NULL or empty entry
            ' ID are taken, and soft-deleted rows are excluded.
            TblCommand = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[EntryID],[Uppref],[PrelBokad],[Anteckning],[Filter],[Ledig],[LastModTime],[CreatedTime],[Dokref],[Planned],[PlanModify] FROM [" & gsSynka.TabellID & "] WHERE ([EntryID] IS NULL OR [EntryID] LIKE '') AND " & TblComm1 & " AND [Deleted] = 0"

            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()

            myCmd = myConn.CreateCommand
            myCmd.CommandText = TblCommand
            myReader = myCmd.ExecuteReader

            If myReader.HasRows Then
                While myReader.Read
                    ' A row never modified has a NULL LastModTime, which is how SetColData inserts
                    ' new rows, so CreatedTime stands in.
                    If IsDBNull(myReader("LastModTime")) Then
                        LastModTime = CDate(myReader("CreatedTime"))
                    Else
                        LastModTime = CDate(myReader("LastModTime"))
                    End If

                    ' Kategorier som inte ska synkas
                    boolSynka = True
                    Person.Filter = CInt(myReader("Filter"))
                    ' KatExcept is a semicolon-separated list of category names. Both it and the
                    ' filter name are wrapped in semicolons and lower-cased, so only whole names
                    ' match. KatExcept "Alpha;Beta" with filter name "beta" finds ";beta;" inside
                    ' ";alpha;beta;" and skips the row, while a name "bet" would not match.
                    If Len(Settings.KatExcept) > 0 And Person.Filter > 0 Then
                        strFilternamn = ";" & HämtaFilternamn(Person.Filter) & ";"
                        strFilternamn = strFilternamn.ToLower
                        strUndantag = ";" & Settings.KatExcept & ";"
                        strUndantag = strUndantag.ToLower
                        intpos = InStr(1, strUndantag, strFilternamn, CompareMethod.Binary)
                        If intpos > 0 Then boolSynka = False
                    End If

                    If boolSynka Then
                        ' ir is the status that blocks sync. With a project reference,
                        ' ProjektStatusOffert decides, and PrelBokad is the fallback when it
                        ' returns 0; without one, PrelBokad alone decides. Only rows where ir ends
                        ' as 0 are listed.
                        ir = CInt(myReader("Uppref"))   ' Finns det en status kod?
                        If ir > 0 Then
                            ir = ProjektStatusOffert(ir)    ' Är det en offertbokning?
                            If ir = 0 Then ir = CInt(myReader("PrelBokad"))
                        Else
                            ir = CInt(myReader("PrelBokad"))
                        End If

                        ' When either packed time is above 0, the start and end strings carry a
                        ' clock time from CnvTimMin; otherwise they are plain dates.
                        If myReader("Startkl") > 0 Or myReader("Slutkl") > 0 Then
                            ' Tiden har betydelse
                            strStart = Format(myReader("Startdatum"), "yyyy-MM-dd ") & CnvTimMin(CInt(myReader("Startkl")))
                            strSlut = Format(myReader("Slutdatum"), "yyyy-MM-dd ") & CnvTimMin(CInt(myReader("Slutkl")))
                        Else
                            strStart = Format(myReader("Startdatum"), "yyyy-MM-dd")
                            strSlut = Format(myReader("Slutdatum"), "yyyy-MM-dd")
                        End If

                        If ir = 0 Then
                            ' The list columns follow this order: 1 start, 2 end, 3 Startkl, 4
                            ' Slutkl, 5 Text, 6 Deleted, 7 EntryID, 8 last modification, 9 PostID,
                            ' 10 table, 11 note, 12 Uppref, 13 Filter, 14 Ledig, 15 Dokref, 16
                            ' Larmkl, 17 Planned, 18 PlanModify. The loop below reads them by
                            ' these indexes.
                            frmMain.ListEP.Items.Add(New ListViewItem(New String() {"", strStart, strSlut, myReader("Startkl"), myReader("Slutkl"), myReader("Text"), myReader("Deleted"), myReader("EntryID") & "", Format(LastModTime, "yyyy-MM-dd HH:mm:ss"), myReader("PostID"), gsSynka.TabellID & "", myReader("Anteckning") & "", myReader("Uppref"), myReader("Filter"), myReader("Ledig"), myReader("Dokref") & "", myReader("Larmkl"), myReader("Planned"), myReader("PlanModify") & ""}))
                        End If
                    End If
                End While
            End If

            myReader.Close()
            myConn.Close()

            If frmMain.ListEP.Items.Count > 0 Then
                LogSynk("---", "ADD New in resource tables = " & frmMain.ListEP.Items.Count, 0, "")
            End If

            For rad = 0 To frmMain.ListEP.Items.Count - 1
                InitieraPerson()
                With frmMain.ListEP.Items(rad)
                    Person.Text = .SubItems(5).Text
                    Person.StartDatum = CDate(.SubItems(1).Text)
                    Person.SlutDatum = CDate(.SubItems(2).Text)
                    Person.Startkl = CInt(.SubItems(3).Text)
                    Person.Slutkl = CInt(.SubItems(4).Text)
                    ' Tid counts calendar days inclusive at eight hours each, whatever the clock
                    ' times, so a one-day booking gives 8 hours and 480 minutes.
                    Person.Tid = DateDiff("d", Person.StartDatum, Person.SlutDatum) + 1
                    Person.Tid = Person.Tid * 8
                    Person.Duration = Person.Tid * 60
                    Person.LarmKl = CInt(.SubItems(16).Text)
                    Person.PlanModify = CBool(.SubItems(18).Text)
                    If Person.PlanModify Then
                        Person.Planned = CInt(.SubItems(17).Text)
                    Else
                        Person.Planned = Person.Duration
                    End If
                    Person.Anteckning = .SubItems(11).Text
                    Person.Uppref = CInt(.SubItems(12).Text)
                    Person.Filter = CInt(.SubItems(13).Text)
                    Person.Ledig = CInt(.SubItems(14).Text)
                    Person.Dokref = .SubItems(15).Text
                End With

                Dim strTabell As String = frmMain.ListEP.Items(rad).SubItems(10).Text
                Dim postID As Integer = CInt(frmMain.ListEP.Items(rad).SubItems(9).Text)
                HämtaPost(strTabell, postID)

                ' gKeyID and datum are passed to AddAppointment and are then used as the bare
                ' entry ID and the creation time. SparaEntryIDNy is called for the same table and
                ' post once Person holds them.
                ProgramEWS.AddAppointment(exch, gKeyID, datum)
                Person.EntryID = gKeyID
                Person.CreatedTime = datum
                Person.Created = gsSynka.TabellID

                SparaEntryIDNy(strTabell, postID)
            Next

            ' Cleared so the linked-table pass starts with an empty list.
            frmMain.ListEP.Items.Clear()

        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
            AvbrytSynk = True
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
            AvbrytSynk = True
        Finally
            ' The Finally closes the reader and the connection on both paths; on success they were
            ' already closed above.
            myReader.Close()
            myConn.Close()
        End Try

        If ListaKopplade IsNot Nothing AndAlso ListaKopplade.Count > 0 Then
            ' Kontrollera om det finns saknad entryID i kopplade tabeller
            For rad = 0 To ListaKopplade.Count - 1
                mainTable = ListaKopplade(rad)
                mainTable = "[" & mainTable & "]"
                Try
                    ' Period att kontrollera saknade EntryID på
                    TblComm1 = "((" & mainTable & ".[Startdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & mainTable & ".[Startdatum] <= '" & Format(DateTo, "yyyy-MM-dd") & "')"
                    TblComm1 &= " OR (" & mainTable & ".[Slutdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & mainTable & ".[Startdatum] < '" & Format(DateFrom, "yyyy-MM-dd") & "'))"

                    ' A linked row qualifies when its Resurser text contains this resource's
                    ' upper-case table ID and its entry ID has no ";TABLE:" pair for this resource
                    ' or is empty, within the same date window. Both patterns are passed as
                    ' parameters.
                    TblCommand = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[PrelBokad],[EntryID],[Uppref],[Anteckning],[Filter],[Ledig],[LastModTime],[CreatedTime],[Dokref],[Planned],[PlanModify] FROM [" & ListaKopplade(rad) & "] WHERE [Resurser] LIKE @ResursMönster AND ([EntryID] NOT LIKE @EntryIDMönster OR [EntryID] IS NULL OR [EntryID] LIKE '') AND " & TblComm1 & " AND [Deleted] = 0"

                    ConnectToDB()
                    If myConn.State = ConnectionState.Closed Then myConn.Open()

                    ' A new command is created for each table, so the two parameters are always
                    ' added to an empty collection.
                    myCmd = myConn.CreateCommand
                    myCmd.CommandText = TblCommand
                    myCmd.Parameters.Add("@ResursMönster", SqlDbType.VarChar, 255).Value = "%" & gsSynka.TabellID.ToUpper & "%"
                    myCmd.Parameters.Add("@EntryIDMönster", SqlDbType.VarChar, 255).Value = "%;" & gsSynka.TabellID.ToUpper & ":%"
                    myReader = myCmd.ExecuteReader

                    If myReader.HasRows Then
                        While myReader.Read
                            ' Kategorier som inte ska synkas
                            boolSynka = True
                            Person.Filter = CInt(myReader("Filter"))
                            If Len(Settings.KatExcept) > 0 And Person.Filter > 0 Then
                                strFilternamn = ";" & HämtaFilternamn(Person.Filter) & ";"
                                strFilternamn = strFilternamn.ToLower
                                strUndantag = ";" & Settings.KatExcept & ";"
                                strUndantag = strUndantag.ToLower
                                intpos = InStr(1, strUndantag, strFilternamn, CompareMethod.Binary)
                                If intpos > 0 Then boolSynka = False
                            End If

                            If boolSynka Then
                                ' Extracts this resource's entry ID from the pair string. With
                                ' table RES1, ";RES2:X1;RES1:ABC;" finds ";RES1:" at 8, the colon
                                ' after it at 13 and the closing semicolon at 17, giving "ABC".
                                ' Without the pair, strEP becomes empty, and only rows with an
                                ' empty strEP and status 0 are listed.
                                Dim strEP As String = myReader("EntryID") & ""
                                If Len(strEP) > 0 Then
                                    Dim syskon As String = ";" & gsSynka.TabellID.ToUpper & ":"
                                    Dim index1 As Integer = strEP.IndexOf(syskon)
                                    If index1 = -1 Then
                                        strEP = ""
                                    Else
                                        ' Hämta EP entryID
                                        index1 = strEP.IndexOf(":", index1 + 1)
                                        Dim index2 As Integer = strEP.IndexOf(";", index1 + 1)
                                        strEP = strEP.Substring(index1 + 1, index2 - index1 - 1)
                                    End If
                                End If

                                If IsDBNull(myReader("LastModTime")) Then
                                    LastModTime = CDate(myReader("CreatedTime"))
                                Else
                                    LastModTime = CDate(myReader("LastModTime"))
                                End If

                                ir = CInt(myReader("Uppref"))   ' Finns det en status kod?
                                If ir > 0 Then
                                    ir = ProjektStatusOffert(ir)    ' Är det en offertbokning?
                                    If ir = 0 Then ir = CInt(myReader("PrelBokad"))
                                Else
                                    ir = CInt(myReader("PrelBokad"))
                                End If

                                If myReader("Startkl") > 0 Or myReader("Slutkl") > 0 Then
                                    ' Tiden har betydelse
                                    strStart = Format(myReader("Startdatum"), "yyyy-MM-dd ") & CnvTimMin(CInt(myReader("Startkl")))
                                    strSlut = Format(myReader("Slutdatum"), "yyyy-MM-dd ") & CnvTimMin(CInt(myReader("Slutkl")))
                                Else
                                    strStart = Format(myReader("Startdatum"), "yyyy-MM-dd")
                                    strSlut = Format(myReader("Slutdatum"), "yyyy-MM-dd")
                                End If

                                If Len(strEP) = 0 And ir = 0 Then
                                    frmMain.ListEP.Items.Add(New ListViewItem(New String() {"", strStart, strSlut, myReader("Startkl"), myReader("Slutkl"), myReader("Text"), myReader("Deleted"), strEP, Format(LastModTime, "yyyy-MM-dd HH:mm:ss"), myReader("PostID"), ListaKopplade(rad) & "", myReader("Anteckning") & "", myReader("Uppref"), myReader("Filter"), myReader("Ledig"), myReader("Dokref") & "", myReader("Larmkl"), myReader("Planned"), myReader("PlanModify") & ""}))
                                End If
                            End If
                        End While
                    End If

                Catch ex As SqlException
                    LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
                    AvbrytSynk = True
                Catch ex As Exception
                    If ex.HResult <> -2146232060 Then    ' -2146232060: Objektet innehåller inga data - Ingen post finns i listan
                        LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
                        AvbrytSynk = True
                    End If
                Finally
                    myReader.Close()
                    myConn.Close()
                End Try
            Next

            If frmMain.ListEP.Items.Count > 0 Then
                LogSynk("---", "ADD New in linked tables = " & frmMain.ListEP.Items.Count, 0, "")
            End If
            ' Lägg till entryID i Outlook
            For rad = 0 To frmMain.ListEP.Items.Count - 1
                ' Each appointment has its own Try, so one failure is logged and the remaining
                ' rows still get appointments; AvbrytSynk is not set here.
                Try
                    Dim strTabell As String = frmMain.ListEP.Items(rad).SubItems(10).Text
                    Dim postID As Integer = CInt(frmMain.ListEP.Items(rad).SubItems(9).Text)
                    HämtaPost(strTabell, postID)

                    ProgramEWS.AddAppointment(exch, gKeyID, datum)
                    ' SparaEntryIDKopplad merges the new gKeyID into the row's existing entry ID
                    ' string instead of replacing it, so the pairs of other resources stay.
                    Person.EntryID = SparaEntryIDKopplad()
                    Person.CreatedTime = datum
                    Person.Created = gsSynka.TabellID

                    SparaEntryIDNy(strTabell, postID)

                Catch ex As Exception
                    LogERR("Error=" & ex.HResult, ex.Message, "SökNyaEP")
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the Outlook version of a booking, already placed in Person by JämförEP_Outlook, over
    ''' the SQL row. It adds the weekend flag, reads the plain-text note from Exchange, sets Ledig
    ''' and Aktiv again, updates every synced column in one UPDATE and then refreshes the project
    ''' status. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub SynkaTillSQL(TabellID As String, PostID As Integer, EWSid As String)
        ' Skicka till sql 
        Try
            ' Helg becomes 1 when the start or end date falls on a Saturday or Sunday; it is never
            ' cleared here.
            If Weekday(Person.StartDatum, FirstDayOfWeek.Monday) > 5 Or Weekday(Person.SlutDatum, FirstDayOfWeek.Monday) > 5 Then Person.Helg = 1

            ' The appointment is bound by its EWS item ID with only TextBody requested, so the SQL
            ' note is the plain-text body, trimmed.
            Dim noteAppointment = Appointment.Bind(exch, New ItemId(EWSid), New PropertySet(ItemSchema.TextBody))
            Person.Anteckning = Trim(noteAppointment.TextBody)

            '  Sätt ledig?
            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                ' Finns primärt entryID inte är det ledig
                If ÄrTabellKopplad(TabellID) Then
                    ' Ledig is taken from the category and replaces any value the caller set: it
                    ' is 1 only for a category with SetLedig in an unlinked table, and 0 in every
                    ' other case.
                    Person.Ledig = 0    ' Ledig = nej
                Else
                    Person.Ledig = 1    ' Ledig = ja
                End If
            Else
                Person.Ledig = 0
            End If

            ' HämtaAktiv supplies the starting value, and a subject ending in "-klart" or "-
            ' klart", in any letter case, turns it off. "Service-Klart" lower-cases to
            ' "service-klart" and ends in "-klart". Because the length checks are strict, a
            ' subject of exactly "-klart" stays active.
            Person.Aktiv = HämtaAktiv(TabellID, PostID)
            ' Är posten eller anrop markerad som ledig, ej aktiv?
            If Person.Aktiv = True Then
                Dim Iteminfo = Person.Text  ' Kan det finnas nyckelord i ämnesraden? Ex. Avanrop-klart
                Iteminfo = Iteminfo.ToLower
                If Len(Iteminfo) > 6 Then
                    If Iteminfo.Substring(Iteminfo.Length - 6, 6) = "-klart" Then Person.Aktiv = False
                End If
                If Len(Iteminfo) > 7 Then
                    If Iteminfo.Substring(Iteminfo.Length - 7, 7) = "- klart" Then Person.Aktiv = False
                End If
            End If

            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn

            With myCmd.Parameters
                .Clear()
                .Add("@Text", SqlDbType.VarChar, 60).Value = Person.Text
                .Add("@Aktiv", SqlDbType.SmallInt).Value = Person.Aktiv
                .Add("@Startdatum", SqlDbType.DateTime).Value = Person.StartDatum
                .Add("@Slutdatum", SqlDbType.DateTime).Value = Person.SlutDatum
                .Add("@Startkl", SqlDbType.SmallInt).Value = Person.Startkl
                .Add("@Slutkl", SqlDbType.SmallInt).Value = Person.Slutkl
                .Add("@Larmkl", SqlDbType.SmallInt).Value = Person.LarmKl
                .Add("@Helg", SqlDbType.SmallInt).Value = Person.Helg
                .Add("@Tid", SqlDbType.SmallInt).Value = Person.Tid
                .Add("@Duration", SqlDbType.Int).Value = Person.Duration
                .Add("@Planned", SqlDbType.Int).Value = Person.Planned
                .Add("@VisaTim", SqlDbType.Bit).Value = Person.VisaTim
                .Add("@Filter", SqlDbType.SmallInt).Value = Person.Filter
                .Add("@Ledig", SqlDbType.SmallInt).Value = Person.Ledig
                ' An empty note is sent as an empty string, not NULL.
                If Len(Person.Anteckning) > 0 Then
                    .Add("@Anteckning", SqlDbType.Text).Value = Person.Anteckning
                Else
                    .Add("@Anteckning", SqlDbType.Text).Value = ""
                End If

                .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                ' The stamp is the one the caller set, Outlook's modification time, not the
                ' current time.
                .Add("@Lastmodtime", SqlDbType.DateTime).Value = Person.LastModTime
            End With

            myCmd.CommandText = "UPDATE [" & TabellID & "]" & _
                                    "SET [Text]=@Text,[Aktiv]=@Aktiv,[Startdatum]=@Startdatum,[Slutdatum]=@Slutdatum,[Startkl]=@Startkl,[Slutkl]=@Slutkl,[Larmkl]=@Larmkl,[Helg]=@Helg,[Tid]=@Tid,[Duration]=@Duration," & _
                                    "[Planned]=@Planned,[VisaTim]=@VisaTim,[Filter]=@Filter,[Ledig]=@Ledig,[Anteckning]=@Anteckning,[LastModified]=@LastModified,[LastModTime]=@Lastmodtime WHERE [PostID]=" & PostID & ""

            ' cntMOD counts only an UPDATE that hit exactly one row.
            If myCmd.ExecuteNonQuery = 1 Then
                cntMOD += 1
            End If

            myCmd.Connection.Close()
            myConn.Close()

            If Person.Uppref > 0 Then UpdateProjectStatus(Person.Uppref)

        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "SynkaTillSQL")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SynkaTillSQL")
        End Try
    End Sub

    ''' <summary>
    ''' Writes back the link fields of a row after its entry ID or resource list changed: Aktiv,
    ''' Resurser, EntryID, LastModified and LastModTime. A one-row update adds to cntADD, and the
    ''' project status is refreshed for project bookings.
    ''' </summary>
    Public Sub SparaPost(TabellID As String, PostID As Integer)
        ' Spara data till SQL-posten
        Try
            '   Resurs ledig?
            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                '   Finns primärt entryID inte är det ledig
                If ÄrTabellKopplad(TabellID) Then
                    Person.Ledig = 0
                Else
                    Person.Ledig = 1
                End If
            Else
                Person.Ledig = 0
            End If

            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn

            ' Aktiv follows the same rule as in SynkaTillSQL: HämtaAktiv's value, turned off by a
            ' subject ending in "-klart" or "- klart".
            Person.Aktiv = HämtaAktiv(TabellID, PostID)
            ' Är posten eller anrop markerad som ledig, ej aktiv?
            If Person.Aktiv = True Then
                Dim Iteminfo = Person.Text  ' Kan det finnas nyckelord i ämnesraden? Ex. Avanrop-klart
                Iteminfo = Iteminfo.ToLower
                If Len(Iteminfo) > 6 Then
                    If Iteminfo.Substring(Iteminfo.Length - 6, 6) = "-klart" Then Person.Aktiv = False
                End If
                If Len(Iteminfo) > 7 Then
                    If Iteminfo.Substring(Iteminfo.Length - 7, 7) = "- klart" Then Person.Aktiv = False
                End If
            End If

            With myCmd.Parameters
                .Clear()
                .Add("@Aktiv", SqlDbType.SmallInt).Value = Person.Aktiv
                .Add("@Resurser", SqlDbType.Text).Value = Person.Resurser
                ' An empty entry ID is stored as NULL, so the row meets SökNyaEP's "EntryID IS
                ' NULL" test.
                If Len(Person.EntryID) = 0 Then
                    .Add("@EntryID", SqlDbType.Text).Value = DBNull.Value
                Else
                    .Add("@EntryID", SqlDbType.Text).Value = Person.EntryID
                End If
                .Add("@Lastmodified", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
                ' A default LastModTime, meaning none was set, is replaced by the current time.
                If Person.LastModTime = #12:00:00 AM# Then
                    .Add("@Lastmodtime", SqlDbType.DateTime).Value = Now
                Else
                    .Add("@Lastmodtime", SqlDbType.DateTime).Value = Person.LastModTime
                End If
            End With

            myCmd.CommandText = "UPDATE [" & TabellID & "]" & _
                                        "SET [Aktiv]=@Aktiv," & _
                                        "[Resurser]=@Resurser," & _
                                        "[EntryID]=@EntryID," & _
                                        "[LastModified]=@LastModified," & _
                                        "[LastModTime]=@Lastmodtime WHERE [PostID]=" & PostID

            If myCmd.ExecuteNonQuery = 1 Then cntADD += 1

            myCmd.Connection.Close()
            myConn.Close()

            If Person.Uppref > 0 Then UpdateProjectStatus(Person.Uppref)

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaPost")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts Person as a new row in TabellID. The key is the highest existing PostID plus one,
    ''' read on the same connection just before the INSERT. On an empty table ExecuteScalar returns
    ''' Nothing, which CInt turns into 0, so the first row gets 1. The new key goes back through the
    ''' ByRef PostID for the caller's log line.
    ''' </summary>
    Public Sub SparaNyPost(TabellID As String, ByRef PostID As Integer)
        'Skriver ny post till SyncMaster 
        Try
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            myCmd.Connection = myConn
            ' The parameters are cleared so none from an earlier command are sent with the SELECT;
            ' SetColData clears and refills them for the INSERT.
            myCmd.Parameters.Clear()

            ' Hitta aktuellt PostID
            myCmd.CommandText = "SELECT TOP 1 [PostID] FROM [" & TabellID & "] ORDER BY [PostID] DESC"
            PostID = CInt(myCmd.ExecuteScalar())
            PostID += 1

            ' SetColData must run after the key is known, because both @PostID and @Post take it.
            SetColData(TabellID, PostID)

            myCmd.CommandText = "INSERT INTO [" & TabellID & "] (" & ColData & ") VALUES (" & ValData & ")"

            If myCmd.ExecuteNonQuery = 1 Then
                cntADD += 1
            End If

            myConn.Close()

            If Person.Uppref > 0 Then UpdateProjectStatus(Person.Uppref)

        Catch ex As SqlException
            LogERR("Error=" & ex.HResult, ex.Message, "SparaNyPost")
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaNyPost")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the INSERT column list, the matching parameter list and their values from Person. The
    ''' nth column receives the nth parameter, so a column added or moved in one list needs the same
    ''' change in the other and a matching Add.
    ''' </summary>
    Private Sub SetColData(TabellID As String, PostID As Integer)
        ColData = "[PostID],[Startdatum],[Slutdatum],[KvittDatum],[Text],[Tid],[Aktiv],[Startkl],[Slutkl],[Larmkl],[Helg]," & _
            "[Tabell],[Post],[Prioritet],[Repetera],[Deadline],[DateDeadline],[Filter],[Uppdrag],[Uppref],[DebTid],[Resurs]," & _
            "[Resurser],[OrigStartdatum],[OrigSLutdatum],[OrigTid],[Anteckning],[Duration],[Planned],[Created],[CreatedTime]," & _
            "[LastModified],[LastModTime],[Parent],[Summaryref],[Summary],[WBS],[WBSID],[Disposition],[VisaTim],[Kostnad],[Ledig]," & _
            "[Levererad],[Fakturerad],[Checkbox3],[Checkbox4],[VerkligTid],[PlanTid],[PlanModify],[Dokument],[ForegAktivitet],[SerieMS]," & _
            "[Kundref],[Kontaktref],[Export],[LåsDatum],[Löpande],[Dokref],[Intervall],[MånadTyp],[MånadSteg],[MånadDag],[Veckodagar]," & _
            "[SerieTyp],[SerieSlut],[EntryID],[Privat],[TypAvJobb],[Kortare],[Avdelning],[HelaPerioden],[TextHighlight],[Signatur]," & _
            "[Kalender],[BeställtAv],[Deleted],[Plats],[Arbetsorder],[ExtSystem],[Ordernr],[PrelBokad],[PlanStopp],[KlarOkvitt]," & _
            "[ImportDate],[BundleRef],[InternRef],[Milestone],[BeredningKlar],[Planerad]"

        ValData = "@PostID,@Startdatum,@Slutdatum,@Kvittdatum,@Text,@Tid,@Aktiv,@Startkl,@Slutkl,@Larmkl,@Helg,@Tabell,@Post," & _
            "@Prioritet,@Repetera,@Deadline,@Datedeadline,@Filter,@Uppdrag,@Uppref,@Debtid,@Resurs,@Resurser,@Origstartdatum,@Origslutdatum," & _
            "@Origtid,@Anteckning,@Duration,@Planned,@Created,@CreatedTime,@LastModified,@LastModTime,@Parent,@Summaryref,@Summary,@WBS,@WBSID," & _
            "@Disposition,@Visatim,@Kostnad,@Ledig,@Levererad,@Fakturerad,@Checkbox3,@Checkbox4,@Verkligtid,@PlanTid,@PlanModify," & _
            "@Dokument,@Foregaktivitet,@SerieMS,@Kundref,@Kontaktref,@Export,@Låsdatum,@Löpande,@Dokref,@Intervall,@Månadtyp,@Månadsteg," & _
            "@Månaddag,@Veckodagar,@SerieTyp,@SerieSlut,@Entryid,@Privat,@Typavjobb,@Kortare,@Avdelning,@Helaperioden,@Texthighlight," & _
            "@Signatur,@Kalender,@Beställtav,@Deleted,@Plats,@Arbetsorder,@Extsystem,@Ordernr,@Prelbokad,@Planstopp,@Klarokvitt," & _
            "@Importdate,@Bundleref,@Internref,@Milestone,@Beredningklar,@Planerad"

        ' Helg becomes 1 when the start or end date falls on a Saturday or Sunday.
        Dim dayofweek As Integer = Weekday(Person.StartDatum, FirstDayOfWeek.Monday)
        If dayofweek > 5 Then Person.Helg = 1
        dayofweek = Weekday(Person.SlutDatum, FirstDayOfWeek.Monday)
        If dayofweek > 5 Then Person.Helg = 1

        With myCmd.Parameters
            .Clear()
            .Add("@PostID", SqlDbType.Int).Value = PostID
            ' The dates are passed as "yyyy-MM-dd" text to DateTime parameters, so only the date
            ' part is stored. The Orig columns get the same values and Tid.
            .Add("@Startdatum", SqlDbType.DateTime).Value = Format(Person.StartDatum, "yyyy-MM-dd")
            .Add("@Slutdatum", SqlDbType.DateTime).Value = Format(Person.SlutDatum, "yyyy-MM-dd")
            .Add("@KvittDatum", SqlDbType.DateTime).Value = DBNull.Value
            .Add("@Text", SqlDbType.VarChar, 60).Value = Person.Text
            .Add("@Tid", SqlDbType.SmallInt).Value = Person.Tid
            .Add("@Aktiv", SqlDbType.SmallInt).Value = -1
            .Add("@Startkl", SqlDbType.SmallInt).Value = Person.Startkl
            .Add("@Slutkl", SqlDbType.SmallInt).Value = Person.Slutkl
            .Add("@Larmkl", SqlDbType.SmallInt).Value = Person.LarmKl
            .Add("@Helg", SqlDbType.SmallInt).Value = Person.Helg

            ' An empty table ID is stored as an empty string.
            If Len(TabellID) > 0 Then
                .Add("@Tabell", SqlDbType.VarChar, 40).Value = TabellID
            Else
                .Add("@Tabell", SqlDbType.VarChar, 40).Value = ""
            End If

            .Add("@Post", SqlDbType.Int).Value = PostID
            .Add("@Prioritet", SqlDbType.SmallInt).Value = Person.Prioritet
            .Add("@Repetera", SqlDbType.Int).Value = Person.Repetera
            .Add("@Deadline", SqlDbType.SmallInt).Value = Person.Deadline

            ' The default Date stands for no deadline and is stored as NULL; SerieSlut below
            ' follows the same rule.
            If Person.DateDeadline = #12:00:00 AM# Then
                .Add("@Datedeadline", SqlDbType.DateTime).Value = DBNull.Value
            Else
                .Add("@Datedeadline", SqlDbType.DateTime).Value = Person.DateDeadline
            End If

            .Add("@Filter", SqlDbType.SmallInt).Value = Person.Filter
            .Add("@Uppdrag", SqlDbType.SmallInt).Value = Person.Uppdrag
            .Add("@Uppref", SqlDbType.Int).Value = Person.Uppref
            .Add("@DebTid", SqlDbType.Int).Value = Person.DebTid
            .Add("@Resurs", SqlDbType.Int).Value = 0

            If Len(Person.Resurser) > 0 Then
                .Add("@Resurser", SqlDbType.Text).Value = Person.Resurser
            Else
                .Add("@Resurser", SqlDbType.Text).Value = ""
            End If

            .Add("@Origstartdatum", SqlDbType.DateTime).Value = Format(Person.StartDatum, "yyyy-MM-dd")
            .Add("@Origslutdatum", SqlDbType.DateTime).Value = Format(Person.SlutDatum, "yyyy-MM-dd")
            .Add("@Origtid", SqlDbType.SmallInt).Value = Person.Tid

            If Len(Person.Anteckning) > 0 Then
                .Add("@Anteckning", SqlDbType.Text).Value = Person.Anteckning
            Else
                .Add("@Anteckning", SqlDbType.Text).Value = ""
            End If

            .Add("@Duration", SqlDbType.Int).Value = Person.Duration
            .Add("@Planned", SqlDbType.Int).Value = Person.Planned
            .Add("@Created", SqlDbType.VarChar, 30).Value = gsSynka.TabellID
            ' CreatedTime is always the moment of insert, and Created is always this resource's
            ' table ID, whatever Person holds.
            .Add("@CreatedTime", SqlDbType.DateTime).Value = Now

            ' LastModified and LastModTime start as NULL, which is why SökNyaEP falls back to
            ' CreatedTime for rows never modified.
            .Add("@LastModified", SqlDbType.VarChar, 30).Value = DBNull.Value
            .Add("@LastModTime", SqlDbType.DateTime).Value = DBNull.Value
            .Add("@Parent", SqlDbType.Int).Value = Person.Parent
            .Add("@Summaryref", SqlDbType.Int).Value = Person.SummaryRef
            .Add("@Summary", SqlDbType.SmallInt).Value = Person.Summary

            If Len(Person.WBS) > 0 Then
                .Add("@WBS", SqlDbType.VarChar, 17).Value = Person.WBS
            Else
                .Add("@WBS", SqlDbType.VarChar, 17).Value = ""
            End If

            .Add("@WBSID", SqlDbType.SmallInt).Value = Person.WBSID
            .Add("@Disposition", SqlDbType.Int).Value = Person.Disposition
            .Add("@VisaTim", SqlDbType.Bit).Value = Person.VisaTim
            .Add("@Kostnad", SqlDbType.Float).Value = Person.Kostnad
            .Add("@Ledig", SqlDbType.SmallInt).Value = Person.Ledig
            ' Person.Checkbox1 and checkbox2 fill the Levererad and Fakturerad columns.
            .Add("@Levererad", SqlDbType.SmallInt).Value = Person.Checkbox1
            .Add("@Fakturerad", SqlDbType.SmallInt).Value = Person.checkbox2
            .Add("@Checkbox3", SqlDbType.SmallInt).Value = Person.Checkbox3
            .Add("@Checkbox4", SqlDbType.SmallInt).Value = Person.Checkbox4
            .Add("@VerkligTid", SqlDbType.Float).Value = 0
            .Add("@PlanTid", SqlDbType.Int).Value = DBNull.Value
            .Add("@PlanModify", SqlDbType.Bit).Value = Person.PlanModify
            .Add("@Dokument", SqlDbType.VarChar, 255).Value = DBNull.Value
            .Add("@ForegAktivitet", SqlDbType.VarChar, 255).Value = DBNull.Value
            .Add("@SerieMS", SqlDbType.Bit).Value = False
            .Add("@Kundref", SqlDbType.Int).Value = 0
            .Add("@Kontaktref", SqlDbType.Int).Value = 0
            .Add("@Export", SqlDbType.SmallInt).Value = 0
            .Add("@LåsDatum", SqlDbType.Bit).Value = Person.LåsDatum
            .Add("@Löpande", SqlDbType.Bit).Value = False
            .Add("@Dokref", SqlDbType.Text).Value = DBNull.Value
            .Add("@Intervall", SqlDbType.SmallInt).Value = Person.Intervall
            .Add("@Månadtyp", SqlDbType.Bit).Value = Person.MånadTyp
            .Add("@Månadsteg", SqlDbType.SmallInt).Value = Person.MånadSteg
            .Add("@Månaddag", SqlDbType.SmallInt).Value = Person.MånadDag
            .Add("@Veckodagar", SqlDbType.SmallInt).Value = Person.Veckodagar
            .Add("@Serietyp", SqlDbType.SmallInt).Value = Person.SerieTyp    ' Serietyp

            If Person.SerieSlut = #12:00:00 AM# Then
                .Add("@Serieslut", SqlDbType.DateTime).Value = DBNull.Value
            Else
                .Add("@Serieslut", SqlDbType.DateTime).Value = Person.SerieSlut
            End If

            ' The entry ID is stored as given: bare in the resource's own table, or a
            ' ";TABLE:entryid;" pair when JämförOutlook_EP inserts into a project table.
            .Add("@Entryid", SqlDbType.Text).Value = Person.EntryID
            .Add("@Privat", SqlDbType.SmallInt).Value = 0
            .Add("@Typavjobb", SqlDbType.SmallInt).Value = 0
            .Add("@Kortare", SqlDbType.SmallInt).Value = 0
            .Add("@Avdelning", SqlDbType.VarChar, 20).Value = DBNull.Value
            .Add("@Helaperioden", SqlDbType.Bit).Value = DBNull.Value
            .Add("@Texthighlight", SqlDbType.Int).Value = DBNull.Value
            .Add("@Kalender", SqlDbType.SmallInt).Value = DBNull.Value
            .Add("@Signatur", SqlDbType.VarChar, 8).Value = DBNull.Value
            .Add("@Beställtav", SqlDbType.VarChar, 60).Value = DBNull.Value
            .Add("@Deleted", SqlDbType.Bit).Value = False
            If Len(Person.Plats) > 0 Then
                .Add("@Plats", SqlDbType.VarChar, 60).Value = Person.Plats
            Else
                .Add("@Plats", SqlDbType.VarChar, 60).Value = DBNull.Value
            End If
            .Add("@Arbetsorder", SqlDbType.VarChar, 15).Value = DBNull.Value
            .Add("@Extsystem", SqlDbType.VarChar, 3).Value = DBNull.Value
            .Add("@Ordernr", SqlDbType.VarChar, 20).Value = DBNull.Value
            .Add("@Prelbokad", SqlDbType.SmallInt).Value = 0
            .Add("@Planstopp", SqlDbType.SmallInt).Value = 0
            .Add("@Klarokvitt", SqlDbType.SmallInt).Value = 0
            .Add("@Importdate", SqlDbType.DateTime).Value = DBNull.Value
            .Add("@Bundleref", SqlDbType.Int).Value = 0
            .Add("@Internref", SqlDbType.Int).Value = 0
            .Add("@Milestone", SqlDbType.Int).Value = DBNull.Value
            .Add("@Beredningklar", SqlDbType.SmallInt).Value = 0
            .Add("@Planerad", SqlDbType.SmallInt).Value = 0
        End With
    End Sub

    ''' <summary>
    ''' Returns 1 when the filter row numbered Index has SetLedig set, otherwise 0. With several
    ''' rows the last one read wins; with none, or after an IOException, the result is 0. Other
    ''' exceptions pass to the caller.
    ''' </summary>
    Public Function HämtaFrånvaroKat(Index As Integer) As Integer
        Dim blnLedig As Boolean
        Dim retur As Integer = 0

        Try
            ConnectToDB()
            If myConn.State = ConnectionState.Closed Then myConn.Open()
            ' Replaces the shared myCmd with a new command. SynkaTillSQL and SparaPost call this
            ' before they attach myCmd to the connection and clear its parameters, so their UPDATE
            ' runs on this new command.
            myCmd = myConn.CreateCommand()

            myCmd.CommandText = "SELECT [SetLedig] FROM [tblFilter] WHERE [FilterNr]= " & Index

            myReader = myCmd.ExecuteReader()

            While myReader.Read
                blnLedig = myReader.GetBoolean(0)
            End While

            myReader.Close()
            myConn.Close()

        Catch ex As IO.IOException
        End Try

        If blnLedig Then
            retur = 1
        Else
            retur = 0
        End If

        Return retur
    End Function

    ''' <summary>
    ''' Builds the entry ID string for a linked-table row after a new appointment with key gKeyID
    ''' was created. A leading bare ID before the first semicolon is dropped, every existing pair
    ''' for gsSynka.User is removed, and ";USER:gKeyID;" is appended. If that exact pair is already
    ''' present, the trimmed string is returned unchanged. On an error the result is the new pair
    ''' alone.
    ''' </summary>
    Public Function SparaEntryIDKopplad() As String
        Dim NyttEntryID As String
        Dim j, ind, ind2 As Integer
        Dim strEntryID As String = Person.EntryID
        Dim strIndex As String

        Try
            If Len(strEntryID) > 0 Then
                ' A string that does not start with ";" begins with a bare ID, and everything
                ' before the first semicolon is cut: "ABC;RES2:X;" becomes ";RES2:X;", and "ABC"
                ' with no semicolon becomes empty.
                If Not strEntryID.Substring(0, 1) = ";" Then
                    ind = strEntryID.IndexOf(";")
                    If ind > -1 Then
                        NyttEntryID = strEntryID.Substring(ind, strEntryID.Length - ind)
                    Else
                        NyttEntryID = ""
                    End If
                Else
                    NyttEntryID = strEntryID
                End If

                ' The exact-pair check runs on the original string, but what is returned is the
                ' trimmed NyttEntryID.
                strIndex = ";" & gsSynka.User.ToUpper & ":" & gKeyID & ";"
                ind = strEntryID.IndexOf(strIndex)
                If ind > -1 Then Return NyttEntryID ' Finns redan rätt EntryID

                ' Ta bort alla EntryID inkl denna tabell
                strIndex = ";" & gsSynka.User.ToUpper & ":"
                ind = NyttEntryID.IndexOf(strIndex)

                ' Each pass removes one pair. With user U1, ";U1:OLD;RES2:X;" finds ";U1:" at 0
                ' and the closing semicolon at 7; keeping the leading ";" plus "RES2:X;" gives
                ' ";RES2:X;". A pair with no closing semicolon loses everything to the end of the
                ' string, and the two checks keep the string framed by semicolons.
                While Not ind = -1
                    If ind > -1 Then
                        ind2 = ind + 1
                        j = NyttEntryID.IndexOf(";", ind2)
                        If j = -1 Then j = NyttEntryID.Length - 1
                        NyttEntryID = NyttEntryID.Substring(0, ind + 1) & NyttEntryID.Substring(j + 1)
                        If NyttEntryID.Substring(0, 1) <> ";" Then NyttEntryID = ";" & NyttEntryID
                        If NyttEntryID.Substring(NyttEntryID.Length - 1, 1) <> ";" Then NyttEntryID = NyttEntryID & ";"
                    End If
                    ind = NyttEntryID.IndexOf(strIndex)
                End While

                ' Infoga en primär entryID
                If strEntryID.Substring(strEntryID.Length - 1, 1) = ";" Then
                    ' The separator depends on how the original string ended: ";RES2:X;" becomes
                    ' ";RES2:X;U1:NEW;". When trimming left nothing, as for a bare "ABC", the
                    ' result is ";U1:NEW;".
                    NyttEntryID = NyttEntryID & gsSynka.User.ToUpper & ":" & gKeyID & ";"
                Else
                    NyttEntryID = NyttEntryID & ";" & gsSynka.User.ToUpper & ":" & gKeyID & ";"
                End If
            Else
                ' Infoga primärt entryID
                NyttEntryID = ";" & gsSynka.User.ToUpper & ":" & gKeyID & ";"
            End If

            Return NyttEntryID

        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SparaEntryIDKopplad")
            ' After an error, any pairs for other resources are lost, and only the new pair is
            ' returned.
            NyttEntryID = ";" & UCase(gsSynka.User) & ":" & gKeyID & ";"
            Return NyttEntryID
        End Try

    End Function

End Module

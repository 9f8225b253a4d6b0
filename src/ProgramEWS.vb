Imports System.Collections.Generic
Imports Microsoft.Exchange.WebServices.Data
''' <summary>
''' Every routine works on shared state instead of parameters: Person holds the one activity being
''' written, Settings holds the options, gsSynka.ExchangeID names the mailbox, and the counters,
''' NoItems, Felkod and AvbrytSynk report back to the caller. Exchange errors are logged, not
''' rethrown. When a message contains 401, RefreshToken is called instead of logging, and the failed
''' call is not repeated here.
''' </summary>
Module ProgramEWS
    ''' <summary>
    ''' Fills frmMain.ListMS with one row per upcoming calendar entry that passes the filters. Rows
    ''' are collected in olViews and added in one AddRange, so the ListView is redrawn once instead
    ''' of once per row.
    ''' </summary>
    Public Sub ReadAppointment(exch As ExchangeService)
        Dim lvItem As New ListViewItem
        Dim olViews As New List(Of ListViewItem)
        Dim olAppointment As Appointment
        Dim EntryId As String
        Dim dt2 As Date
        Dim Place As String
        Dim Subjekt As String
        Dim StartDatum As String
        Dim SlutDatum As String
        Dim i As Integer

        Try
            ' The list is cleared before reading. If the read fails, the form is left showing an
            ' empty list instead of the previous result.
            frmMain.ListMS.Items.Clear()
            frmMain.ListMS.Refresh()
            frmMain.ListMS.BeginUpdate()
            Dim calFolder As CalendarFolder
            'Select Appointments from the mailbox...
            Dim dtStart As Date = CDate(Format(Now, "yyyy-MM-dd"))
            dtStart = DateAdd("m", -1, dtStart)
            Dim dtSlut As Date = DateAdd("m", Settings.SyncDuration + 1, dtStart)
            ' Binds the calendar of the mailbox in gsSynka.ExchangeID. The empty PropertySet loads
            ' no folder properties, because the folder is only needed as a search target.
            calFolder = CalendarFolder.Bind(exch, New FolderId(WellKnownFolderName.Calendar, gsSynka.ExchangeID), New PropertySet())   'Calendar 

            ' A CalendarView returns each occurrence of a recurring series as its own item. It
            ' returns at most 999 entries, and anything past that in the window is never read.
            Dim cview As New CalendarView(dtStart, dtSlut, 999)
            cview.PropertySet = New PropertySet(ItemSchema.Id, ItemSchema.Subject, AppointmentSchema.Start, AppointmentSchema.End, AppointmentSchema.IsAllDayEvent, AppointmentSchema.Location, AppointmentSchema.IsRecurring, ItemSchema.Categories, AppointmentSchema.LegacyFreeBusyStatus, ItemSchema.Sensitivity, ItemSchema.LastModifiedTime)
            cview.Traversal = ItemTraversal.Shallow

            Dim fiResults As FindItemsResults(Of Appointment) = calFolder.FindAppointments(cview)

            ' NoItems counts every entry found, including those skipped below. The label set at
            ' the end shows only the rows actually listed.
            NoItems = fiResults.Items.Count
            ' A second batch request adds TextBody, which the find call's property set leaves out.
            ' Column 8 reads the body from this load. An empty window has nothing to load.
            If NoItems > 0 Then exch.LoadPropertiesForItems(fiResults.Items, New PropertySet(ItemSchema.Id, ItemSchema.Subject, AppointmentSchema.Start, AppointmentSchema.End, AppointmentSchema.IsAllDayEvent, AppointmentSchema.Location, AppointmentSchema.IsRecurring, ItemSchema.Categories, AppointmentSchema.LegacyFreeBusyStatus, ItemSchema.Sensitivity, ItemSchema.LastModifiedTime, ItemSchema.TextBody))
            For i = 0 To NoItems - 1
                Try

                    olAppointment = fiResults.Items(i)
                    ' Private entries are never listed. Every Continue For drops the entry without
                    ' adding a row.
                    If olAppointment.Sensitivity = Sensitivity.Private Then
                        Continue For
                    Else
                        ' When KatSynka is set, only entries whose category text contains it,
                        ' ignoring case, are kept. AddAppointment and UpdateAppointment add
                        ' KatSynka to every entry they write, so those entries pass this test.
                        If Len(Settings.KatSynka) > 0 Then
                            If olAppointment.Categories.ToString.ToLower.IndexOf(Settings.KatSynka.ToLower) = -1 Then
                                Continue For
                            End If
                        Else
                            ' Without KatSynka, an entry is dropped only when its whole category
                            ' text equals "helgdagar" or "holiday". An entry that has one of these
                            ' next to another category is kept.
                            If olAppointment.Categories.ToString.ToLower = "helgdagar" Or
                               olAppointment.Categories.ToString.ToLower = "holiday" Then
                                Continue For
                            End If
                        End If
                    End If

                    ' A missing Location becomes an empty string so that the comparison below and
                    ' column 9 never see Nothing. The value is lowercased before it is compared.
                    If olAppointment.Location Is Nothing Then
                        Place = ""
                    Else
                        Place = olAppointment.Location.ToLower
                    End If

                    If Place = "sverige" Or Place = "sweden" Then
                        Continue For
                    End If

                    ' Recurring occurrences are dropped, so only single entries are synced.
                    If olAppointment.IsRecurring = True Then
                        Continue For
                    End If

                    ' Makes one ConvertIds round trip per listed entry. A failed conversion leaves
                    ' an empty string in column 6.
                    EntryId = ConvertEwsIDToHexEntryID(olAppointment.Id.UniqueId)

                    If olAppointment.Subject Is Nothing Then
                        Subjekt = "Text saknas i Outlook.."
                    Else
                        Subjekt = olAppointment.Subject
                    End If

                    ' A subject longer than 60 characters is cut to its first 60. Example: a
                    ' 75-character subject keeps characters 0 to 59.
                    If Len(Subjekt) > 60 Then
                        Subjekt = Subjekt.Substring(0, 60)
                    End If

                    ' An all-day entry ends at midnight after its last day, so one day is
                    ' subtracted to get the inclusive last day. Example: an entry for the 10th has
                    ' End on the 11th at 00:00, which gives SlutDatum on the 10th. Entries whose
                    ' last day falls before DateFrom are dropped.
                    If olAppointment.IsAllDayEvent = True Then
                        StartDatum = Format(olAppointment.Start, "yyyy-MM-dd")
                        dt2 = olAppointment.End
                        dt2 = DateAdd("d", -1, dt2)
                        SlutDatum = Format(dt2, "yyyy-MM-dd")
                        If dt2 < DateFrom Then
                            Continue For
                        End If
                    Else
                        StartDatum = Format(olAppointment.Start, "yyyy-MM-dd HH:mm:ss")
                        SlutDatum = Format(olAppointment.End, "yyyy-MM-dd HH:mm:ss")
                    End If
                    ' The item's own text stays empty, so the added subitems take indexes 1 to 12
                    ' as the trailing comments number them. Column 6 holds the hex entry id.
                    ' Column 12 keeps the EWS id, the form that DelAppointment and
                    ' UpdateAppointment accept.
                    lvItem = New ListViewItem
                    lvItem.SubItems.Add(StartDatum)                          '1   Add Startdatum
                    lvItem.SubItems.Add(SlutDatum)                           '2   Add Slutdatum
                    lvItem.SubItems.Add(olAppointment.IsAllDayEvent)         '3   Helgdagsaktivitet
                    lvItem.SubItems.Add(Subjekt)                             '4   Add Subject
                    lvItem.SubItems.Add("")                                  '5   Add Filter -kategori
                    lvItem.SubItems.Add(EntryId)                             '6   Aktivitetsnr
                    lvItem.SubItems.Add(Format(olAppointment.LastModifiedTime, "yyyy-MM-dd HH:mm:ss"))  '7   Lastmoddatum
                    lvItem.SubItems.Add(Trim(CStr(olAppointment.TextBody))) '8   Anteckningar
                    lvItem.SubItems.Add(Place)                               '9   Km-Ersätts
                    lvItem.SubItems.Add(olAppointment.Categories.ToString)   '10  Categories
                    lvItem.SubItems.Add(CStr(olAppointment.LegacyFreeBusyStatus)) '11 Busystatus
                    lvItem.SubItems.Add(olAppointment.Id.UniqueId)           '12 Exchange ID
                    olViews.Add(lvItem)
                Catch ex As ServiceResponseException
                    If ex.ErrorCode = 304 Then
                        LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                        Felkod = 6
                    Else
                        If ex.Message.IndexOf("Item not found") > -1 Then
                            LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                        Else
                            LogERR("Error " & ex.HResult, ex.Message, "ReadAppointment")

                        End If
                    End If

                Catch ex As Exception
                    ' Any other error goes on to set AvbrytSynk, but the loop still finishes. The
                    ' exception is "Item not found", which only logs and moves to the next entry.
                    ' After a 401 message the token is refreshed instead of logged, and AvbrytSynk
                    ' is still set.
                    If ex.HResult = &H80131500 Then
                        If ex.Message.IndexOf("401") > -1 Then
                            Call RefreshToken()
                        Else
                            If ex.Message.IndexOf("Item not found") > -1 Then
                                LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                                Continue For
                            Else
                                LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                            End If
                        End If
                    Else
                        LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                    End If
                    AvbrytSynk = True
                End Try
            Next
            ' This is reached even when AvbrytSynk was set inside the loop, so the rows read
            ' before and after a failing entry are still shown.
            frmMain.ListMS.Items.AddRange(olViews.ToArray)
            frmMain.ListMS.EndUpdate()
            frmMain.LblCntExchange.Text = CStr(frmMain.ListMS.Items.Count)
            frmMain.LblCntExchange.Refresh()
            olAppointment = Nothing
            lvItem = Nothing
            olViews = Nothing
        Catch ex As ServiceResponseException
            frmMain.ListMS.EndUpdate()
            If ex.ErrorCode = 304 Then
                LogERR("Error " & ex.HResult, ex.Message, "ReadAppointment")
                Felkod = 6
            Else
                If ex.Message.IndexOf("Item not found") > -1 Then
                    LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")

                End If
            End If
        Catch ex As Exception
            frmMain.ListMS.EndUpdate()
            ' Uses the same classification as the inner handler. A 401 message triggers
            ' RefreshToken without logging, and every branch ends with AvbrytSynk set.
            If ex.HResult = &H80131500 Then
                If ex.Message.IndexOf("401") > -1 Then
                    Call RefreshToken()
                Else
                    If ex.Message.IndexOf("Item not found") > -1 Then
                        LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                    Else
                        LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
                    End If
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
            End If
            AvbrytSynk = True
        End Try
    End Sub

    ''' <summary>
    ''' A variant of ReadAppointment that filters on the server with FindItems, sorts by start, and
    ''' reads body text in the same request. It does not use the holiday-category and DateFrom
    ''' checks of ReadAppointment.
    ''' </summary>
    Public Sub ReadAppointmentFast(exch As ExchangeService)
        Dim lvItem As New ListViewItem
        Dim olViews As New List(Of ListViewItem)
        Dim EntryId As String
        Dim dt2 As Date
        Dim Place As String
        Dim Subjekt As String
        Dim StartDatum As String
        Dim SlutDatum As String

        Try
            frmMain.ListMS.Items.Clear()
            frmMain.ListMS.Refresh()
            frmMain.ListMS.BeginUpdate()
            Dim calFolder As CalendarFolder
            'Select Appointments from the mailbox...
            Dim dtStart As Date = Now
            dtStart = DateAdd("m", -1, dtStart)
            dtStart = DateAdd("d", -1, dtStart)
            dtStart = CDate(Format(dtStart, "yyyy-MM-dd"))
            Dim dtSlut As Date = DateAdd("m", Settings.SyncDuration + 1, dtStart)
            dtSlut = DateAdd("d", +1, dtSlut)
            calFolder = CalendarFolder.Bind(exch, New FolderId(WellKnownFolderName.Calendar, gsSynka.ExchangeID), New PropertySet())   'Calendar 

            Dim view As New ItemView(999)
            ' Start >= dtStart and End <= dtSlut together keep only entries that lie wholly inside
            ' the window. An entry that overlaps either edge is not returned.
            Dim fValue As New SearchFilter.IsGreaterThanOrEqualTo(AppointmentSchema.Start, dtStart)
            Dim fValue2 As New SearchFilter.IsLessThanOrEqualTo(AppointmentSchema.[End], dtSlut)
            Dim filter As SearchFilter.SearchFilterCollection
            If Len(Settings.KatSynka) > 0 Then
                ' The category condition is added only when KatSynka is set, and it searches for
                ' the lowercased text. All conditions are combined with And.
                Dim fValue3 As New SearchFilter.ContainsSubstring(ItemSchema.Categories, Settings.KatSynka.ToLower)
                filter = New SearchFilter.SearchFilterCollection(LogicalOperator.And, fValue, fValue2, fValue3)
            Else
                filter = New SearchFilter.SearchFilterCollection(LogicalOperator.And, fValue, fValue2)
            End If

            view.PropertySet = New PropertySet(ItemSchema.Id, ItemSchema.Subject, AppointmentSchema.Start, AppointmentSchema.[End], AppointmentSchema.IsAllDayEvent, AppointmentSchema.Location, AppointmentSchema.IsRecurring, ItemSchema.Categories, AppointmentSchema.LegacyFreeBusyStatus, ItemSchema.TextBody, ItemSchema.Sensitivity, ItemSchema.LastModifiedTime)
            view.Traversal = ItemTraversal.Shallow

            ' Sort the results by the appointment's start time.
            view.OrderBy.Add(AppointmentSchema.Start, SortDirection.Ascending)

            Dim fiResults As FindItemsResults(Of Item)
            ' FindItems returns at most 999 items in one page, and later pages are not requested.
            fiResults = calFolder.FindItems(filter, view)
            NoItems = fiResults.Items.Count
            For Each item As Item In fiResults
                ' DirectCast throws if an item is not an Appointment. The exception ends the whole
                ' pass through the catch at the end of this method.
                Dim olAppointment As Appointment = DirectCast(item, Appointment)
                If item.Sensitivity = Sensitivity.Private Then
                    Continue For
                End If
                If olAppointment.Location Is Nothing Then
                    Place = ""
                Else
                    Place = olAppointment.Location.ToLower
                End If
                If Place = "sverige" Or Place = "sweden" Then
                    Continue For
                End If

                ' FindItems returns the master of a recurring series rather than its occurrences,
                ' so this test drops the whole series.
                If olAppointment.IsRecurring = True Then
                    Continue For
                End If

                EntryId = ConvertEwsIDToHexEntryID(item.Id.UniqueId)

                If item.Subject Is Nothing Then
                    Subjekt = "Text saknas i Outlook.."
                Else
                    Subjekt = item.Subject
                End If

                If Len(Subjekt) > 60 Then
                    Subjekt = Subjekt.Substring(0, 60)
                End If


                ' The all-day end date is converted to an inclusive last day as in
                ' ReadAppointment, but entries that end before DateFrom are not dropped here.
                If olAppointment.IsAllDayEvent = True Then
                    StartDatum = Format(olAppointment.Start, "yyyy-MM-dd")
                    dt2 = olAppointment.End
                    dt2 = DateAdd("d", -1, dt2)
                    SlutDatum = Format(dt2, "yyyy-MM-dd")
                Else
                    StartDatum = Format(olAppointment.Start, "yyyy-MM-dd HH:mm:ss")
                    SlutDatum = Format(olAppointment.End, "yyyy-MM-dd HH:mm:ss")
                End If
                lvItem = New ListViewItem
                lvItem.SubItems.Add(StartDatum)                          '1   Add Startdatum
                lvItem.SubItems.Add(SlutDatum)                           '2   Add Slutdatum
                lvItem.SubItems.Add(olAppointment.IsAllDayEvent)         '3   Helgdagsaktivitet
                lvItem.SubItems.Add(Subjekt)                             '4   Add Subject
                lvItem.SubItems.Add("")                                  '5   Add Filter -kategori
                lvItem.SubItems.Add(EntryId)                             '6   Aktivitetsnr
                lvItem.SubItems.Add(Format(item.LastModifiedTime, "yyyy-MM-dd HH:mm:ss"))  '7   Lastmod   Datum
                ' The body is stored untrimmed here, unlike column 8 in ReadAppointment.
                lvItem.SubItems.Add(CStr(item.TextBody))                 '8   Anteckningar
                lvItem.SubItems.Add(Place)                               '9   Km-Ersätts
                lvItem.SubItems.Add(item.Categories.ToString)            '10  Categories
                lvItem.SubItems.Add(CStr(olAppointment.LegacyFreeBusyStatus)) '11 Busystatus
                lvItem.SubItems.Add(item.Id.UniqueId)                    '12 Exchange ID
                olViews.Add(lvItem)
            Next
            frmMain.ListMS.Items.AddRange(olViews.ToArray)
            frmMain.ListMS.EndUpdate()
            frmMain.LblCntExchange.Text = CStr(frmMain.ListMS.Items.Count)
            frmMain.LblCntExchange.Refresh()

        Catch ex As Exception
            frmMain.ListMS.EndUpdate()
            LogERR("Error=" & ex.HResult, ex.Message, "ReadAppointment")
            AvbrytSynk = True
        End Try

    End Sub

    ''' <summary>
    ''' Creates a calendar entry from the activity in Person. On success, EntryId receives the new
    ''' entry's hex entry id and LastModTime the server's modification time. On failure, both ByRef
    ''' arguments keep the values they came in with.
    ''' </summary>
    Public Sub AddAppointment(exch As ExchangeService, ByRef EntryId As String, ByRef LastModTime As Date)
        Dim newAppointment As New Appointment(exch)
        Dim Kats As New StringList

        Try
            newAppointment.Subject = Trim(Person.Text)
            ' When DataToNote is set, the note is rebuilt first, and the result is written back to
            ' Person.Anteckning as well as used for the body.
            If Settings.DataToNote <> 0 Then
                Person.Anteckning = SkrivDataToNote()
            End If
            ' Line breaks become <br> so the body keeps its lines. When the note contains "<http",
            ' no Body is assigned at all, so the new entry is saved without note text. An empty
            ' note gives an empty body.
            If Len(Person.Anteckning) > 0 Then
                'EWS behöver <br> för att visa radbrytningarna
                If Person.Anteckning.IndexOf("<http") > -1 Then
                    'Lämna länken orörd
                Else
                    newAppointment.Body = Replace(Person.Anteckning, vbCrLf, "<br>")
                End If
            Else
                newAppointment.Body = ""
            End If

            If Person.Uppref > 0 Then
                newAppointment.Location = HämtaProjektnamn(Person.Uppref)
            End If

            ' A start or end time above zero makes the entry timed. The dates are formatted to
            ' text and joined with the text from CnvTimMin before CDate parses them back.
            If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                newAppointment.IsAllDayEvent = False
                newAppointment.Start = CDate(Format(Person.StartDatum, "yyyy-MM-dd") & " " & CnvTimMin(Person.Startkl))
                newAppointment.End = CDate(Format(Person.SlutDatum, "yyyy-MM-dd") & " " & CnvTimMin(Person.Slutkl))
            Else
                ' End is SlutDatum plus one day. Example: an activity planned from the 10th to
                ' the 12th gets End on the 13th, the exclusive all-day end that ReadAppointment
                ' turns back into the 12th.
                newAppointment.IsAllDayEvent = True
                newAppointment.Start = CDate(Format(Person.StartDatum, "yyyy-MM-dd"))
                newAppointment.End = DateAdd("d", 1, Person.SlutDatum)
            End If
            ' LarmKl is used as minutes before start. A value of zero or less switches the
            ' reminder off.
            If Person.LarmKl > 0 Then
                newAppointment.ReminderMinutesBeforeStart = Person.LarmKl
                newAppointment.IsReminderSet = True
            Else
                newAppointment.IsReminderSet = False
            End If
            ' The categories are the activity's filter category, when Filter is above zero, plus
            ' KatSynka when it is set. Adding KatSynka keeps the entry visible to the KatSynka
            ' filter in ReadAppointment.
            If Person.Filter > 0 Then
                Kats.Add(NamnKategori(Person.Filter))
            End If

            If Len(Settings.KatSynka) > 0 Then
                Kats.Add(Settings.KatSynka)
            End If
            newAppointment.Categories = Kats
            ' Person.Ledig is always recomputed from the filter category, so any value set before
            ' this call is overwritten.
            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                Person.Ledig = 1
            Else
                Person.Ledig = 0
            End If
            ' An absence category means Out of Office. Otherwise, timed entries use BusyStatus2
            ' and all-day entries use BusyStatus1, except that an all-day entry with Planned 0 is
            ' always Free. A BusyStatus value other than 0 or 1 leaves the status the new
            ' appointment already had.
            If Person.Ledig = 1 Then
                newAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.OOF
            Else
                If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                    Select Case Settings.BusyStatus2
                        Case 0 'Free
                            newAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Free
                        Case 1 'Busy
                            newAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Busy
                    End Select

                Else
                    If Person.Planned = 0 Then
                        newAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Free
                    Else
                        Select Case Settings.BusyStatus1
                            Case 0 'Free
                                newAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Free
                            Case 1 'Busy
                                newAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Busy
                        End Select

                    End If
                End If
            End If
            ' Attachments are added before Save, so they are stored in the same create call as the
            ' entry.
            If Len(Person.Dokref) > 0 Then
                AddBilagor(newAppointment, Person.Dokref)
            End If
            Dim folderid As New FolderId(WellKnownFolderName.Calendar, gsSynka.ExchangeID)
            ' SendToNone stores the entry in the mailbox's calendar without sending meeting
            ' requests.
            newAppointment.Save(folderid, SendInvitationsMode.SendToNone)
            cntADD += 1
            ' Id is filled in by Save, so this conversion and the rebind below must follow it.
            EntryId = ConvertEwsIDToHexEntryID(newAppointment.Id.UniqueId)
            ' A fresh bind reads LastModifiedTime as the server recorded it, which the caller
            ' keeps for later change checks.
            Dim newApt As Appointment = Appointment.Bind(exch, New ItemId(newAppointment.Id.UniqueId))
            LastModTime = newApt.LastModifiedTime

        Catch ex As Exception
            If ex.HResult = &H80131500 Then
                If ex.Message.IndexOf("401") > -1 Then
                    Call RefreshToken()
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "AddAppointment")
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "AddAppointment")

            End If
        End Try

    End Sub
    ''' <summary>
    ''' appointmentId must be the EWS id, such as column 12 of the list, because it is converted
    ''' straight to an ItemId. The hex entry id from column 6 would not identify the entry.
    ''' </summary>
    Public Sub DelAppointment(appointmentId As String, exch As ExchangeService)
        Try
            ' The empty PropertySet loads only the id, which is all that Delete needs.
            Dim NyApp As Appointment = Appointment.Bind(exch, CType(appointmentId, ItemId), New PropertySet())    'Calendar 

            ' HardDelete removes the entry permanently instead of moving it to Deleted Items.
            NyApp.Delete(DeleteMode.HardDelete)
            Dim view As New ItemView(1)
            view.Traversal = ItemTraversal.Shallow
            view.PropertySet = New PropertySet(ItemSchema.Id, ItemSchema.ParentFolderId, ItemSchema.Subject)
            Dim findResults As FindItemsResults(Of Item) = exch.FindItems(WellKnownFolderName.DeletedItems, view)
            Dim item As Item = findResults.FirstOrDefault()
            ' cntDEL is counted only after the delete and the Deleted Items lookup both succeed.
            cntDEL += 1
            view = Nothing
        Catch ex As Exception
            If ex.HResult = &H80131500 Then
                If ex.Message.IndexOf("401") > -1 Then
                    Call RefreshToken()
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "DelAppointment")
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "DelAppointment")
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Overwrites an existing entry with the activity in Person, then returns the server's new
    ''' modification time through LastModTime.
    ''' </summary>
    Public Sub UpdateAppointment(appointmentId As String, exch As ExchangeService, ByRef LastModTime As Date)
        Dim objAppointment As Appointment
        ' This bind runs before the Try, so an unknown id or a 401 here is not handled in this
        ' method and reaches the caller.
        objAppointment = Appointment.Bind(exch, CType(appointmentId, ItemId))
        Dim props As New PropertySet(ItemSchema.Subject, AppointmentSchema.Start, AppointmentSchema.End, AppointmentSchema.IsAllDayEvent, AppointmentSchema.Location, ItemSchema.ReminderMinutesBeforeStart, ItemSchema.Categories, AppointmentSchema.LegacyFreeBusyStatus, ItemSchema.Body, ItemSchema.TextBody)
        Dim Kats As New StringList
        Try
            ' Loads the fields that are overwritten below. Setting them one by one on the loaded
            ' item is what Update then sends.
            objAppointment.Load(props)
            objAppointment.Subject = Trim(Person.Text)
            If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                objAppointment.IsAllDayEvent = False
                objAppointment.Start = CDate(Format(Person.StartDatum, "yyyy-MM-dd") & " " & CnvTimMin(Person.Startkl))
                objAppointment.End = CDate(Format(Person.SlutDatum, "yyyy-MM-dd") & " " & CnvTimMin(Person.Slutkl))
            Else
                ' Unlike AddAppointment, Start takes StartDatum unformatted, so any time part it
                ' holds is kept. End is SlutDatum plus one day, the exclusive all-day end.
                objAppointment.IsAllDayEvent = True
                objAppointment.Start = Person.StartDatum
                objAppointment.End = DateAdd("d", 1, Person.SlutDatum)
            End If
            ' Uses the same rule as AddAppointment: line breaks become <br>. When the note
            ' contains "<http", the body already on the entry is left as it is.
            If Len(Person.Anteckning) > 0 Then
                'EWS behöver <br> för att visa radbrytningarna
                If Person.Anteckning.IndexOf("<http") > -1 Then
                    'Lämna länken orörd
                Else
                    objAppointment.Body = Replace(Person.Anteckning, vbCrLf, "<br>")
                End If
            Else
                objAppointment.Body = ""
            End If
            ' Without a project, Location is cleared instead of keeping the old value.
            If Person.Uppref > 0 Then
                objAppointment.Location = HämtaProjektnamn(Person.Uppref)
            Else
                objAppointment.Location = ""
            End If
            ' Only the reminder minutes are changed. IsReminderSet is not touched here, so a
            ' reminder switched off in the calendar stays off.
            If Person.LarmKl > 0 Then
                objAppointment.ReminderMinutesBeforeStart = Person.LarmKl
            Else
                objAppointment.ReminderMinutesBeforeStart = 0
            End If

            If Person.Filter > 0 Then
                Kats.Add(NamnKategori(Person.Filter))
            End If

            If Len(Settings.KatSynka) > 0 Then
                Kats.Add(Settings.KatSynka)
            End If

            ' Categories are replaced with exactly the filter category and KatSynka, so categories
            ' added in the calendar itself are dropped.
            objAppointment.Categories = Kats

            If HämtaFrånvaroKat(Person.Filter) = 1 Then
                Person.Ledig = 1
            Else
                Person.Ledig = 0
            End If
            ' Free is set first as the default, so a BusyStatus value other than 0 or 1 gives Free
            ' here rather than leaving the previous status.
            objAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Free
            If Person.Ledig = 1 Then
                objAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.OOF
            Else
                If Person.Startkl > 0 Or Person.Slutkl > 0 Then
                    Select Case Settings.BusyStatus2
                        Case 0 'Free
                            objAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Free
                        Case 1 'Busy
                            objAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Busy
                    End Select
                Else
                    If Person.Planned = 0 Then
                        objAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Free
                    Else
                        Select Case Settings.BusyStatus1
                            Case 0 'Free
                                objAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Free
                            Case 1 'Busy
                                objAppointment.LegacyFreeBusyStatus = LegacyFreeBusyStatus.Busy
                        End Select

                    End If
                End If

            End If
            ' AlwaysOverwrite writes these values even if the entry changed on the server after it
            ' was loaded. SendToNone sends no updates to attendees.
            objAppointment.Update(ConflictResolutionMode.AlwaysOverwrite, SendInvitationsOrCancellationsMode.SendToNone)
            cntMOD += 1
            ' A rebind that loads only LastModifiedTime picks up the time set by the update just
            ' made.
            Dim NyApp As Appointment = Appointment.Bind(exch, New ItemId(appointmentId), New PropertySet(ItemSchema.LastModifiedTime))
            LastModTime = NyApp.LastModifiedTime
            NyApp = Nothing
            objAppointment = Nothing
        Catch ex As Exception
            If ex.HResult = &H80131500 Then
                If ex.Message.IndexOf("401") > -1 Then
                    Call RefreshToken()
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "UpdateAppointment")
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "UpdateAppointment")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Turns a hex entry id from the given mailbox into an EWS id. It returns an empty string on
    ''' any failure, so callers must check for that before binding.
    ''' </summary>
    Public Function ConvertHexEntryIdToEwsId(esb As ExchangeService, sID As String, strSMTPAdd As String) As String
        Dim altid As AlternateId
        Dim ewsid As String = ""
        Try
            altid = New AlternateId()
            altid.Format = IdFormat.HexEntryId
            altid.Mailbox = strSMTPAdd
            altid.UniqueId = sID
            Dim convertedid As AlternateId
            ' Uses the service passed in as esb, not the module's exch.
            convertedid = DirectCast(esb.ConvertId(altid, IdFormat.EwsId), AlternateId)
            ewsid = convertedid.UniqueId
            altid = Nothing
        Catch ex As Exception
            If ex.HResult = &H80131500 Then
                If ex.Message.IndexOf("401") > -1 Then
                    Call RefreshToken()
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "ConvertHexEntryIdToEwsId")
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "ConvertHexEntryIdToEwsId")
            End If
        End Try
        Return ewsid
    End Function

    ''' <summary>
    ''' Turns an EWS id into the hex entry id used in column 6 and returned by AddAppointment. The
    ''' mailbox is always gsSynka.ExchangeID. The exch used here is not a parameter, so that shared
    ''' service must be set up before this is called.
    ''' </summary>
    Public Function ConvertEwsIDToHexEntryID(id As String) As String
        Dim ewsid As AlternateId
        Dim HexEntryID As String = ""
        Try
            ewsid = New AlternateId()
            'Convert from EwsId to HexEntryId.
            ewsid.Format = IdFormat.EwsId
            ewsid.Mailbox = gsSynka.ExchangeID
            ewsid.UniqueId = id
            Dim ewsList As New List(Of AlternateIdBase)
            ewsList.Add(ewsid)
            ' Sends a batch of one id, and the single response is read with First().
            Dim responses As ServiceResponseCollection(Of ConvertIdResponse) = exch.ConvertIds(ewsList, IdFormat.HexEntryId)

            HexEntryID = DirectCast(responses.First().ConvertedId, AlternateId).UniqueId
            ewsid = Nothing
            ewsList = Nothing
        Catch ex As Exception
            If ex.HResult = &H80131500 Then
                If ex.Message.IndexOf("401") > -1 Then
                    Call RefreshToken()
                Else
                    LogERR("Error=" & ex.HResult, ex.Message, "ConvertEwsIDToHexEntryID")
                End If
            Else
                LogERR("Error=" & ex.HResult, ex.Message, "ConvertEwsIDToHexEntryID")
            End If
        End Try

        ' Returns an empty string when the conversion failed or a 401 forced a token refresh.
        Return HexEntryID
    End Function


    ''' <summary>
    ''' Replaces all attachments with the files listed in Dok, separated by semicolons. A file that
    ''' cannot be added is logged, and the files after it in the list are skipped.
    ''' </summary>
    Private Sub AddBilagor(Appointment As Appointment, Dok As String)
        Try
            Appointment.Attachments.Clear()
            If Len(Dok) > 0 Then
                ' When Dok starts with a semicolon, both its first and last characters are
                ' removed. Example: ";a.pdf;b.pdf;" becomes "a.pdf;b.pdf", which splits into two
                ' file paths.
                If Dok.Substring(0, 1) = ";" Then Dok = Dok.Substring(1, Dok.Length - 2)
                Dim Arr() As String
                Arr = Split(Dok, ";")
                Dim i As Integer
                For i = 0 To Arr.Count - 1
                    Appointment.Attachments.AddFileAttachment(Arr(i))
                Next
            End If
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "AddBilagor")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the note text for the entry. Text written before the "[Kunddata]" marker is kept, and
    ''' everything from the marker on is regenerated from the activity, customer and project data.
    ''' Running it again on its own output therefore replaces the block instead of repeating it. On
    ''' any failure it returns an empty string, which AddAppointment then stores in
    ''' Person.Anteckning.
    ''' </summary>
    Public Function SkrivDataToNote() As String
        Dim Anteckning As String = ""
        Dim Data As String = ""
        Try
            If Person.Anteckning IsNot Nothing AndAlso Len(Person.Anteckning) > 0 Then
                ' Only the text before the first "[Kunddata]" survives. A note that starts with
                ' the marker keeps no user text.
                Dim i As Integer = Person.Anteckning.IndexOf("[Kunddata]")
                If i = -1 Then
                    Data = Person.Anteckning
                Else
                    If i = 0 Then
                        Data = ""
                    Else
                        Data = Person.Anteckning.Substring(0, i)
                    End If
                End If

                ' Removes trailing CR LF pairs one at a time until the text no longer ends with
                ' one or is shorter than two characters. Example: "Call back" followed by two line
                ' breaks becomes "Call back".
                If Len(Data) >= 2 Then
                    Dim klar As Boolean = False
                    Do
                        If Data.Substring(Data.Length - 2, 2) = vbCrLf Then
                            Data = Data.Substring(0, Data.Length - 2)
                        Else
                            klar = True
                        End If
                        If Data.Length < 2 Then klar = True
                    Loop Until klar
                End If
                ' Exactly one blank line then separates the kept text from the marker. With no
                ' kept text, the note starts directly with "[Kunddata]".
                If Len(Data) > 0 Then
                    Data += vbCrLf & vbCrLf
                End If
            End If
            Data = Data & "[Kunddata]" & vbCrLf
            ' The project description is included only when DescToNote is set. The project number,
            ' name and manager below are written whenever Uppref is above zero.
            If Person.Uppref > 0 AndAlso Settings.DescToNote <> 0 Then Data = Data & HämtaProjektDesc(Person.Uppref) & vbCrLf
            If Person.KundRef > 0 Then Data = Data & Kundinfo(Person.KundRef)
            If Len(Person.Ordernr) > 0 Then Data = Data & "Order nr: " & Person.Ordernr & vbCrLf
            If Person.Uppref > 0 Then
                Data = Data & "Projekt nr: " & HämtaProjektID(Person.Uppref) & vbCrLf
                Data = Data & "Projekt: " & HämtaProjektnamn(Person.Uppref) & vbCrLf
                Data = Data & "Projektledare: " & HämtaProjektPL(Person.Uppref) & vbCrLf
            End If
            ' Resurser is tested against DBNull and for length before it is looked up, so a
            ' missing value adds no line.
            If Not IsDBNull(Person.Resurser) AndAlso Len(Person.Resurser) > 0 Then Data = Data & "Resurser: " & HämtaResurser(Person.Resurser) & vbCrLf
            ' Planned is in minutes. Whole hours are shown without decimals, and the rest with two
            ' decimals. Example: 120 gives "2 h" and 90 gives "1.50 h".
            If Person.Planned / 60 = Int(Person.Planned / 60) Then
                Data = Data & "Planerad tid: " & Format(Person.Planned / 60, "0 h") & vbCrLf
            Else
                Data = Data & "Planerad tid: " & Format(Person.Planned / 60, "0.00 h") & vbCrLf
            End If
            ' Comparing with Nothing tests for the default Date, so an unset deadline adds no
            ' line.
            If Person.DateDeadline <> Nothing Then
                Data = Data & "Deadline: " & Format(Person.DateDeadline, "yyyy-MM-dd") & vbCrLf
            End If
            If Person.LåsDatum = True Then Data = Data & "Aktiviteten är låst" & vbCrLf
            ' The "Info:" heading is always written, even when no checkbox adds a line below it.
            Data = Data & "Info:" & vbCrLf
            If Person.Checkbox1 <> 0 Then Data = Data & HämtaSetupBok("Info17") & vbCrLf
            If Person.checkbox2 <> 0 Then Data = Data & HämtaSetupBok("Info18") & vbCrLf
            If Person.Checkbox3 <> 0 Then Data = Data & HämtaSetupBok("Info42") & vbCrLf
            If Person.Checkbox4 <> 0 Then Data = Data & HämtaSetupBok("Info43") & vbCrLf
            Anteckning = Data
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "SkrivDataToNote")
        End Try

        Return Anteckning
    End Function

End Module

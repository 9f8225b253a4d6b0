Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.Exchange.WebServices.Data

''' <summary>
''' Main window that loads a database's user list, reads one user's planning rows and Exchange
''' appointments into two side-by-side lists, tests the Exchange link, starts a sync and reports
''' calendar sharing permissions. Choosing a database sets gsSchema, opens the shared myConn and
''' rebuilds ListUsers, which then fills CboUsers. The read, test and permission handlers copy the
''' chosen ListUsers entry into the shared gsSynka and gsNamn before connecting, so a database must
''' be chosen before any of them runs. For sync and permissions the placeholder entry means all
''' users, while read and test are only enabled for a single user.
''' </summary>
Public Class frmMain

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Me.CenterToParent()

        Dim i As Integer
        i = Application.ProductVersion.IndexOf(".")
        i = Application.ProductVersion.IndexOf(".", i + 1)

        Me.Text = "Sync Master - Version " + Application.ProductVersion.Substring(0, i)

        lblTabell.Text = ""
        ' The counter reads as done (total); the total is the whole user list until a single user
        ' is picked.
        LblCounter.Text = "0 (" & ListUsers.Count & ")"

        ' Each index is the status code whose message it holds, so keep the order when adding
        ' entries.
        sStatus(0) = "OK"
        sStatus(1) = "Checksum error in license file"
        sStatus(2) = "License file is missing"
        sStatus(3) = "Max no of calendars exceeded"
        sStatus(4) = "Exchange name is missing"
        sStatus(5) = "License file not found"
        sStatus(6) = "Exchange account not found "
        sStatus(7) = "No permissions"
        sStatus(8) = "An error has occurred"

    End Sub

    Private Sub BtnStart_Click(sender As Object, e As EventArgs) Handles BtnStart.Click

        ' User selected
        If CboUsers.SelectedIndex = 0 Then
            ' Index 0 is the placeholder entry, which here means sync every user in ListUsers.
            OneUserOnly = False
        Else
            OneUserOnly = True
        End If

        ' Reset before every run so a count from an earlier run does not carry over.
        cnt = 0

        If OneUserOnly Then
            LblCounter.Text = "0 (1)"
        Else
            LblCounter.Text = "0 (" & ListUsers.Count & ")"
        End If

        StartSynk()

    End Sub

    Private Sub BtnVisa_Click(sender As Object, e As EventArgs) Handles BtnVisa.Click

        ' Index 0 cannot reach this point, because the button is disabled while the placeholder is
        ' selected.
        If CboUsers.SelectedIndex = -1 Then  ' Ingen markering
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor

        Dim Listindex As Integer
        Dim NewString() As String
        Dim PostID As Integer

        cnt = 0

        ' Subtract one for the placeholder row: combo index 3 reads ListUsers(2).
        Listindex = CboUsers.SelectedIndex - 1

        ' Entries are name;exchange id;post id, so "A;B;5" gives User and TabellID "A", ExchangeID
        ' "B" and PostID 5; the implicit string-to-Integer conversion throws if the third field is
        ' not numeric.
        NewString = Split(ListUsers(Listindex), ";")
        gsSynka.User = NewString(0)
        gsSynka.TabellID = NewString(0)
        gsSynka.ExchangeID = NewString(1)
        PostID = NewString(2)

        ' Namn på kalendern
        gsNamn = gsSynka.TabellID

        Logg.LogSynk("RUN", "======================================  Read data", 0, "")

        Try

            ' Re-applies the database chosen in the combo, so the read uses the schema currently
            ' shown.
            gsSchema = gsDBList(CboDatabas.SelectedIndex)

            Connect.ConnectToDB()

            If myConn.State = ConnectionState.Closed Then

                myConn.Open()

            End If

            VisaResultat = True

        Catch e1 As SqlException

            ' SQL failures are only logged, so the method goes on to ReadData whatever state
            ' myConn is in.
            Logg.LogERR("Error=" & e1.HResult, e1.Message, "Read data SQL")

        Catch e1 As Exception

            Logg.LogERR("Error=" & e1.HResult, e1.Message, "Read data SQL")

        Finally

            ' Runs whether or not opening failed; server and connection string are logged only
            ' when the connection is really open.
            If (myConn.State = ConnectionState.Open) Then

                ' Go ahead
                Logg.LogSynk("---", "Connected to SQL Server " + myConn.DataSource, 0, "")
                Logg.LogSynk("---", myConn.ConnectionString, 0, "")

            End If
        End Try

        Logg.LogSynk("---", "Exchange " + gsSynka.ExchangeID, 0, "")

        ' Hämta lista EasyPlanning
        Logg.LogSynk("---", "Read data from SQL", 0, "")
        ' The record count logged below is ListEP's item count taken after this call.
        ReadData()
        ListEP.Refresh()
        Logg.LogSynk("---", "No records=" & ListEP.Items.Count, 0, "")

        ' Connect to Exchnag-server
        Try

            ' Exchange errors are also only logged, so ReadAppointment still runs with whatever
            ' exch holds.
            Program.ExchangeServerConnection()
            VisaResultat = True

        Catch e2 As SqlException

            Logg.LogERR("Error=" & e2.HResult, e2.Message, "Read data Exchange")

        Catch e2 As Exception

            Logg.LogERR("Error=" & e2.HResult, e2.Message, "Read data Exchange")

        End Try

        Logg.LogSynk("---", "Connected to Exchange Server ", 0, "")

        Logg.LogSynk("---", "Read data from Exchange", 0, "")
        ' Works from the shared exch service; ListMS is counted afterwards as the Exchange item
        ' total.
        ReadAppointment(exch)
        ListMS.Refresh()
        Logg.LogSynk("---", "No items=" & ListMS.Items.Count, 0, "")

        ' Sort by category
        ListEP.ListViewItemSorter = New ListViewItemComparer(1)
        ' Both lists use the same comparer on column index 1, so SQL and Exchange rows are ordered
        ' alike for side-by-side checking.
        ListEP.Sorting = Windows.Forms.SortOrder.None
        ListEP.Sort()

        ListMS.ListViewItemSorter = New ListViewItemComparer(1)
        ListMS.Sorting = Windows.Forms.SortOrder.None
        ListMS.Sort()

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub BtnInfo_Click(sender As Object, e As EventArgs) Handles BtnInfo.Click

        Dim str As String

        ' Builds one multi-line message from licence and settings values.
        str = "Licens för " + Licens.Kund + vbNewLine

        If Licens.Valid Then
            str = str + "Giltig licens, gäller tom " & Licens.Datum & vbNewLine
        Else
            str = str + "Utgången licens, " & Licens.Datum & vbNewLine
        End If

        str = str + vbNewLine
        str = str + "Antal månader = " & Settings.SyncDuration & vbNewLine
        str = str + "Outlook filter = " + Settings.KatSynka + vbNewLine
        str = str + "Max kalendrar = " & Licens.NoTab & vbNewLine
        str = str + vbNewLine
        str = str + "Path = " + gsPathData + vbNewLine
        str = str + "Server Name = " + gsDBConn.Servername + vbNewLine
        str = str + "Databas = " + gsSchema + vbNewLine

        ' TypAuth 0 and 1 add an authentication line; any other value adds nothing.
        Select Case Settings.TypAuth
            Case 0
                str = str + sAuth0
            Case 1
                str = str + sAuth1
            Case Else
        End Select

        MsgBox(str, vbOKOnly, "Sync Master")

    End Sub

    Private Sub frmMain_GotFocus(sender As Object, e As EventArgs) Handles MyBase.GotFocus

        ' Forces a repaint when the window regains focus.
        Me.Refresh()

    End Sub

    Private Sub CboDatabas_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CboDatabas.SelectedIndexChanged

        ' Switching database re-points gsSchema and the shared connection before the user list is
        ' reloaded from it.
        gsSchema = gsDBList(CboDatabas.SelectedIndex)

        Connect.ConnectToDB()

        If myConn.State = ConnectionState.Closed Then

            myConn.Open()

        End If

        gsSynka.Databas = gsSchema

        ' ListUsers must be reloaded before the combo is rebuilt, since the combo is filled from
        ' it.
        LoadListUsers()

        CboUsers.Items.Clear()
        ' The placeholder keeps index 0 free, so combo index i+1 matches ListUsers(i), and only
        ' each entry's first field is shown.
        CboUsers.Items.Add("< Select a user >")

        Dim NewString() As String

        For i As Integer = 0 To ListUsers.Count - 1

            NewString = Split(ListUsers(i), ";")
            CboUsers.Items.Add(NewString(0))

        Next

        ' Items.Clear left the index at -1, so this change raises CboUsers_SelectedIndexChanged,
        ' which also resets the counter to the full user count.
        CboUsers.SelectedIndex = 0

        ' Read and test stay off until a real user is picked.
        BtnVisa.Enabled = False
        BtnCheck.Enabled = False

    End Sub

    Private Sub CboUsers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CboUsers.SelectedIndexChanged

        ' Read and test need a single user, so only an index above 0 enables them.
        If CboUsers.SelectedIndex > 0 Then

            BtnVisa.Enabled = True
            BtnCheck.Enabled = True

        Else

            BtnVisa.Enabled = False
            BtnCheck.Enabled = False

        End If

        ' The bracketed total is 1 for a single user, otherwise the size of ListUsers.
        If CboUsers.SelectedIndex > 0 Then

            LblCounter.Text = "0 (1)"

        Else

            LblCounter.Text = "0 (" & ListUsers.Count & ")"

        End If

    End Sub

    Private Sub BtnCheck_Click(sender As Object, e As EventArgs) Handles BtnCheck.Click

        Me.Cursor = Cursors.WaitCursor

        Dim Listindex As Integer
        Dim NewString() As String
        Dim PostID As Integer

        ' Reset counters
        cnt = 0

        ' No -1 check here: the button is only enabled while an index above 0 is selected, so
        ' Listindex is at least 0.
        Listindex = CboUsers.SelectedIndex - 1

        NewString = Split(ListUsers(Listindex), ";")
        gsSynka.User = NewString(0)
        gsSynka.TabellID = NewString(0)
        gsSynka.ExchangeID = NewString(1)
        PostID = NewString(2)

        ' Namn på kalendern
        gsNamn = gsSynka.TabellID

        Logg.LogSynk("RUN", "======================================  Test connection", 0, "")

        ' Connect to Exchange-server
        Try

            ' A failed connection ends the test here, so nothing is reported as connected and
            ' no appointments are read with an earlier connection.
            ExchangeServerConnectionTest()
            VisaResultat = True

        Catch e2 As SqlException

            Logg.LogERR("Error=" & e2.HResult, e2.Message, "Test data Exchange")
            Me.Cursor = Cursors.Default
            Exit Sub

        Catch e2 As Exception

            Logg.LogERR("Error=" & e2.HResult, e2.Message, "Test data Exchange")
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Logg.LogSynk("---", "Connected to Exchange Server ", 0, "")

        Logg.LogSynk("---", "Read data from Exchange", 0, "")
        ' Only the Exchange side is reread; ListEP keeps what the last read put there, and both
        ' lists are resorted.
        ReadAppointment(exch)
        ListMS.Refresh()
        Logg.LogSynk("---", "No items=" & ListMS.Items.Count, 0, "")

        ' Sort by category
        ListEP.ListViewItemSorter = New ListViewItemComparer(1)
        ListEP.Sorting = Windows.Forms.SortOrder.None
        ListEP.Sort()

        ListMS.ListViewItemSorter = New ListViewItemComparer(1)
        ListMS.Sorting = Windows.Forms.SortOrder.None
        ListMS.Sort()

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' End stops the process at once; form closing events and disposal code do not run.
    ''' </summary>
    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click

        End

    End Sub

    Private Sub BtnPermissions_Click(sender As Object, e As EventArgs) Handles BtnPermissions.Click

        Dim str As String = Nothing
        Dim arrString As String()
        Dim Listindex As Integer
        Dim j As Integer

        ' Indexed by the integer value of the ReadItems setting read below; the text at each
        ' index is what gets shown.
        Dim RetMembs(3) As String

        RetMembs(0) = "None"
        RetMembs(1) = "TimeOnly"
        RetMembs(2) = "TimeAndSubjectAndLocation"
        RetMembs(3) = "Details"

        ' Indexed by the integer value of the EditItems and DeleteItems settings.
        Dim RetScope(2) As String

        RetScope(0) = "None"
        RetScope(1) = "Owned"
        RetScope(2) = "All"

        ' Indexed by the numeric PermissionLevel value, so the order must follow that enum from 0
        ' None up to 11 Custom.
        Dim RetPermission(11) As String

        RetPermission(0) = "None"
        RetPermission(1) = "Owner"
        RetPermission(2) = "Publishing Editor"
        RetPermission(3) = "Editor"
        RetPermission(4) = "Publishing Author"
        RetPermission(5) = "Author"
        RetPermission(6) = "NoneditingAuthor"
        RetPermission(7) = "Reviewer"
        RetPermission(8) = "Contributor"
        RetPermission(9) = "FreeBusyTimeOnly"
        RetPermission(10) = "FreeBusyTimeAndSubjectAndLocation"
        RetPermission(11) = "Custom"

        ' The shared exch service is set up before any folder is bound below.
        ExchangeServerConnection()
        ReadFromINI()

        Select Case CboUsers.SelectedIndex

            Case 0 ' All calendars

                ' Deleting the previous file first means results from earlier runs are not kept.
                If Dir(gsPathData + "\status\logusers.txt") <> "" Then
                    Kill(gsPathData + "\status\logusers.txt")
                End If

                Me.Cursor = Cursors.WaitCursor

                For i As Integer = 0 To ListUsers.Count - 1

                    ' Each calendar has its own Try, so one failing mailbox is logged and the loop
                    ' goes on to the next.
                    Try

                        arrString = Split(ListUsers(i), ";")

                        gsSynka.User = arrString(0)
                        gsSynka.TabellID = arrString(0)
                        gsSynka.ExchangeID = arrString(1)

                        ' Permissions are not among the first-class properties, so they are
                        ' requested explicitly; without them reading Permissions would fail.
                        Dim folderIds As New PropertySet(BasePropertySet.FirstClassProperties, FolderSchema.Permissions)

                        ' Binds the calendar of the mailbox named by ExchangeID, not the signed-in
                        ' account's own calendar.
                        Dim calFolder As Folder = Folder.Bind(exch, New FolderId(WellKnownFolderName.Calendar, New Mailbox(gsSynka.ExchangeID)), folderIds)

                        Dim bFound As Boolean = False
                        For j = 0 To calFolder.Permissions.Count - 1

                            ' With no alias set, UserSynk is sought, otherwise AliasSynk; both
                            ' sides are lower-cased, so the case of the stored address does not
                            ' matter.
                            If Settings.AliasSynk.Length = 0 Then

                                If Settings.UserSynk.ToLower <> LCase(calFolder.Permissions.ToArray(j).UserId.PrimarySmtpAddress) Then Continue For

                                bFound = True
                                Exit For

                            Else

                                If Settings.AliasSynk.ToLower = LCase(calFolder.Permissions.ToArray(j).UserId.PrimarySmtpAddress) Then
                                    bFound = True
                                    Exit For
                                End If

                            End If

                        Next

                        ' On a match j is the matched entry; with no match the sync account has
                        ' no permission on the calendar, which is logged as None.
                        If bFound Then
                            LogUsers(gsSynka.ExchangeID, calFolder.Permissions.ToArray(j).UserId.PrimarySmtpAddress, RetPermission(calFolder.Permissions.ToArray(j).PermissionLevel))
                        Else
                            LogUsers(gsSynka.ExchangeID, "This Calendar is not shared", RetPermission(0))
                        End If

                    Catch ex As Exception
                        Logg.LogERR("Error=" & ex.HResult, ex.Message, "Permissions")
                    End Try

                Next

                Me.Cursor = Cursors.Default

                MsgBox("Log file LogUsers.txt has been created.", vbOKOnly, "Permissions")

            Case Else

                ' Subtract one for the placeholder row.
                Listindex = CboUsers.SelectedIndex - 1

                arrString = Split(ListUsers(Listindex), ";")

                gsSynka.User = arrString(0)
                gsSynka.TabellID = arrString(0)
                gsSynka.ExchangeID = arrString(1)

                Dim folderIds As New PropertySet(BasePropertySet.FirstClassProperties, FolderSchema.Permissions)

                ' This branch has no Try, so an error from binding or reading permissions leaves
                ' the handler.
                Dim calFolder As CalendarFolder = CalendarFolder.Bind(exch, New FolderId(WellKnownFolderName.Calendar, New Mailbox(gsSynka.ExchangeID)), folderIds)

                Dim bFound As Boolean = False
                For j = 0 To calFolder.Permissions.Count - 1

                    ' Same match rule as the all-calendars loop: UserSynk when no alias is set,
                    ' otherwise AliasSynk.
                    If Settings.AliasSynk.Length = 0 Then
                        If Settings.UserSynk.ToLower <> LCase(calFolder.Permissions.ToArray(j).UserId.PrimarySmtpAddress) Then Continue For
                        bFound = True
                        Exit For
                    End If

                    If Settings.AliasSynk.ToLower = LCase(calFolder.Permissions.ToArray(j).UserId.PrimarySmtpAddress) Then
                        bFound = True
                        Exit For
                    End If


                Next

                ' Shows the matched entry's level and item-access settings, each cast to an
                ' integer index into the tables above.
                If bFound Then

                    str = "UserID: " + calFolder.Permissions.ToArray(j).UserId.PrimarySmtpAddress + vbNewLine
                    str = str + "Permission: " + RetPermission(CInt(calFolder.Permissions.ToArray(j).PermissionLevel)) + vbNewLine
                    str = str + "ReadItems: " + RetMembs(CInt(calFolder.Permissions.ToArray(j).ReadItems)) + vbNewLine
                    str = str + "EditItems: " + RetScope(CInt(calFolder.Permissions.ToArray(j).EditItems)) + vbNewLine
                    str = str + "DeleteItems: " + RetScope(CInt(calFolder.Permissions.ToArray(j).DeleteItems)) + vbNewLine
                    str = str + "CanCreateItems: " & calFolder.Permissions.ToArray(j).CanCreateItems & vbNewLine
                    str = str + vbNewLine

                Else

                    str = "No shared Calendar found with UserID " + vbNewLine
                    str = str + If(Settings.AliasSynk.Length = 0, Settings.UserSynk, Settings.AliasSynk)

                End If

                MsgBox(str, vbOKOnly, "Permissions - " + gsSynka.ExchangeID)

        End Select

    End Sub

End Class

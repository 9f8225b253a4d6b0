' Drives the main form Frm through its combos and buttons, checking what lands in the user combo,
' the two list views, the status logs and the message boxes. ChoosingDatabaseListsItsUsers seeds
' the FONSTER database and mailbox files and shows the form. The later tests reuse that form, its
' list contents and the Data folder, so they rely on running after it. Meddelande handles buttons
' that open a modal message box by closing the box from a timer and returning its text.
Imports System.Reflection
''' <summary>
''' Jobs 4, 5, 6 and 9 in the main window: the database and user combos, READ, TEST CONNECTION and
''' PERMISSIONS for all calendars and for one (Basic login).
''' </summary>
Module WindowTests
    ''' <summary>
    ''' Set by ChoosingDatabaseListsItsUsers and read by the later tests through Status.
    ''' </summary>
    Private Data As String

    ''' <summary>
    ''' Clicks the button and closes the message box it opens; gives the box's text, which Mono's
    ''' message box keeps in msgbox_text.
    ''' </summary>
    Private Function Meddelande(ByVal Knapp As Windows.Forms.Button) As String
        Dim Text As String = ""
        Dim Stäng As New Windows.Forms.Timer With {.Interval = 200}
        ' The WinForms timer ticks on the UI thread while the modal box runs its own message loop,
        ' so the box can be found and closed while PerformClick is still blocked.
        AddHandler Stäng.Tick, Sub()
                                   For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                                       ' Takes the first open form other than Frm to be the
                                       ' message box.
                                       If f IsNot Frm() Then
                                           Text = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                           f.Close() : Exit For
                                       End If
                                   Next
                               End Sub
        ' Starts before the click, because PerformClick doesn't return until the box is closed.
        Stäng.Start()
        Knapp.PerformClick()
        ' Stopped so that no later form gets closed. If no box opened, Text stays "".
        Stäng.Stop()
        Return Text
    End Function

    Public Sub ChoosingDatabaseListsItsUsers()
        Data = Ini()
        Inställningar(1, "FONSTER")
        Planering("FONSTER", "ANNA", "BO", "LAG")
        Sql("FONSTER", "INSERT INTO [Kopplade] ([TabellID]) VALUES ('LAG')")
        Användare("FONSTER", 1, "ANNA", "anna.f@example.com")
        Användare("FONSTER", 2, "BO", "bo.f@example.com")
        ' By start, the rows are 3 (day 1), 1 (day 2), 4 (day 3, 08:00) and LAG's (day 4). Row 2
        ' is deleted and must not be listed.
        Bokning("FONSTER", "ANNA", 1, "Senare", Today.AddDays(2).AddHours(9), Today.AddDays(2).AddHours(11), Ändrad:=Now)
        Bokning("FONSTER", "ANNA", 2, "Raderad", Today.AddDays(3), Today.AddDays(3), Deleted:=True)
        Bokning("FONSTER", "ANNA", 3, "Tidigare", Today.AddDays(1), Today.AddDays(1), Ändrad:=Now)
        Bokning("FONSTER", "ANNA", 4, "Utan flagga", Today.AddDays(3).AddHours(8), Today.AddDays(3).AddHours(9), Ändrad:=Now)
        Bokning("FONSTER", "LAG", 1, "Lagmöte", Today.AddDays(4).AddHours(10), Today.AddDays(4).AddHours(11), Ändrad:=Now, Resurser:=";ANNA;")
        ' A NULL Deleted must count as not deleted.
        Sql("FONSTER", "UPDATE [ANNA] SET [Deleted]=NULL WHERE [PostID]=4")
        Sql("FONSTER", "UPDATE [LAG] SET [Deleted]=NULL")
        ' The server gives the sync account's address with capitals.
        Brevlåda("anna.f@example.com", SyncUser.ToUpper, Möte("m1", "Möte i Outlook", Today.AddDays(4).AddHours(13), Today.AddDays(4).AddHours(14), Now))
        ' BO's calendar is shared only with another account, never with the sync user.
        Brevlåda("bo.f@example.com", "other@example.com")
        BakomLicensen(10)
        Frm.Show()
        ' Only tables with a user row appear, after the placeholder; the linked table LAG doesn't.
        Lika("< Select a user >,ANNA,BO", String.Join(",", Frm.CboUsers.Items.Cast(Of String)), "users of the chosen database")
        Kontroll(Not Frm.BtnVisa.Enabled And Not Frm.BtnCheck.Enabled, "READ and TEST wait for a user")
    End Sub

    Public Sub ReadFillsBothListsSortedByStart()
        ' Index 1 is ANNA, and selecting a user enables READ.
        Frm.CboUsers.SelectedIndex = 1
        Frm.BtnVisa.PerformClick()
        ' Subitem 5 holds the text. LAG's booking shows because ANNA is among its resources.
        Lika("Tidigare,Senare,Utan flagga,Lagmöte", String.Join(",", Frm.ListEP.Items.Cast(Of Windows.Forms.ListViewItem).Select(Function(i) i.SubItems(5).Text)), "SQL rows by start, the deleted one left out, no Deleted value kept")
        Lika("Möte i Outlook", Frm.ListMS.Items(0).SubItems(4).Text, "the mailbox's appointment")
        Frm.CboUsers.SelectedIndex = 2
        Frm.BtnVisa.PerformClick()
        Lika("0", Frm.LblCntExchange.Text, "an empty calendar is counted")
        ' A calendar that can't be bound ends the list's update all the same (Mono's ListView: updating).
        File.Delete(Bas & "mailboxes/bo.f@example.com.xml")
        Frm.BtnVisa.PerformClick()
        ' Reads the private updating field of the ListView through reflection.
        Kontroll(Not CBool(GetType(Windows.Forms.ListView).GetField("updating", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Frm.ListMS)), "the list repaints after a failed read")
        ' Restored for the permission tests.
        Brevlåda("bo.f@example.com", "other@example.com")
    End Sub

    Public Sub TestConnectionListsTheMailbox()
        Frm.CboUsers.SelectedIndex = 1
        Frm.ListMS.Items.Clear()
        Frm.BtnCheck.PerformClick()
        Lika(1, Frm.ListMS.Items.Count, "appointments of the mailbox")
        Kontroll(Status(Data, "logsynk.txt").Contains("Test connection"), "logged in status\logsynk.txt")
        ' Modern login with no client id set fails, and nothing is read with the earlier connection.
        Settings.TypAuth = 0
        Frm.ListMS.Items.Clear()
        Frm.BtnCheck.PerformClick()
        Settings.TypAuth = 1
        Lika(0, Frm.ListMS.Items.Count, "a failed connection lists nothing")
    End Sub

    Public Sub PermissionsForAllCalendarsWritesLogusers()
        ' The placeholder at index 0 means all calendars.
        Frm.CboUsers.SelectedIndex = 0
        Lika("Log file LogUsers.txt has been created.", Meddelande(Frm.BtnPermissions), "closing message")
        Dim Rader = Status(Data, "logusers.txt")
        ' The address is matched upper-cased, as the mailbox gives it.
        Kontroll(Rader.Contains("anna.f@example.com;" & SyncUser.ToUpper & ";Editor"), "shared calendar: " & Rader)
        Kontroll(Rader.Contains("bo.f@example.com;This Calendar is not shared;None"), "calendar not shared with the sync user: " & Rader)
    End Sub

    Public Sub PermissionsForOneUserShowsItsRights()
        ' ANNA's calendar grants owned-only edit rights and time, subject and location read access.
        Dim Fil = Bas & "mailboxes/anna.f@example.com.xml"
        ' Rewrites the permission attributes in ANNA's mailbox file to lower rights than before.
        File.WriteAllText(Fil, File.ReadAllText(Fil).Replace("ReadItems=""3"" EditItems=""2""", "ReadItems=""2"" EditItems=""1"""))
        Frm.CboUsers.SelectedIndex = 1
        Dim Text = Meddelande(Frm.BtnPermissions)
        Kontroll(Text.Contains("ReadItems: TimeAndSubjectAndLocation") And Text.Contains("EditItems: Owned") And Text.Contains("DeleteItems: All"), "the rights: " & Text)
        Frm.CboUsers.SelectedIndex = 2
        ' BO's calendar isn't shared with the sync user, so the message ends with the sync
        ' address.
        Kontroll(Meddelande(Frm.BtnPermissions).EndsWith(SyncUser), "a calendar not shared names the address sought")
    End Sub
End Module

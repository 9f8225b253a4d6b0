''' <summary>
''' Jobs 4, 5, 6 and 9 in the main window: the database and user combos, READ, TEST CONNECTION and
''' PERMISSIONS for all calendars (Basic login).
''' </summary>
Module WindowTests
    Private Data As String

    Public Sub ChoosingDatabaseListsItsUsers()
        Data = Ini()
        Inställningar(1, "FONSTER")
        Planering("FONSTER", "ANNA", "BO")
        Användare("FONSTER", 1, "ANNA", "anna.f@example.com")
        Användare("FONSTER", 2, "BO", "bo.f@example.com")
        Bokning("FONSTER", "ANNA", 1, "Senare", Today.AddDays(2).AddHours(9), Today.AddDays(2).AddHours(11), Ändrad:=Now)
        Bokning("FONSTER", "ANNA", 2, "Raderad", Today.AddDays(3), Today.AddDays(3), Deleted:=True)
        Bokning("FONSTER", "ANNA", 3, "Tidigare", Today.AddDays(1), Today.AddDays(1), Ändrad:=Now)
        Brevlåda("anna.f@example.com", SyncUser, Möte("m1", "Möte i Outlook", Today.AddDays(4).AddHours(13), Today.AddDays(4).AddHours(14), Now))
        Brevlåda("bo.f@example.com", "other@example.com")
        BakomLicensen(10)
        Frm.Show()
        Lika("< Select a user >,ANNA,BO", String.Join(",", Frm.CboUsers.Items.Cast(Of String)), "users of the chosen database")
        Kontroll(Not Frm.BtnVisa.Enabled And Not Frm.BtnCheck.Enabled, "READ and TEST wait for a user")
    End Sub

    Public Sub ReadFillsBothListsSortedByStart()
        Frm.CboUsers.SelectedIndex = 1
        Frm.BtnVisa.PerformClick()
        Lika("Tidigare,Senare", String.Join(",", Frm.ListEP.Items.Cast(Of Windows.Forms.ListViewItem).Select(Function(i) i.SubItems(5).Text)), "SQL rows by start, the deleted one left out")
        Lika("Möte i Outlook", Frm.ListMS.Items(0).SubItems(4).Text, "the mailbox's appointment")
    End Sub

    Public Sub TestConnectionListsTheMailbox()
        Frm.ListMS.Items.Clear()
        Frm.BtnCheck.PerformClick()
        Lika(1, Frm.ListMS.Items.Count, "appointments of the mailbox")
        Kontroll(Status(Data, "logsynk.txt").Contains("Test connection"), "logged in status\logsynk.txt")
    End Sub

    Public Sub PermissionsForAllCalendarsWritesLogusers()
        Frm.CboUsers.SelectedIndex = 0
        ' Closes the closing message box ("Log file LogUsers.txt has been created.").
        Dim Stäng As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler Stäng.Tick, Sub()
                                   For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms
                                       If f IsNot Frm() Then f.Close() : Exit For
                                   Next
                               End Sub
        Stäng.Start()
        Frm.BtnPermissions.PerformClick()
        Stäng.Stop()
        Dim Rader = Status(Data, "logusers.txt")
        Kontroll(Rader.Contains("anna.f@example.com;" & SyncUser & ";Editor"), "shared calendar: " & Rader)
        Kontroll(Rader.Contains("bo.f@example.com;This Calendar is not shared;Editor"), "calendar not shared with the sync user: " & Rader)
    End Sub
End Module

' Unit checks of single sync helpers, run on state built by hand instead of through a whole sync.
' They cover the field comparison between a row in ListEP and a row in ListMS, the
' resource:EntryID pair string, the rebuilt data block of a note, the working-day count and the
' category lookup. Before each call the tests set the globals the helpers read (NamnKategori,
' gsSynka.User, gKeyID, Person, the two form lists).
Imports System.Windows.Forms
''' <summary>
''' The rules the sync rests on, where its runs don't reach every branch.
''' </summary>
Module RuleTests
    Public Sub CompareAllFieldsFindsWhatDiffers()
        InitieraPerson()
        ' Category index 1 is Service, so the Outlook row's category Service stands for filter
        ' value 1 on the SQL side.
        NamnKategori = {"", "Service"}
        ' EP columns 1-5 and 11-14; Outlook 1-4 and 8-11. Without DataToNote the row's own note is
        ' compared.
        Frm.ListEP.Items.Clear()
        Frm.ListEP.Items.Add(New ListViewItem({"", "2026-05-04", "2026-05-04", "0", "0", "Möte", "False", "X", "", "1", "ANNA", "Ring kunden", "0", "1", "0"}))
        Frm.ListMS.Items.Clear()
        Frm.ListMS.Items.Add(New ListViewItem({"", "2026-05-04", "2026-05-05", "True", "Möte", "", "X", "", "Ring kunden", "", "Service", "2"}))
        ' The Outlook row has its all-day flag True in column 3 and ends at the next day's date,
        ' yet that must compare equal to the single-day SQL row.
        Kontroll(Not CompareAllFields(0, 0), "an all-day event ends the next midnight: nothing differs")
        ' Busy status 2 in column 11 matches the SQL row; 3 must not.
        Frm.ListMS.Items(0).SubItems(11).Text = "3"
        Kontroll(CompareAllFields(0, 0), "out of office differs from a row that is not free")
        Frm.ListMS.Items(0).SubItems(11).Text = "2"
        ' With the all-day flag False, the same two dates are a timed appointment running into the
        ' next day, which the SQL row doesn't match.
        Frm.ListMS.Items(0).SubItems(3).Text = "False"
        Kontroll(CompareAllFields(0, 0), "a timed appointment ending the next day differs")
    End Sub

    Public Sub SparaEntryIDKoppladKeepsOtherResourcesPairs()
        gsSynka.User = "anna"
        gKeyID = "NY"
        ' Each row pairs a stored EntryID with the expected result. For user anna the pair ANNA:NY
        ' is put last, other resources' pairs are kept in order, an old ANNA pair is dropped, and
        ' text before the first ';' (GAMMAL) is dropped. Nothing gives just ";ANNA:NY;", and a
        ' string already ending in ANNA:NY comes back unchanged.
        Dim Fall(,) As String = {{Nothing, ";ANNA:NY;"}, {";BO:X;", ";BO:X;ANNA:NY;"}, {"GAMMAL;BO:X;", ";BO:X;ANNA:NY;"},
                                 {";ANNA:OLD;BO:X;", ";BO:X;ANNA:NY;"}, {";BO:X;ANNA:NY;", ";BO:X;ANNA:NY;"}}
        For i = 0 To Fall.GetLength(0) - 1
            Person.EntryID = Fall(i, 0)
            Lika(Fall(i, 1), SparaEntryIDKopplad(), "from " & Fall(i, 0))
        Next
    End Sub

    Public Sub SkrivDataToNoteRebuildsTheDataBlock()
        InitieraPerson()
        ' The three line breaks before [Kunddata] must shrink to the single blank line of Väntad,
        ' and the old block body is replaced.
        Person.Anteckning = "Ring kunden" & vbCrLf & vbCrLf & vbCrLf & "[Kunddata]" & vbCrLf & "gammalt"
        ' Entries are upper-cased and joined with ", ", and the "=x" entry doesn't appear in the
        ' result.
        Person.Resurser = ";anna;=x;bo;"
        ' Planned is in minutes: 120 shows as "2 h".
        Person.Planned = 120
        Dim Väntad = "Ring kunden" & vbCrLf & vbCrLf & "[Kunddata]" & vbCrLf & "Resurser: ANNA, BO" & vbCrLf & "Planerad tid: 2 h" & vbCrLf & "Info:" & vbCrLf
        Lika(Väntad, SkrivDataToNote(), "user text kept, data block rebuilt")
        Person.Anteckning = Väntad
        ' The output fed back in must come out identical, so repeated syncs don't grow the note.
        Lika(Väntad, SkrivDataToNote(), "run again on its own output")
    End Sub

    Public Sub WorkingDaysAndCategories()
        InitieraPerson()
        ' Walks forward to the next Saturday, so the test doesn't depend on today's weekday.
        Dim Lördag = Today.AddDays(1)
        Do While Lördag.DayOfWeek <> DayOfWeek.Saturday
            Lördag = Lördag.AddDays(1)
        Loop
        ' Saturday to Monday is 3 days, because a weekend start counts each day rather than
        ' working days only.
        Lika(3, BeräknaArbetsdagar(Lördag, Lördag.AddDays(2)), "a weekend start counts every day")
        Lika(0, BeräknaArbetsdagar(Lördag, Lördag.AddDays(-1)), "an end before the start")
        NamnKategori = {"", "Service", "", "Semester"}
        ' Semester is at index 3, and the lookup trims the text and ignores case.
        Lika(3, SökFilter(" SEMESTER "), "category text trimmed, any case")
        Lika(0, SökFilter(""), "no category")
        Lika(0, SökFilter("okänd"), "unknown category")
    End Sub
End Module

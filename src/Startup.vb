' Starts the sync program. Main reads path and connection values from tidplan.ini, checks a
' license file, then loads sync settings from either a local Access database or SQL Server,
' depending on AccessUsed. It then prepares the main form's list views and date window, fills the
' database combo box, and either shows the form or starts syncing directly. AvslutaPrg is the
' shared exit: it logs, records totals, may log out and ends the process, and Felkod tells it why.
' Module-level globals such as Licens, Settings, gsDBList and Felkod carry state between steps, so
' ReadFromINI must run before KollaLicens, which builds its path from gsPathData.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Module Startup


    <STAThread()>
    Sub Main()

        Application.EnableVisualStyles()
        ' Clears the first ten entries of sResult, so that array must already hold at least ten
        ' elements.
        Array.Clear(sResult, 0, 10)
        ' Must come first: KollaLicens uses gsPathData, LoadSettingsMDB uses gsPathDB, and Main
        ' branches on gsDBConn.AccessUsed, all set here.
        ReadFromINI()

        ' After this call Licens.Valid is false both when no file exists and when the checksum
        ' fails; Checkfel tells the two apart below.
        KollaLicens()
        If Licens.Valid Then
            If Not CBool(Licens.SyncPrg) Then
                MsgBox("There is no sync license in this license file.", MsgBoxStyle.Exclamation, "Sync Master")
                Felkod = 2
                ' AvslutaPrg ends with End, so after a failed check the process stops there and
                ' the following lines in Main do not run.
                AvslutaPrg()
            End If
            ' KollaLicens leaves Datum at the default Date, or sets it to midnight when the stored
            ' end date is unreadable; both equal #12:00:00 AM#, so either case lands here.
            If Licens.Datum = #12:00:00 AM# Then
                Felkod = 2
                MsgBox("End date is missing in license file.", MsgBoxStyle.Exclamation, "Sync Master")
                AvslutaPrg()
            Else
                ' Formatting Now as yyyy-MM-dd and converting back drops the time part, so a
                ' license that ends today still passes the comparison below.
                Dim dat As Date = Format(Now, "yyyy-MM-dd")
                If Licens.Datum < dat Then
                    Felkod = 2
                    MsgBox("Invalid license file.", MsgBoxStyle.Exclamation, "Sync Master")
                    AvslutaPrg()
                End If
            End If

        Else
            If Licens.Checkfel Then
                MsgBox("Checksum error in license file.", MsgBoxStyle.Exclamation, "Sync Master")
                Felkod = 1
            Else
                MsgBox("No license file found.", MsgBoxStyle.Exclamation, "Sync Master")
                Felkod = 5
            End If
            AvslutaPrg()
        End If
        ' Reached only when every license check has passed.
        Felkod = 0

        MemStatus = "0"
        giBehörighet = 4
        gsUserName = "AutoSynk"

        cnt = 0 ' Antal synkade poster totalt
        cntErr = 0 ' Antal fel totalt
        cntSynkTab = 0
        LogStart = Now

        ' AccessUsed is 1 when the INI value is 1 or "true"; any other value selects the SQL
        ' Server settings.
        If gsDBConn.AccessUsed = 1 Then
            LoadSettingsMDB()
        Else
            LoadEPSettings()
        End If
        LoadData()

        ' gsDBList stays Nothing when no tblDBSynk row was read; otherwise the first database
        ' becomes both the default schema and the combo selection.
        If gsDBList Is Nothing Then
            gsSchema = ""
        Else
            With frmMain.CboDatabas.Items
                .Clear()
                For i As Integer = 0 To gsDBList.Count - 1
                    .Add(gsDBList(i))
                Next i
            End With
            frmMain.CboDatabas.SelectedIndex = 0
            gsSchema = gsDBList(0)
        End If


        ' These values from HämtaSetup16 replace the 16 and 32 defaults that LoadSettingsMDB
        ' assigns.
        Settings.ArbTidStart = HämtaSetup16("ArbTidStart")
        Settings.ArbTidSlut = HämtaSetup16("ArbTidSlut")
        Settings.TimPerDag = 8

        ' With VisaPrg on, the form is shown modally and syncing is left to it; otherwise syncing
        ' starts at once without a window.
        If Settings.VisaPrg Then
            frmMain.ShowDialog()
        Else
            StartSynk()
        End If


    End Sub
    ''' <summary>
    ''' Reads values from tidplan.ini next to the executable. HämtaINI writes any missing key back
    ''' with its default, so the file gains entries on first run. An exception is logged and leaves
    ''' the later values unread.
    ''' </summary>
    Public Sub ReadFromINI()

        Try
            Dim sAccessUsed As String
            gsPathData = HämtaINI(Application.StartupPath & "\tidplan.ini", "Databas", "Path", Application.StartupPath)
            ' Removes one trailing backslash so that a path ending in a separator does not get a
            ' doubled one before Databas.
            If gsPathData.Substring(gsPathData.Length - 1, 1) = "\" Then gsPathData = gsPathData.Substring(0, gsPathData.Length - 1) ' Ta bort "\" sist i strängen
            If gsPathData.Substring(gsPathData.Length - 1, 1) = "\" Then
                gsPathDB = gsPathData & "Databas"
            Else
                gsPathDB = gsPathData & "\Databas"
            End If
            gsDBConn.Provider = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Provider", "SQLOLEDB")
            gsDBConn.Servername = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "ServerName", "dbserver.example\SQLEXPRESS")


            gsDBConn.Authentication = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Authentication", "0")

            gsDBConn.Username = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Username", "")

            gsDBConn.Password = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "Password", "")

            sAccessUsed = HämtaINI(Application.StartupPath & "\tidplan.ini", "Connection", "AccessUsed", "0")
            ' The value may be "true" or a number; a number string is assigned as it is and
            ' converted by late binding under Option Strict Off.
            If sAccessUsed.ToLower = "true" Then
                gsDBConn.AccessUsed = 1
            Else
                gsDBConn.AccessUsed = sAccessUsed
            End If


        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "ReadFromINI")
        End Try

    End Sub
    ''' <summary>
    ''' Reads the databases to sync and the sync options from SQL Server through ConnEP. Each
    ''' tblSetSynk row overwrites Settings, so the last row read wins. Text fields are joined with
    ''' "" so DBNull becomes an empty string, and Val then turns empty or numeric text into a
    ''' number, giving 0 for empty.
    ''' </summary>
    Private Sub LoadEPSettings()

        ' Läs inställningar till objektet Settings

        Dim RsSetup As SqlClient.SqlDataReader = Nothing
        Dim IxBack As Integer = 0

        Try
            ConnectToDB_EP() ' Loggar in
            If ConnEP.State = ConnectionState.Closed Then ConnEP.Open()
            If ConnEP.State = ConnectionState.Open Then

                ' Databaser att synka mellan
                myCmd = ConnEP.CreateCommand
                myCmd.CommandText = "SELECT [Databas] FROM [tblDBSynk]"
                RsSetup = myCmd.ExecuteReader
                If RsSetup.HasRows = True Then
                    Do While RsSetup.Read()
                        ' Grows the array by one element per row: after three rows gsDBList holds
                        ' indexes 0 to 2.
                        ReDim Preserve gsDBList(IxBack)
                        gsDBList(IxBack) = RsSetup![Databas]
                        IxBack += 1
                    Loop
                End If
                RsSetup.Close()

                myCmd = ConnEP.CreateCommand
                myCmd.CommandText = "SELECT * FROM [tblSetSynk]"
                RsSetup = myCmd.ExecuteReader
                Do While RsSetup.Read()

                    Settings.KatSynka = RsSetup![KatSynka] & ""
                    Settings.KatExcept = RsSetup![KatExcept] & ""
                    Settings.DataToNote = RsSetup![DataToNote]
                    Settings.DescToNote = RsSetup![DescToNote]

                    Settings.BusyStatus1 = Val(RsSetup![BusyStatus1] & "")
                    Settings.BusyStatus2 = Val(RsSetup![BusyStatus2] & "")
                    Settings.SyncDuration = RsSetup![Duration]
                    Settings.LogOutlook = RsSetup![VisaLog]

                    Settings.VisaPrg = RsSetup![VisaPrg]
                    Settings.DelOutlook = RsSetup![DelOutlook]
                    Settings.TypAuth = Val(RsSetup![TypAuth] & "")
                    Settings.UserSynk = RsSetup![Admin] & ""
                    Settings.AliasSynk = RsSetup![AdminSynk] & ""
                    ' The stored password is decoded by DeKrypteraKodPass before it is kept in
                    ' Settings.
                    Settings.PassWLSynk = DeKrypteraKodPass(RsSetup![Password] & "")
                    Settings.ClientID = RsSetup![ClientID] & ""
                    Settings.TenantID = RsSetup![TenantID] & ""
                    Settings.Profilnamn = RsSetup![Profilnamn] & ""
                    Settings.OneWay = RsSetup![OneWay]

                Loop

                RsSetup.Close()

            End If
            ConnEP.Close()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "LoadEPSettings")
        Finally
            ' Runs on both success and failure, so the reader and connection are closed even when
            ' a column read throws partway through.
            If RsSetup IsNot Nothing Then RsSetup.Close()
            If ConnEP IsNot Nothing Then ConnEP.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Performs the same settings load against Tidplan.mdb in gsPathDB through the Jet OLE DB
    ''' provider. Unlike LoadEPSettings, only the first tblSetSynk row is read, and the BusyStatus
    ''' values are assigned without Val.
    ''' </summary>
    Private Sub LoadSettingsMDB()

        ' Läs inställningar till objektet Settings
        Dim AdoCommand As New OleDbCommand
        Dim AdoConnection As OleDbConnection
        Dim AdoReader As OleDbDataReader = Nothing
        Dim SQL As String
        Dim IxBack As Integer = 0
        gsDBConn.Provider2 = "Microsoft.Jet.OLEDB.4.0"

        ' Working-hour defaults; Main later overwrites start and end with values from
        ' HämtaSetup16.
        Settings.ArbTidStart = 16
        Settings.ArbTidSlut = 32
        Settings.TimPerDag = 8
        Try
            AdoConnection = New OleDbConnection
            AdoConnection.ConnectionString = "Provider=" & gsDBConn.Provider2 & ";Data Source=" & gsPathDB & "\Tidplan.mdb"
            AdoConnection.Open()

            If AdoConnection.State = ConnectionState.Open Then

                ' Databaser att synka mellan
                SQL = "SELECT [Databas] FROM [tblDBSynk]"
                AdoCommand = New OleDbCommand(SQL, AdoConnection)
                AdoReader = AdoCommand.ExecuteReader()
                Do While AdoReader.Read()
                    ReDim Preserve gsDBList(IxBack)
                    gsDBList(IxBack) = AdoReader![Databas]
                    IxBack += 1
                Loop
                AdoReader.Close()

                ' Inställningar
                SQL = "SELECT * FROM [tblSetSynk]"
                AdoCommand = New OleDbCommand(SQL, AdoConnection)
                AdoReader = AdoCommand.ExecuteReader()
                If AdoReader.Read() Then
                    Settings.KatSynka = AdoReader![KatSynka] & ""
                    Settings.KatExcept = AdoReader![KatExcept] & ""
                    Settings.DataToNote = AdoReader![DataToNote]
                    Settings.DescToNote = AdoReader![DescToNote]

                    Settings.BusyStatus1 = AdoReader![BusyStatus1]
                    Settings.BusyStatus2 = AdoReader![BusyStatus2]
                    Settings.SyncDuration = AdoReader![Duration]
                    Settings.LogOutlook = AdoReader![VisaLog]

                    Settings.VisaPrg = AdoReader![VisaPrg]
                    Settings.DelOutlook = AdoReader![DelOutlook]
                    Settings.TypAuth = Val(AdoReader![TypAuth] & "")
                    Settings.UserSynk = AdoReader![Admin] & ""
                    Settings.PassWLSynk = DeKrypteraKodPass(AdoReader![Password] & "")
                    Settings.ClientID = AdoReader![ClientID] & ""
                    Settings.TenantID = AdoReader![TenantID] & ""
                    Settings.Profilnamn = AdoReader![Profilnamn] & ""
                    Settings.OneWay = AdoReader![OneWay]

                End If
                AdoReader.Close()

            End If
            AdoConnection.Close()
        Catch ex As Exception
            LogERR("Error=" & ex.HResult, ex.Message, "LoadSettingsMDB")
            ' For this error code, the exception message is taken as the name of a missing column
            ' and added to tblSetSynk as a nullable SMALLINT on a fresh connection. The load is
            ' not retried, so Settings keeps only what was assigned before the error.
            If ex.HResult = -2146233080 Then ' Option saknas
                AdoReader.Close()
                AdoConnection.Close()

                AdoConnection = New OleDbConnection
                AdoConnection.ConnectionString = "Provider=" & gsDBConn.Provider2 & ";Data Source=" & gsPathDB & "\Tidplan.mdb"
                AdoConnection.Open()

                ' The name is used only when it contains no square brackets, since it is placed
                ' inside brackets in the ALTER TABLE text.
                If ex.Message.IndexOfAny("[]".ToCharArray()) < 0 Then
                    SQL = "ALTER TABLE [tblSetSynk] ADD [" & ex.Message & "] SMALLINT NULL"
                    AdoCommand = New OleDbCommand(SQL, AdoConnection)
                    AdoCommand.ExecuteNonQuery()
                End If
                AdoConnection.Close()

            End If

        End Try

    End Sub
    ''' <summary>
    ''' Reverses the stored password encoding one character at a time: each character code is
    ''' reduced by 5 plus its 1-based position. For example, code 80 in position 3 becomes code 72.
    ''' An empty input returns an empty string.
    ''' </summary>
    Public Function DeKrypteraKodPass(ByVal INData As String) As String
        ' Krypterad text till klartext i variabeln INData
        Dim sCode As Integer
        Dim sUtData As String = ""
        Dim iLen, I As Integer

        iLen = Len(INData)
        For I = 1 To iLen
            sCode = Asc(Mid(INData, I, 1)) - 5 - I
            sUtData = sUtData & Chr(sCode)
        Next

        DeKrypteraKodPass = sUtData

    End Function
    ''' <summary>
    ''' Builds the column layouts of the three list views and sets the sync date window. Columns of
    ''' width 0 are hidden but can still hold per-row data addressed by column index, so the order
    ''' of the Columns.Add calls fixes those indexes.
    ''' </summary>
    Private Sub LoadData()
        ' Lägg ListColumnHeads på listViewn

        With frmMain.ListEP
            .Items.Clear() ' Rensar listan först

            .SmallImageList = frmMain.ImageList1

            .Columns.Add("", 20)
            .Columns.Add("Start", 120)
            .Columns.Add("End", 0)
            .Columns.Add("Startkl", 0)
            .Columns.Add("Slutkl", 0)
            .Columns.Add("Taskname", 295)
            .Columns.Add("Deleted", 0)
            .Columns.Add("EntryID", 0)
            .Columns.Add("LastModTime", 120)
            .Columns.Add("PostID", 0)
            .Columns.Add("Tabell", 0)
            .Columns.Add("Anteckningar", 0)
            .Columns.Add("Projekt", 0)
            .Columns.Add("Kategori", 0)
            .Columns.Add("Frånvaro", 0)
            .Columns.Add("Dokref", 0)
            .Columns.Add("Larmkl", 0)
            .Columns.Add("Planned", 0)
            .Columns.Add("PlanModify", 0)
            .Columns.Add("Resurser", 0)
            .Columns.Add("Låst", 0)

            .GridLines = True
        End With

        With frmMain.ListMS
            .Items.Clear() ' Rensar listan först

            .SmallImageList = frmMain.ImageList1
            .Columns.Add("", 20)
            .Columns.Add("Start", 120)
            .Columns.Add("End", 0)
            .Columns.Add("Allday", 0)
            .Columns.Add("Taskname", 295)
            .Columns.Add("Deleted", 0)
            .Columns.Add("EntryID", 0)
            .Columns.Add("LastModTime", 120)
            .Columns.Add("Anteckningar", 0)
            .Columns.Add("Plats", 0)
            .Columns.Add("Kategori", 0)
            .Columns.Add("Busy", 0)

            .GridLines = True
        End With

        ' ListView3
        With frmMain.ListView3
            .Items.Clear() ' Rensar listan först
            .SmallImageList = frmMain.ImageList1
            .Columns.Add("", 20)
            .Columns.Add("Start", 120)
            .Columns.Add("End", 120)
            .Columns.Add("Time", 100)
            .Columns.Add("Kalender", 400)
            .Columns.Add("Status", 400)
            .GridLines = True
            ' Index 3 is the Time column added above.
            .Columns.Item(3).TextAlign = HorizontalAlignment.Right

        End With

        With frmMain.ProgressBar1
            .Minimum = 0
            .Maximum = 100
            .Value = 0
        End With


        ' Hämta tidsintervallet (period från-till)
        DateFrom = Format(Now, "yyyy-MM-dd")
        ' The window starts one month before today and spans SyncDuration + 1 months from there.
        ' With SyncDuration 2, DateFrom is one month back and DateTo is two months ahead.
        DateFrom = DateAdd("m", -1, DateFrom)
        DateTo = DateAdd("m", Settings.SyncDuration + 1, DateFrom)

    End Sub
    ''' <summary>
    ''' Acts as the program's exit: logs the end, writes a summary, hides the form and ends the
    ''' process with End. Felkod decides the logged times and whether logout runs.
    ''' </summary>
    Public Sub AvslutaPrg()

        ' Via webOutlook logout (Delegerad behörighet)
        Try

            gStatus = Str(Felkod)
            Dim SlutTid As Date = Now
            ' If MemStatus is still empty, the exit code text becomes the logged status.
            If MemStatus = Nothing Then MemStatus = gStatus
            cntSynkTab = AntalSynkade()

            LogSynk("---", "======================================  End program", 0, "")

            ' Codes 1 to 5 log both start and end as now. Codes 0 and 6 to 8 take the start time
            ' from HämtaStarttid.
            Select Case Felkod

                Case 0 ' Allt ok, slutsynk klar
                    LogStart = HämtaStarttid()
                Case 1 To 5 ' Allt ej OK
                    LogStart = Now
                    SlutTid = Now

                Case 6 To 8
                    LogStart = HämtaStarttid()
            End Select

            ' The LogAll summary is skipped when OneUserOnly is set.
            If Not OneUserOnly Then
                LogAll(LogStart, SlutTid, cntSynkTab, MemStatus, cntErr, cntAll)
            End If

            If Settings.VisaPrg Then
                ' Keeps the visible form on screen for five seconds before hiding it.
                Sleep(5000)
                frmMain.Hide()
            End If

            ' Codes 1, 2 and 5 are the license failures raised in Main, so logout runs only for
            ' other codes, and only when TypAuth is 0.
            Select Case Felkod
                Case 1 To 2, 5
                Case Else
                    If Settings.TypAuth = 0 Then
                        Program.LogoutAsync()
                    End If
            End Select
            End

        Catch ex As Exception
            ' An exception raised before End is logged here, and AvslutaPrg then returns to its
            ' caller.
            LogERR("Error=" & ex.HResult, ex.Message, "AvslutaPrg")
        End Try

    End Sub
    ''' <summary>
    ''' Looks for winep6.dat first in gsPathData and then in the startup folder, checks its checksum
    ''' and decodes its fields into Licens. Main relies on the Valid, Checkfel, SyncPrg and Datum
    ''' values set here.
    ''' </summary>
    Public Sub KollaLicens()

        Dim sTempTM, sBin, sTest, sTempDateTime As String
        Dim iLen As Short
        Dim iTotalt, sTempStr As Integer
        Dim KodX, Utdat As String
        Dim I, Tal As Integer
        sTempTM = ""

        Dim FileNamn As String
        FileNamn = gsPathData
        If FileNamn.Substring(FileNamn.Length - 1, 1) = "\" Then
            FileNamn = FileNamn & "winep6.dat"
        Else
            FileNamn = FileNamn & "\winep6.dat"
        End If

        ' All license fields are reset first, so a failed or partial read leaves Datum at the
        ' default Date and SyncPrg false.
        Licens.SyncPrg = False
        Licens.NoTab = 0
        Licens.Valid = False
        Licens.Datum = Nothing
        Licens.Checkfel = False

        Licens.Valid = False
        If Dir(FileNamn) <> "" Then
            Licens.Valid = True
        Else
            If Right(Application.StartupPath, 1) = "\" Then
                FileNamn = Application.StartupPath & "winep6.dat"
            Else
                FileNamn = Application.StartupPath & "\winep6.dat"
            End If
            If Dir(FileNamn) <> "" Then
                Licens.Valid = True
            Else
                Licens.Valid = False
            End If
        End If


        If Licens.Valid Then
            ' Hämta filen

            Dim iFileNoX As Short
            iFileNoX = FreeFile()
            Call FileOpen(iFileNoX, FileNamn, OpenMode.Input, OpenAccess.Read)
            ' Only the first line of the file is read; it holds hex-encoded fields followed by a
            ' 10-character checksum.
            sTempTM = LineInput(iFileNoX)
            FileClose(iFileNoX)

            Utdat = Right(sTempTM, 10) ' ta resten på raden (Kontrollsumma)

            ' A line of 10 characters or fewer has no data before the checksum and counts as a
            ' checksum error.
            If Len(sTempTM) > 10 Then
                sTempTM = Mid(sTempTM, 1, Len(sTempTM) - 10)

                iTotalt = 0
                ' Sums the data as two-character hex values. For data "0A1F" the total is 10 + 31
                ' = 41, and StringToHex of that total must equal the stored 10 characters.
                For I = 1 To Len(sTempTM) Step 2
                    Tal = HexToDec(Mid(sTempTM, I, 2))
                    iTotalt = iTotalt + Tal
                Next I

                If StringToHex(iTotalt) <> Utdat Then
                    Licens.Checkfel = True
                    Licens.Valid = False
                End If
            Else
                Licens.Checkfel = True
                Licens.Valid = False
            End If
        End If

        ' Kompilera licensobjektet
        If Licens.Valid = True Then
            ' Namnet
            ' -----------------
            ' Kund
            KodX = ""
            ' Each field is length-prefixed: the first two characters give the data length in
            ' decimal, and the field spans that length plus 2. With prefix "08", the field is the
            ' first 10 characters and the next field starts at position 11.
            sBin = Mid(sTempTM, 1, CDbl(Left(sTempTM, 2)) + 2) ' bin till string
            KodX = Rutiner.HexToString(sBin) ' hex till bin
            KodX = HexToCha(KodX) ' bin till strin
            Licens.Kund = KodX
            '----------------------------------

            ' Channel support
            ' Bocka bort två tecken för stringen, [1 tecken] (aaCU) & längdangivelsen, [1 tecken] (08), "0X1"
            ' Kolla sista tecknet TRUE eller FALSE
            '---------------
            ' MAPI support
            ' -----------------
            sTempTM = Mid(sTempTM, CDbl(Left(sTempTM, 2)) + 3, Len(sTempTM))
            ' Together with the line above, these advance past the name field read earlier and the
            ' three fields after it; each step jumps past one prefix and its data.
            sTempTM = Mid(sTempTM, CDbl(Left(sTempTM, 2)) + 3, Len(sTempTM))
            sTempTM = Mid(sTempTM, CDbl(Left(sTempTM, 2)) + 3, Len(sTempTM))
            sTempTM = Mid(sTempTM, CDbl(Left(sTempTM, 2)) + 3, Len(sTempTM))

            ' SyncPrg
            ' -----------------
            If Len(sTempTM) > 0 Then
                ' SyncPrg counts as licensed only when the decoded text is TRUE, in any letter
                ' case; otherwise the sub returns with NoTab 0 and Datum unset.
                If UCase(HexToCha(HexToString(Mid(sTempTM, 1, CDbl(Left(sTempTM, 2)) + 2)))) = "TRUE" Then
                    Licens.SyncPrg = True
                Else
                    Licens.SyncPrg = False
                    Exit Sub
                End If
                sTempTM = Mid(sTempTM, CDbl(Left(sTempTM, 2)) + 3, Len(sTempTM))

                ' NoTab
                ' -----------------
                KodX = ""
                sBin = Mid(sTempTM, 1, CDbl(Left(sTempTM, 2)) + 2) ' bin till string
                KodX = HexToString(sBin) ' hex till bin
                KodX = HexToCha(KodX) ' bin till strin
                ' The stored number is offset by 1000, so a decoded "1025" gives NoTab 25.
                Licens.NoTab = KodX - 1000
                sTempTM = Mid(sTempTM, CDbl(Left(sTempTM, 2)) + 3, Len(sTempTM))

                ' Slutdatum
                ' -----------------
                KodX = ""
                sBin = Mid(sTempTM, 1, CDbl(Left(sTempTM, 2)) + 2) ' bin till string
                KodX = HexToString(sBin) ' hex till bin
                KodX = HexToCha(KodX) ' bin till strin
                ' An unreadable end date becomes midnight, which Main treats the same as a missing
                ' date.
                If IsDate(KodX) Then
                    Licens.Datum = KodX
                Else
                    Licens.Datum = "00:00:00"
                End If
            End If ' Len(sTempTM) > 0

            If Licens.Checkfel Then
                Felkod = 1
                Exit Sub
            End If

        End If ' Licens.Valid = True

    End Sub

    ''' <summary>
    ''' Reads one key from an INI file through GetPrivateProfileString into a 255-character buffer
    ''' and returns the text up to the first null character. An empty or missing value shows as a
    ''' leading null; the function then writes the trimmed default into the file, so later reads
    ''' find it, and returns DefaultText untrimmed.
    ''' </summary>
    Public Function HämtaINI(ByVal Filnamn As String, ByVal Section As String, ByVal Sökord As String, ByVal DefaultText As String) As String

        Dim sTemp, Retur As String
        Dim sBuff As String
        Dim I As Integer
        sTemp = ""
        ' Values longer than this buffer are cut to its size.
        sBuff = Space(255)
        Call GetPrivateProfileString(Section, Sökord, sTemp, sBuff, Len(sBuff), Filnamn) ' Satt i modul 
        If Left(sBuff, 1) = Chr(0) Then
            sTemp = Trim(DefaultText)
            Call WritePrivateProfileString(Section, Sökord, sTemp, Filnamn) ' Satt i modul 
            Retur = DefaultText
        Else
            I = InStr(1, sBuff, Chr(0))
            Retur = Left(sBuff, I - 1)
        End If
        HämtaINI = Retur
    End Function


End Module

''' <summary>
''' Jobs 1 and 2: the start (tidplan.ini, the licence check) and the settings load.
''' </summary>
Module StartTests
    ''' <summary>
    ''' The ini holds only a CONNECTION section, with the servername key in lower case and spaces
    ''' around it, to show that the key is matched and the value trimmed.
    ''' </summary>
    Public Sub FirstStartWritesIniDefaultsAndReadsEditedValues()
        File.WriteAllText(Bas & "tidplan.ini", "[CONNECTION]" & vbCrLf & " servername = 127.0.0.1," & Port & vbCrLf & "Authentication=1" & vbCrLf)
        ReadFromINI()
        Lika("127.0.0.1," & Port, gsDBConn.Servername, "ServerName edited by hand")
        Lika(1, gsDBConn.Authentication, "Authentication")
        ' Path is absent from the file, so ReadFromINI falls back to the program's folder and
        ' writes that value back.
        Lika(Windows.Forms.Application.StartupPath, gsPathData, "Path defaults to the program's folder")
        Dim Text = File.ReadAllText(Bas & "tidplan.ini")
        Kontroll(Text.Contains("Path=" & Windows.Forms.Application.StartupPath) And Text.Contains("Provider=SQLOLEDB") And Text.Contains("AccessUsed=0"), "missing keys written with their defaults: " & Text)
    End Sub

    Public Sub LicenceCheckRefusesWithoutFileAndOnWrongChecksum()
        ' Ini gives the data folder; winep6.dat isn't written there yet.
        Dim Data = Ini()
        ReadFromINI()
        KollaLicens()
        ' A missing file must leave Checkfel False, so it stays distinct from a checksum failure.
        Kontroll(Not Licens.Valid And Not Licens.Checkfel, "without winep6.dat: not valid, no checksum error (No license file found)")
        ' Data 04 41 42 43 44 sums to 270, whose checksum is 323730; the file says 3132333435.
        File.WriteAllText(Path.Combine(Data, "winep6.dat"), "0441424344" & "3132333435" & vbCrLf)
        KollaLicens()
        Kontroll(Not Licens.Valid And Licens.Checkfel, "wrong checksum: Checksum error in license file")
        ' The checksum is the byte sum of the data field passed through StringToHex, and it is
        ' compared with the file's trailing field.
        Lika("323730", StringToHex(HexToDec("04") + HexToDec("41") + HexToDec("42") + HexToDec("43") + HexToDec("44")), "checksum of the data")
        Lika("ABCD", HexToCha(HexToString("0841424344")), "a field read as text")
    End Sub

    Public Sub SettingsLoadAndMissingSetupColumnIsAdded()
        Ini()
        Inställningar(0, "INST", "INST2")
        Planering("INST", "ANNA")
        ' tblSetup is recreated with ArbTidSlut as its only column (value 32), so the settings
        ' load meets absent columns.
        Sql("INST", "DROP TABLE [tblSetup]")
        Sql("INST", "CREATE TABLE [tblSetup] ([ArbTidSlut] SMALLINT NULL)")
        Sql("INST", "INSERT INTO [tblSetup] ([ArbTidSlut]) VALUES (32)")
        BakomLicensen(10)
        Lika("INST,INST2", String.Join(",", gsDBList), "databases from tblDBSynk")
        Lika(SyncUser, Settings.UserSynk, "Admin from tblSetSynk")
        Lika(1, Settings.TypAuth, "TypAuth")
        Lika(Today.AddMonths(-1), DateFrom, "date window from a month back")
        Lika(32, Settings.ArbTidSlut, "ArbTidSlut from tblSetup")
        ' ArbTidStart reads as 0 instead of failing.
        Lika(0, Settings.ArbTidStart, "a column that tblSetup lacks reads as 0")
        ' A DBNull result rather than an error shows that the column now exists, empty.
        Kontroll(IsDBNull(Sql("INST", "SELECT [ArbTidStart] FROM [tblSetup]")), "HämtaSetup16 added the missing column")
        ' Called with a column name, HämtaSetup16 adds the column and stores 1 in it.
        HämtaSetup16("HelaDagen")
        Lika(1, Sql("INST", "SELECT [HelaDagen] FROM [tblSetup]"), "a missing HelaDagen is added and set")
    End Sub
End Module

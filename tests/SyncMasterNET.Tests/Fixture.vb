Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Reflection
Imports System.Text
''' <summary>
''' What the tests stand on: the databases of the SQL Server stand-in, the mailbox store beside
''' the test program, tidplan.ini, and the start behind the licence check as Main goes on.
''' </summary>
Module Fixture
    Public Port As String
    Public ReadOnly Bas As String = AppDomain.CurrentDomain.BaseDirectory
    Public Const SyncUser As String = "sync@example.com"

    Public Function Frm() As frmMain
        Return My.MyProject.Forms.frmMain
    End Function

    ''' <summary>
    ''' Runs one statement on a database ("" is the settings database); values go in as @p0, @p1...
    ''' A SELECT gives its first value, anything else its row count.
    ''' </summary>
    Public Function Sql(ByVal Databas As String, ByVal Text As String, ParamArray Värden() As Object) As Object
        Using c As New SqlConnection("Data Source=127.0.0.1," & Port & ";User ID=sa;Password=test" & If(Databas = "", "", ";Initial Catalog=" & Databas))
            c.Open()
            Dim cmd = c.CreateCommand()
            cmd.CommandText = Text
            For i = 0 To Värden.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(Värden(i), DBNull.Value))
            Next
            If Text.StartsWith("SELECT") Then Return cmd.ExecuteScalar()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' A new planning database with the users' resource tables, copied from schema.sql's [RESURS].
    ''' </summary>
    Public Sub Planering(ByVal Databas As String, ParamArray Tabeller() As String)
        Dim Schema = File.ReadAllText(Path.Combine(Bas, "../../../../../sql/schema.sql"))
        Dim i = Schema.IndexOf("CREATE TABLE [RESURS]")
        Dim Resurs = Schema.Substring(i, Schema.IndexOf(");", i) + 2 - i)
        For Each t In Tabeller
            Sql(Databas, Resurs.Replace("[RESURS]", "[" & t & "]"))
        Next
        Sql(Databas, "INSERT INTO [tblSetup] ([ArbTidStart],[ArbTidSlut]) VALUES (16, 32)")
        Sql(Databas, "INSERT INTO [tblFilter] ([Filternr],[Filternamn],[SetLedig]) VALUES (1, 'Service', 0)")
        Sql(Databas, "INSERT INTO [tblFilter] ([Filternr],[Filternamn],[SetLedig]) VALUES (3, 'Semester', 1)")
    End Sub

    Public Sub Användare(ByVal Databas As String, ByVal PostID As Integer, ByVal Tabell As String, ByVal Exchange As String)
        Sql(Databas, "INSERT INTO [tblEpost] ([PostID],[Tabell],[Exchange],[Sync]) VALUES (@p0, @p1, @p2, 1)", PostID, Tabell, Exchange)
    End Sub

    Public Sub Bokning(ByVal Databas As String, ByVal Tabell As String, ByVal PostID As Integer, ByVal Text As String, ByVal Start As Date, ByVal Slut As Date,
                       Optional ByVal EntryID As String = Nothing, Optional ByVal Ändrad As Object = Nothing, Optional ByVal Resurser As String = Nothing, Optional ByVal Deleted As Boolean = False)
        Sql(Databas, "INSERT INTO [" & Tabell & "] ([PostID],[Text],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[EntryID],[Created],[CreatedTime],[LastModified],[LastModTime],[Resurser],[Deleted]) " &
            "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 'TEST', @p7, 'TEST', @p8, @p9, @p10)",
            PostID, Text, Start.Date, Slut.Date, CInt(Format(Start, "HHmm")), CInt(Format(Slut, "HHmm")), EntryID, Now.AddDays(-2), Ändrad, Resurser, Deleted)
    End Sub

    Public Function Fält(ByVal Databas As String, ByVal Tabell As String, ByVal PostID As Integer, ByVal Kolumn As String) As Object
        Return Sql(Databas, "SELECT [" & Kolumn & "] FROM [" & Tabell & "] WHERE [PostID]=@p0", PostID)
    End Function

    ''' <summary>
    ''' The sync settings in the settings database, with the databases to sync.
    ''' </summary>
    Public Sub Inställningar(ByVal VisaPrg As Integer, ParamArray Databaser() As String)
        Sql("", "DELETE FROM [tblDBSynk]")
        Sql("", "DELETE FROM [tblSetSynk]")
        For Each d In Databaser
            Sql("", "INSERT INTO [tblDBSynk] ([Databas]) VALUES (@p0)", d)
        Next
        Sql("", "INSERT INTO [tblSetSynk] ([KatSynka],[KatExcept],[BusyStatus1],[BusyStatus2],[Duration],[VisaPrg],[DelOutlook],[TypAuth],[Admin],[AdminSynk],[Password]) " &
            "VALUES ('', '', 1, 1, 2, @p0, 1, 1, @p1, '', '')", VisaPrg, SyncUser)
    End Sub

    ''' <summary>
    ''' tidplan.ini beside the program, pointing at the stand-in and at a fresh data folder.
    ''' </summary>
    Public Function Ini() As String
        Dim Data = Path.Combine(Path.GetTempPath(), "syncmaster-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Data)
        File.WriteAllText(Bas & "tidplan.ini", "[Databas]" & vbCrLf & "Path=" & Data & vbCrLf & "[Connection]" & vbCrLf &
                          "ServerName=127.0.0.1," & Port & vbCrLf & "Authentication=1" & vbCrLf & "Username=sa" & vbCrLf & "Password=test" & vbCrLf)
        Return Data
    End Function

    ''' <summary>
    ''' A mailbox of the store, with the sync user's permission and one old item in Deleted Items.
    ''' </summary>
    Public Sub Brevlåda(ByVal Adress As String, ByVal Behörig As String, ParamArray Möten() As XElement)
        Directory.CreateDirectory(Bas & "mailboxes")
        Dim Doc = <Mailbox>
                      <Calendar>
                          <Permission User=<%= Behörig %> Level="Editor" ReadItems="3" EditItems="2" DeleteItems="2" CanCreateItems="true"/>
                          <%= Möten %>
                      </Calendar>
                      <DeletedItems><Appointment Id="gammal"><Subject>Gammal</Subject></Appointment></DeletedItems>
                  </Mailbox>
        Doc.Save(Bas & "mailboxes/" & Adress & ".xml")
    End Sub

    Public Function Möte(ByVal Id As String, ByVal Ämne As String, ByVal Start As Date, ByVal Slut As Date, ByVal Ändrad As Date,
                         Optional ByVal Heldag As Boolean = False, Optional ByVal Plats As String = Nothing, Optional ByVal Kategori As String = Nothing) As XElement
        Return <Appointment Id=<%= Id %>>
                   <Subject><%= Ämne %></Subject>
                   <Start><%= Format(Start, "yyyy-MM-ddTHH:mm:ss") %></Start>
                   <End><%= Format(Slut, "yyyy-MM-ddTHH:mm:ss") %></End>
                   <IsAllDayEvent><%= Heldag %></IsAllDayEvent>
                   <%= If(Plats Is Nothing, Nothing, <Location><%= Plats %></Location>) %>
                   <%= If(Kategori Is Nothing, Nothing, <Categories><Category><%= Kategori %></Category></Categories>) %>
                   <LastModifiedTime><%= Format(Ändrad, "yyyy-MM-ddTHH:mm:ss") %></LastModifiedTime>
               </Appointment>
    End Function

    ''' <summary>
    ''' The calendar's appointments in the store.
    ''' </summary>
    Public Function Kalender(ByVal Adress As String) As List(Of XElement)
        Return XDocument.Load(Bas & "mailboxes/" & Adress & ".xml").Root.Element("Calendar").Elements("Appointment").ToList()
    End Function

    ''' <summary>
    ''' The hex entry id that the store gives an appointment.
    ''' </summary>
    Public Function HexId(ByVal Adress As String, ByVal Id As String) As String
        Return BitConverter.ToString(Encoding.UTF8.GetBytes(Adress & ":" & Id)).Replace("-", "")
    End Function

    Public Function Status(ByVal Data As String, ByVal Fil As String) As String
        Dim f = Path.Combine(Data, "status", Fil)
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    ''' <summary>
    ''' Behind the licence check: what KollaLicens sets when it passes, then Main's steps up to the
    ''' window or the unattended sync.
    ''' </summary>
    Public Sub BakomLicensen(ByVal NoTab As Integer)
        ReadFromINI()
        Licens.Valid = True
        Licens.SyncPrg = "True"
        Licens.NoTab = NoTab
        Licens.Datum = Today.AddYears(1)
        Felkod = 0
        MemStatus = "0"
        giBehörighet = 4
        gsUserName = "AutoSynk"
        cnt = 0
        cntErr = 0
        cntSynkTab = 0
        LogStart = Now
        GetType(Startup).GetMethod("LoadEPSettings", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        GetType(Startup).GetMethod("LoadData", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        Frm.CboDatabas.Items.Clear()
        Frm.CboDatabas.Items.AddRange(gsDBList)
        Frm.CboDatabas.SelectedIndex = 0
        gsSchema = gsDBList(0)
        Settings.ArbTidStart = HämtaSetup16("ArbTidStart")
        Settings.ArbTidSlut = HämtaSetup16("ArbTidSlut")
        Settings.TimPerDag = 8
    End Sub

    ''' <summary>
    ''' The child process: a whole unattended sync ("synk"), or START SYNC for the first user in the
    ''' window ("fönster"). Both end in AvslutaPrg.
    ''' </summary>
    Public Sub Barn(ByVal Läge As String, ByVal NoTab As Integer)
        BakomLicensen(NoTab)
        If Läge = "synk" Then
            StartSynk()
        Else
            Frm.Show()
            Frm.CboUsers.SelectedIndex = 1
            Frm.BtnStart.PerformClick()
        End If
    End Sub

    Public Sub KörBarn(ByVal Läge As String, ByVal NoTab As Integer)
        Dim Info As New ProcessStartInfo("mono", """" & Assembly.GetExecutingAssembly().Location & """ " & Port & " child " & Läge & " " & NoTab)
        Info.UseShellExecute = False
        Using p = Process.Start(Info)
            If Not p.WaitForExit(180000) Then p.Kill()
        End Using
    End Sub
End Module

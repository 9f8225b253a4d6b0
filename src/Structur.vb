Option Strict Off
Option Explicit On
''' <summary>
''' Holds the value-type record layouts that the rest of the program passes around. Because each one
''' is a Structure, assigning it to another variable copies every field, so changing a copy never
''' touches the original. Fields that are never set start at Nothing for strings, zero for numbers,
''' False for Booleans and the minimum Date.
''' </summary>
Module Structur
	''' <summary>
	''' Authentication and AccessUsed are Integers, not Booleans. Under Option Strict Off, an If on
	''' either of them is True for any nonzero value.
	''' </summary>
	Structure DBConnType
		Dim Provider As String
		Dim Provider2 As String
		Dim Servername As String
		Dim Authentication As Integer
		Dim Username As String
		Dim Password As String
		Dim AccessUsed As Integer
	End Structure
	'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	' Structur för licenser
	Structure LicensType
		''' <summary>
		''' Datum stays at the minimum Date until it is assigned, so a record that was never filled
		''' in can be told apart by that value.
		''' </summary>
		Dim Kund As String
		Dim NoTab As Integer
		Dim Datum As Date
		Dim SyncPrg As String 'Vilket synkprogram licens är utstedd för
		Dim Checkfel As Boolean 'Om kontroll av korrekt filnamn har avvikit
		Dim Valid As Boolean 'Korrekt licens eller ej
	End Structure
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Structur för Tabell 
    Structure PersonType
        ''' <summary>
        ''' Timestamps are held twice, as Date fields (CreatedTime, LastModTime) and as String
        ''' fields (Created, LastModified). Nothing in the structure keeps the two in agreement, so
        ''' code that writes one has to set the other itself.
        ''' </summary>
        Dim StartDatum As Date
        Dim SlutDatum As Date
        Dim KvittDatum As Date
        Dim Text As String
        Dim Tid As Integer
        Dim Duration As Integer
        Dim Planned As Integer
        Dim PlanTid As Integer
        Dim PlanModify As Boolean
        Dim Aktiv As Integer
        Dim Startkl As Integer
        Dim Slutkl As Integer
        Dim LarmKl As Integer
        Dim Helg As Integer
        Dim Tabell As String
        Dim Post As Integer
        Dim Resurs As Integer
        Dim Resurser As String
        Dim Prioritet As Integer
        Dim Repetera As Integer
        Dim Deadline As Integer
        Dim Uppdrag As Integer
        Dim Uppref As Integer
        Dim Filter As Integer
        Dim Anteckning As String
        Dim Dokument As String
        Dim ForegAktivitet As String
        Dim SerieMS As Boolean
        Dim KundRef As Integer
        Dim KontaktRef As Integer
        Dim SummaryRef As Integer
        Dim Disposition As Integer
        Dim WBS As String
        Dim WBSID As Integer
        Dim Parent As Integer
        Dim Summary As Integer
        Dim Export As Integer
        Dim Info1 As String
        Dim Info2 As String
        Dim Info3 As String
        Dim Info4 As String
        Dim Info5 As String
        Dim Info6 As String
        Dim Info7 As String
        Dim Info8 As String
        Dim Info9 As String
        Dim Info10 As String
        Dim Info11 As String
        Dim OmvMoms As Integer
        Dim ROT As Integer
        Dim LåsDatum As Boolean
        Dim Löpande As Boolean
        ''' <summary>
        ''' Kostnad and VerkligTid are Doubles, while the other time and duration fields are
        ''' Integers. Mixing them under Option Strict Off converts implicitly and may round.
        ''' </summary>
        Dim Kostnad As Double
        Dim DebTid As Integer
        Dim VerkligTid As Double
        Dim VisaTim As Boolean
        Dim Dokref As String
        Dim Veckodagar As Integer
        Dim Intervall As Integer
        Dim SerieTyp As Integer
        Dim SerieSlut As Date
        Dim CreatedTime As Date
        Dim LastModTime As Date
        ''' <summary>
        ''' A VB = comparison treats an EntryID of Nothing as equal to an empty string.
        ''' </summary>
        Dim EntryID As String
        Dim Privat As Integer
        Dim Ledig As Integer
        Dim TypAvJobb As Integer
        Dim Kortare As Integer
        Dim Checkbox1 As Integer
        Dim checkbox2 As Integer
        Dim Checkbox3 As Integer
        Dim Checkbox4 As Integer
        Dim Avdelning As String
        Dim TabellID As String
        Dim LastModified As String
        Dim Created As String
        Dim Signatur As String
        Dim BeställtAv As String
        Dim Kalender As Integer
        Dim MånadTyp As Boolean
        Dim MånadSteg As Integer
        Dim MånadDag As Integer
        Dim Deleted As Boolean
        Dim Plats As String
        Dim Arbetsorder As String
        Dim DateDeadline As Date
        Dim ExtSystem As String
        Dim Ordernr As String
        Dim OrderSerie As Integer
        Dim Kompetens As String
        Dim Certifikat As String
        Dim Prelbokad As Integer
        Dim BundleRef As Integer
        Dim Milestone As Integer
    End Structure
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Struktur för resultat av synkronisering
    Structure ResultType
        ''' <summary>
        ''' Every field is a String, so Start, Slut and Tid hold text that is already formatted. Any
        ''' date or time arithmetic needs parsing first.
        ''' </summary>
        Dim Start As String
        Dim Slut As String
        Dim Tid As String
        Dim Tabell As String
        Dim Status As String
    End Structure
	'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	' SETTINGS
    Structure SettingsType
        ''' <summary>
        ''' Most switches here are Integers, while LogOutlook is the only Boolean. With Option
        ''' Strict Off, an If on any of these Integers is True for any nonzero value.
        ''' </summary>
        Dim SyncCalendar As Integer
        Dim SyncTask As Integer
        Dim SyncDuration As Integer
        Dim OneWay As Integer
        Dim DelOutlook As Integer
        Dim BusyStatus1 As Integer
        Dim BusyStatus2 As Integer
        Dim NameCalendar2 As String
        Dim UseCalendar2 As Integer
        Dim Delay As Integer
        Dim VisaPrg As Integer
        Dim Exchange As Integer
        Dim DataToNote As Integer
        Dim DescToNote As Integer
        Dim KatSynka As String
        Dim KatExcept As String
        Dim ArbTidStart As Integer
        Dim ArbTidSlut As Integer
        Dim Timpris As Double
        Dim TimprisKat As Double
        Dim TimPerDag As Integer
        Dim LogOutlook As Boolean
        Dim UseProfil As Integer
        Dim Profilnamn As String
        Dim LastWeekStat As Integer
        Dim UseProcentWork As Integer
        Dim TypAuth As Integer
        Dim UserSynk As String
        Dim AliasSynk As String
        Dim PassWLSynk As String
        Dim ClientID As String
        Dim TenantID As String
    End Structure
	'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	' Struktur för att synkronisera
	Structure SynkaType
		''' <summary>
		''' All four fields are Strings, so ValueType.Equals on this structure compares them field
		''' by field through reflection. An explicit field comparison avoids that.
		''' </summary>
		Dim Databas As String
		Dim User As String
		Dim TabellID As String
		Dim ExchangeID As String
	End Structure
End Module

Imports System.Data.SqlClient
''' <summary>
''' The state that every module shares: settings, the licence, the activity being written, the
''' SQL Server connections and the counters of a run.
''' </summary>
Module Global1
    Public Settings As SettingsType
    Public gsDBConn As DBConnType
    Public Licens As LicensType
    Public Person As PersonType
    Public gsSynka As SynkaType

    ' Slot 0 to 10: Main clears ten of them, SyncCalendar cycles 1 to 10
    Public sResult(10) As ResultType
    Public sStatus(8) As String

    Public gsPathData, gsPathDB, gsSchema, gsNamn, gKeyID, gStatus, MemStatus, gsUserName As String
    Public giBehörighet As Integer

    Public gsDBList() As String
    Public ListaKopplade() As String
    Public NamnKategori() As String
    Public ListUsers As New List(Of String)

    Public myConn, ConnEP As SqlConnection
    Public myCmd As SqlCommand
    Public myReader As SqlDataReader
    Public myDA As SqlDataAdapter
    Public ds As DataSet

    Public cnt, cntErr, cntSynkTab, cntAll, cntADD, cntMOD, cntDEL As Integer
    Public Felkod, DubbelFel, Försök, NoItems As Integer
    Public LogStart, TabStart, TabSlut, DateFrom, DateTo As Date
    Public OneUserOnly, AvbrytSynk, DoSync, VisaResultat, RenewToken As Boolean
End Module

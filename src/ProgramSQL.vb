Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' Every method here works on shared module state (myConn, myCmd, myReader, Person, ListaKopplade).
''' Methods that use the shared connection close it in Finally, so none of them may run while
''' another one holds a reader open on myConn.
''' </summary>
Module ProgramSQL

  ''' <summary>
  ''' Fills frmMain.ListEP in two passes. The first pass adds entries of the current calendar
  ''' (gsSynka.TabellID). The second adds entries of each linked table that reference this calendar,
  ''' one list row per entry. The per-row helpers it calls, HämtaFilternamn and ProjektStatusOffert,
  ''' open their own connection, because a second command on a connection with an open reader fails
  ''' unless multiple active result sets are enabled.
  ''' </summary>
  Public Sub ReadData()
    Dim sSql, Tabell, Tabell2 As String
    Dim TblCommand As String
    Dim CTime As Date
    Dim StartTid, SlutTid As String
    Dim Dat1, Dat2 As Date
    Dim Startkl, slutkl As Integer
    Dim EntryID, GID, RdEntryID As String
    Dim p, p1 As Integer
    Dim Resurser As String
    Dim KatExc, Kat As String
    Dim Uppref As Integer
    Dim Prebok As Integer
    Dim Deleted As Boolean

    Dim DatumUpp1 As String = ""
    Dim DatumUpp2 As String = ""

    Try

      ' Clearing first means each call rebuilds the list from scratch, and LblCntSQL at the end
      ' shows the new total.
      frmMain.ListEP.Items.Clear()
      frmMain.ListEP.Refresh()
      frmMain.ListEP.SmallImageList = frmMain.ImageList1

      ' This must run before the connection is opened, because LaddaKopplade closes myConn in its
      ' Finally. Calling it after the Open would leave ReadData reading on a closed connection.
      LaddaKopplade()

      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()

      ' This is the local Tabell, bracketed so the table name can prefix the columns in the date
      ' filter.
      Tabell = "[" & gsSynka.TabellID & "]"
      ' An entry qualifies if it starts inside DateFrom..DateTo, or if it started before DateFrom
      ' and ends on or after it. An entry starting two days before DateFrom and ending on DateFrom
      ' is kept by the second branch; an entry starting after DateTo never is. Only whole-day date
      ' strings are compared.
      sSql = "((" & Tabell & ".[Startdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & Tabell & ".[Startdatum] <= '" & Format(DateTo, "yyyy-MM-dd") & "')"
      sSql &= " OR (" & Tabell & ".[Slutdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & Tabell & ".[Startdatum] < '" & Format(DateFrom, "yyyy-MM-dd") & "'))"

      ' Rows with a non-zero Deadline are never read.
      TblCommand = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[PrelBokad],
                        [EntryID],[Uppref],[Anteckning],[Filter],[Ledig],[Dokref],[Planned],[PlanModify],[LåsDatum],
                        [LastModTime],[CreatedTime] FROM [" & gsSynka.TabellID & "] WHERE " & sSql & " AND [Deadline]=0"
      ' When VisaResultat is True, only rows whose Deleted is 0 or NULL are read. Otherwise
      ' deleted rows come through and get image 0 further down.
      If VisaResultat = True Then TblCommand &= " AND ([Deleted] = 0 Or [Deleted] Is NULL)"
      myCmd = myConn.CreateCommand
      myCmd.Connection = myConn
      myCmd.CommandText = TblCommand
      myReader = myCmd.ExecuteReader

      While myReader.Read

        Resurser = ""
        ' Formatting to a date string and parsing it back drops any time part stored in Startdatum
        ' or Slutdatum, so the clock time can only come from Startkl and Slutkl.
        Dat1 = CDate(Format(myReader("Startdatum"), "yyyy-MM-dd"))
        Dat2 = CDate(Format(myReader("Slutdatum"), "yyyy-MM-dd"))
        Startkl = myReader("Startkl")
        slutkl = myReader("Slutkl")

        'Här justeras tiderna
        DatumUpp1 = Format(Dat1, "yyyy-MM-dd")
        DatumUpp2 = Format(Dat2, "yyyy-MM-dd")
        ' If either clock value is non-zero, both ends get a time, so a start of 0 with a non-zero
        ' end still gets a start time from CnvTimMin(0). If both are 0, DatumUpp1 and DatumUpp2
        ' stay bare dates.
        If (Startkl > 0 Or slutkl > 0) Then
          StartTid = CnvTimMin(Startkl)
          Dat1 = CDate(Format(Dat1, "yyyy-MM-dd " & StartTid))
          DatumUpp1 = Format(Dat1, "yyyy-MM-dd " & StartTid & ":00")
        Else
          Dat1 = CDate(Format(Dat1, "yyyy-MM-dd"))
          DatumUpp1 = Format(Dat1, "yyyy-MM-dd")
        End If
        If (Startkl > 0 Or slutkl > 0) Then
          SlutTid = CnvTimMin(slutkl)
          DatumUpp2 = Format(Dat2, "yyyy-MM-dd " & SlutTid & ":00")
        Else
          DatumUpp2 = Format(Dat2, "yyyy-MM-dd")
        End If

        ' The change time falls back to CreatedTime for rows never modified. If both are NULL the
        ' assignment to a Date throws, and the outer catch ends the whole read.
        If IsDBNull(myReader("LastModTime")) Then CTime = myReader("CreatedTime") Else CTime = myReader("LastModTime")

        Person.Filter = myReader("Filter")
        ' Both the filter name and the KatExcept list are wrapped in semicolons and lower-cased,
        ' so only whole list items match. With KatExcept "Sick;Leave" the text becomes
        ' ";sick;leave;". A filter named "Leave" gives ";leave;", which is found, so the row is
        ' skipped; a filter named "Lea" gives ";lea;", which is not found. Filter 0 skips the
        ' check, and each checked row costs one extra query.
        If Len(Settings.KatExcept) > 0 And Person.Filter > 0 Then
          KatExc = ";" & HämtaFilternamn(Person.Filter) & ";"
          KatExc = KatExc.ToLower
          Kat = ";" & Settings.KatExcept & ";"
          Kat = Kat.ToLower
          p = InStr(1, Kat, KatExc)
          ' The GoTo jumps to the label at the end of the loop body, so the next Read starts
          ' without the row being added.
          If p > 0 Then GoTo SkipPost
        End If

        ' A linked project's Offert value from tblUppdrag takes precedence. Only when that is 0,
        ' or no project row exists, does the entry's own PrelBokad decide. Rows with a non-zero
        ' result are not listed.
        Uppref = myReader("Uppref")
        If Uppref > 0 Then
          Prebok = ProjektStatusOffert(Uppref)
          If Prebok = 0 Then
            Prebok = myReader("PrelBokad")
          End If
        Else
          Prebok = myReader("PrelBokad")
        End If

        If Prebok = 0 Then
          ' Column layout: 0 blank, 1 start, 2 end, 3 Startkl, 4 Slutkl, 5 text, 6 Deleted, 7
          ' EntryID, 8 change time, 9 PostID, 10 table id, 11 note, 12 Uppref, 13 Filter, 14
          ' Ledig, 15 Dokref, 16 Larmkl, 17 Planned, 18 PlanModify, 19 resources, 20 LåsDatum. In
          ' this pass Resurser is always empty. Column 6 is read back below to set the icon, so
          ' the linked-table row must keep the same order.
          frmMain.ListEP.Items.Add(New ListViewItem(New String() {"", DatumUpp1, DatumUpp2, Startkl, slutkl, myReader("Text"), If(IsDBNull(myReader("Deleted")), False, myReader("Deleted")), myReader("EntryID") & "", Format(CTime, "yyyy-MM-dd HH:mm:ss"), myReader("PostID"), gsSynka.TabellID & "", myReader("Anteckning") & "", myReader("Uppref"), myReader("Filter"), myReader("Ledig"), myReader("Dokref") & "", myReader("Larmkl"), myReader("Planned"), myReader("PlanModify") & "", Resurser, myReader("LåsDatum")}))

        End If
SkipPost:
      End While
      myReader.Close()

      ' ListaKopplade is Nothing when the Kopplade table has no rows, and that skips this pass.
      If ListaKopplade IsNot Nothing AndAlso ListaKopplade.Count > 0 Then
        For i As Integer = 0 To ListaKopplade.Count - 1
          Tabell = ListaKopplade(i)
          Tabell2 = "[" & Tabell & "]"

          GID = ""
          EntryID = ""
          Deleted = False
          ' Same date window as the main table, built against this linked table's name.
          sSql = "((" & Tabell2 & ".[Startdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & Tabell2 & ".[Startdatum] <= '" & Format(DateTo, "yyyy-MM-dd") & "')"
          sSql &= " OR (" & Tabell2 & ".[Slutdatum] >= '" & Format(DateFrom, "yyyy-MM-dd") & "' AND " & Tabell2 & ".[Startdatum] < '" & Format(DateFrom, "yyyy-MM-dd") & "'))"
          ' A linked row is read when this calendar's id occurs anywhere in Resurser or in
          ' EntryID. Wrapping the id in '%' on both sides makes this a substring match, so an id
          ' that is part of a longer id also matches.
          TblCommand = "SELECT [PostID],[Startdatum],[Slutdatum],[Startkl],[Slutkl],[Larmkl],[Text],[Deleted],[PrelBokad],
                                  [EntryID],[Uppref],[Anteckning],[Filter],[Ledig],[Dokref],[Planned],[PlanModify],[LåsDatum],
                                  [LastModTime],[CreatedTime],[Resurser] FROM [" & Tabell & "] WHERE (([Resurser] LIKE '%' + @TabellID + '%') OR ([EntryID] LIKE '%' + @TabellID + '%')) AND " & sSql & " AND [Deadline]=0"
          If VisaResultat = True Then TblCommand &= " AND ([Deleted] = 0 Or [Deleted] Is NULL)"

          ' The first pass closed its reader but not myConn, so this normally finds the connection
          ' open.
          If myConn.State = ConnectionState.Closed Then myConn.Open()
          ' Creating a fresh command for each linked table gives an empty Parameters collection,
          ' so @TabellID is added exactly once per query.
          myCmd = myConn.CreateCommand
          myCmd.CommandText = TblCommand
          myCmd.Parameters.AddWithValue("@TabellID", gsSynka.TabellID & "")

          myReader = myCmd.ExecuteReader

          While myReader.Read
            ' GID keeps the full EntryID text, while EntryID is cut down to the value stored for
            ' this user from ";NAME:value;" pairs. With gsNamn "usr" and GID ";A1:111;USR:222;",
            ' ";USR:" is found at index 7, the colon at 11 and the next semicolon at 15, so
            ' Substring(12, 3) gives "222". The search is case-sensitive, so the name must be
            ' stored in upper case. With no pair for this user, EntryID becomes "".
            GID = myReader("EntryID") & ""
            EntryID = GID
            If Len(EntryID) > 0 Then
              RdEntryID = ";" & gsNamn.ToUpper & ":"
              p = EntryID.IndexOf(RdEntryID)
              If p > -1 Then
                p = EntryID.IndexOf(":", p + 1)
                p1 = EntryID.IndexOf(";", p + 1)
                EntryID = EntryID.Substring(p + 1, p1 - p - 1)
              Else
                EntryID = ""
              End If

            End If
            Dat1 = CDate(Format(myReader("Startdatum"), "yyyy-MM-dd"))
            Dat2 = CDate(Format(myReader("Slutdatum"), "yyyy-MM-dd"))
            Startkl = myReader("Startkl")
            slutkl = myReader("Slutkl")

            'Här justeras tiderna
            DatumUpp1 = Format(Dat1, "yyyy-MM-dd")
            DatumUpp2 = Format(Dat2, "yyyy-MM-dd")
            If (Startkl > 0 Or slutkl > 0) Then
              StartTid = CnvTimMin(Startkl)
              Dat1 = CDate(Format(Dat1, "yyyy-MM-dd " & StartTid))
              DatumUpp1 = Format(Dat1, "yyyy-MM-dd " & StartTid & ":00")
            Else
              Dat1 = CDate(Format(Dat1, "yyyy-MM-dd"))
              DatumUpp1 = Format(Dat1, "yyyy-MM-dd")
            End If
            If (Startkl > 0 Or slutkl > 0) Then
              SlutTid = CnvTimMin(slutkl)
              DatumUpp2 = Format(Dat2, "yyyy-MM-dd " & SlutTid & ":00")
            Else
              DatumUpp2 = Format(Dat2, "yyyy-MM-dd")
            End If

            If IsDBNull(myReader("LastModTime")) Then CTime = myReader("CreatedTime") Else CTime = myReader("LastModTime")
            ' Unlike the first pass, linked rows carry their Resurser text into column 19.
            If IsDBNull(myReader("Resurser")) Then Resurser = "" Else Resurser = myReader("Resurser")

            Person.Filter = myReader("Filter")
            If Len(Settings.KatExcept) > 0 And Person.Filter > 0 Then
              KatExc = ";" & HämtaFilternamn(Person.Filter) & ";"
              KatExc = KatExc.ToLower
              Kat = ";" & Settings.KatExcept & ";"
              Kat = Kat.ToLower
              p = InStr(1, Kat, KatExc)
              If p > 0 Then GoTo SkipPost1
            End If

            Uppref = myReader("Uppref")
            If Uppref > 0 Then
              Prebok = ProjektStatusOffert(Uppref)
              If Prebok = 0 Then
                Prebok = myReader("PrelBokad")
              End If
            Else
              Prebok = myReader("PrelBokad")
            End If

            ' A row that is not deleted in the linked table is still listed as deleted when its
            ' EntryID contains this calendar's id but its Resurser does not. Both checks are
            ' case-sensitive substring searches.
            If IsDBNull(myReader("Deleted")) Then Deleted = False Else Deleted = myReader("Deleted")
            p = Resurser.IndexOf(gsSynka.TabellID)
            p1 = GID.IndexOf(gsSynka.TabellID)
            If Deleted = False And p = -1 And p1 > -1 Then
              Deleted = True
            End If

            If Prebok = 0 Then
              ' Same column order as the first pass. Column 6 carries the derived Deleted flag,
              ' column 7 only this user's part of EntryID, and column 10 names the linked table
              ' instead of the current calendar.
              frmMain.ListEP.Items.Add(New ListViewItem(New String() {"", DatumUpp1, DatumUpp2, Startkl, slutkl, Trim(myReader("Text")), Deleted, EntryID, Format(CTime, "yyyy-MM-dd HH:mm:ss"), myReader("PostID"), Tabell & "", myReader("Anteckning") & "", myReader("Uppref"), myReader("Filter"), myReader("Ledig"), myReader("Dokref") & "", myReader("Larmkl"), myReader("Planned"), myReader("PlanModify") & "", Resurser, myReader("LåsDatum")}))
            End If
SkipPost1:
          End While
          myReader.Close()
        Next
      End If
      ' Rows whose column 6 reads "True" get image 0 from ImageList1. A Boolean True placed into
      ' the string array becomes "True".
      For i As Integer = 0 To frmMain.ListEP.Items.Count - 1
        If frmMain.ListEP.Items(i).SubItems(6).Text = "True" Then
          frmMain.ListEP.Items(i).ImageIndex = 0
        End If
      Next

      ' The count covers both passes, after the preliminary-status and category filters.
      frmMain.LblCntSQL.Text = frmMain.ListEP.Items.Count
      frmMain.LblCntSQL.Refresh()

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "ReadData")
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "ReadData")
    Finally
      myConn.Close()

    End Try



  End Sub

  ''' <summary>
  ''' Returns the name of filter number Filter from tblFilter, or "" for 0 or an unknown number. It
  ''' uses its own connection so ReadData can call it while a reader is open on myConn. If several
  ''' rows share the number, the last row read wins.
  ''' </summary>
  Public Function HämtaFilternamn(ByVal Filter As Integer) As String
    Dim myConn2 As SqlConnection = Nothing
    Dim myReader2 As SqlDataReader = Nothing
    Dim MyCmd As SqlCommand
    Dim Katnamn As String = ""

    If Filter = 0 Then Return Katnamn
    Try
      ConnectToDBUpp(myConn2)
      If myConn2.State = ConnectionState.Closed Then myConn2.Open()
      MyCmd = myConn2.CreateCommand
      MyCmd.Connection = myConn2

      MyCmd.CommandText = "SELECT [Filternamn] FROM [tblFilter] WHERE [Filternr]=" & Filter
      myReader2 = MyCmd.ExecuteReader
      If myReader2.HasRows Then
        While myReader2.Read
          Katnamn = myReader2.GetString(0)
        End While
      End If
      myReader2.Close()

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaFilternamn")
    Catch ex As IOException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaFilternamn")
    Finally
      myConn2.Close()
    End Try
    Return Katnamn

  End Function
  ''' <summary>
  ''' Returns the UppdragTxt of the project with PostID Uppref, using its own connection. A NULL
  ''' text and a missing row both give "".
  ''' </summary>
  Public Function HämtaProjektnamn(ByVal Uppref As Integer) As String
    Dim myConn2 As SqlConnection = Nothing
    Dim myReader2 As SqlDataReader = Nothing
    Dim MyCmd As SqlCommand
    Dim ProjNamn As String = ""

    Try
      ConnectToDBUpp(myConn2)
      If myConn2.State = ConnectionState.Closed Then myConn2.Open()
      MyCmd = myConn2.CreateCommand
      MyCmd.Connection = myConn2

      MyCmd.CommandText = "SELECT [UppdragTxt] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
      myReader2 = MyCmd.ExecuteReader
      While myReader2.Read
        If Not myReader2.IsDBNull(myReader2.GetOrdinal("UppdragTxt")) Then
          ProjNamn = myReader2.GetString(0)
        Else
          ProjNamn = ""
        End If
      End While

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektnamn")
    Finally
      If myReader2 IsNot Nothing Then myReader2.Close()
      myConn2.Close()
    End Try
    Return ProjNamn

  End Function

  ''' <summary>
  ''' Same lookup pattern as HämtaProjektnamn, returning the Beskrivning column instead.
  ''' </summary>
  Public Function HämtaProjektDesc(ByVal Uppref As Integer) As String
    Dim myConn2 As SqlConnection = Nothing
    Dim myReader2 As SqlDataReader = Nothing
    Dim MyCmd As SqlCommand
    Dim ProjDesc As String = ""

    Try
      ConnectToDBUpp(myConn2)
      If myConn2.State = ConnectionState.Closed Then myConn2.Open()
      MyCmd = myConn2.CreateCommand
      MyCmd.Connection = myConn2

      MyCmd.CommandText = "SELECT [Beskrivning] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
      myReader2 = MyCmd.ExecuteReader
      While myReader2.Read
        If Not myReader2.IsDBNull(myReader2.GetOrdinal("Beskrivning")) Then
          ProjDesc = myReader2.GetString(0)
        Else
          ProjDesc = ""
        End If
      End While

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektDesc")
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektDesc")
    Finally
      If myReader2 IsNot Nothing Then myReader2.Close()
      myConn2.Close()
    End Try
    Return ProjDesc

  End Function

  ''' <summary>
  ''' Returns the Offert value of project Uppref, read with GetInt16, so the column must be
  ''' smallint. A missing row returns 0. A NULL value makes GetInt16 throw, and after logging 0 is
  ''' returned. In both cases ReadData falls back to the entry's own PrelBokad.
  ''' </summary>
  Public Function ProjektStatusOffert(ByVal Uppref As Integer) As Integer
    Dim myConn2 As SqlConnection = Nothing
    Dim myReader2 As SqlDataReader = Nothing
    Dim MyCmd As SqlCommand
    Dim Offert As Integer = 0

    Try
      ConnectToDBUpp(myConn2)
      If myConn2.State = ConnectionState.Closed Then myConn2.Open()
      MyCmd = myConn2.CreateCommand
      MyCmd.Connection = myConn2

      MyCmd.CommandText = "SELECT [Offert] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
      myReader2 = MyCmd.ExecuteReader
      While myReader2.Read
        Offert = myReader2.GetInt16(0)
      End While

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "ProjektStatusOffert")
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "ProjektStatusOffert")
    Finally
      If myReader2 IsNot Nothing Then myReader2.Close()
      myConn2.Close()
    End Try
    Return Offert

  End Function

  ''' <summary>
  ''' Returns the ProjektID text of project Uppref, or "" when it is NULL or the row is absent.
  ''' </summary>
  Public Function HämtaProjektID(ByVal Uppref As Integer) As String
    Dim myConn2 As SqlConnection = Nothing
    Dim myReader2 As SqlDataReader = Nothing
    Dim MyCmd As SqlCommand
    Dim Projid As String = ""

    Try
      ConnectToDBUpp(myConn2)
      If myConn2.State = ConnectionState.Closed Then myConn2.Open()
      MyCmd = myConn2.CreateCommand
      MyCmd.Connection = myConn2

      MyCmd.CommandText = "SELECT [ProjektID] FROM [tblUppdrag] WHERE [PostID]=" & Uppref
      myReader2 = MyCmd.ExecuteReader
      While myReader2.Read
        If Not myReader2.IsDBNull(myReader2.GetOrdinal("ProjektID")) Then
          Projid = myReader2.GetString(0)
        Else
          Projid = ""
        End If
      End While

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektID")
    Catch ex As IOException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektID")
    Finally
      If myReader2 IsNot Nothing Then myReader2.Close()
      myConn2.Close()
    End Try
    Return Projid

  End Function

  ''' <summary>
  ''' Two-step lookup: the project's ProjektPL number (smallint) is read from tblUppdrag, then the
  ''' Namn with that PostID is read from tblProjektPL. The first reader is closed before the same
  ''' command runs the second query, because a connection allows only one open reader. A NULL or
  ''' zero ProjektPL returns "" without running the second query.
  ''' </summary>
  Public Function HämtaProjektPL(ByVal PostID As Integer) As String
    Dim myConn2 As SqlConnection = Nothing
    Dim myReader2 As SqlDataReader = Nothing
    Dim MyCmd As SqlCommand
    Dim PL As String
    Dim id As Integer

    PL = ""
    Try
      ConnectToDBUpp(myConn2)
      MyCmd = myConn2.CreateCommand
      If myConn2.State = ConnectionState.Closed Then myConn2.Open()

      MyCmd.CommandText = "SELECT [ProjektPL] FROM [tblUppdrag] WHERE [PostID]=" & PostID
      myReader2 = MyCmd.ExecuteReader
      While myReader2.Read
        If Not myReader2.IsDBNull(myReader2.GetOrdinal("ProjektPL")) Then
          id = myReader2.GetInt16(0)
        Else
          id = 0
        End If
      End While
      If id > 0 Then
        myReader2.Close()
        MyCmd.CommandText = "SELECT [Namn] FROM [tblProjektPL] WHERE [PostID]=" & id
        myReader2 = MyCmd.ExecuteReader
        While myReader2.Read
          If Not myReader2.IsDBNull(myReader2.GetOrdinal("Namn")) Then
            PL = myReader2.GetString(0)
          Else
            PL = ""
          End If
        End While
        myReader2.Close()
      End If

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektPL")
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaProjektPL")
    Finally
      If myReader2 IsNot Nothing Then myReader2.Close()
      myConn2.Close()
    End Try
    Return PL

  End Function

  ''' <summary>
  ''' Turns a semicolon-delimited resource string into an upper-case, comma-separated list, dropping
  ''' items that start with "=". For ";anna;=x;bo;": the second ";" is found at position 6 and
  ''' "ANNA" is taken; the remainder ";=x;bo;" yields "=X", which is skipped; ";bo;" yields "BO".
  ''' The leftover ";" ends the loop, giving "ANNA, BO". No database access is involved.
  ''' </summary>
  Public Function HämtaResurser(ByVal sResurs As String) As String
    Dim Resurs, R As String
    Dim p As Integer

    'Här skapas strängen med resurser
    Resurs = sResurs
    sResurs = ""
    ' The loop needs at least a leading ";" plus one more character. A remainder without a closing
    ' ";" is appended exactly as it stands, including its leading ";" and without upper-casing.
    While Len(Resurs) >= 2
      p = InStr(2, Resurs, ";")
      If p > 0 Then
        R = UCase(Mid(Resurs, 2, p - 2))
        If Left(R, 1) <> "=" Then
          If Len(sResurs) > 0 Then
            sResurs &= ", " & R
          Else
            sResurs = R
          End If
        End If
        Resurs = Mid(Resurs, p, Len(Resurs))
      ElseIf Len(Resurs) > 0 Then
        If Len(sResurs) > 0 Then
          sResurs &= ", " & Resurs
        Else
          sResurs = Resurs
        End If
        Resurs = ""
      End If
    End While
    Return sResurs

  End Function
  ''' <summary>
  ''' Finds the project whose UppdragTxt matches the LIKE pattern in SökProjektnamn; the caller
  ''' supplies any wildcards. With several matches, the last row read sets both the returned PostID
  ''' and TabellUpp. With none, 0 is returned and TabellUpp is left unchanged. It uses the shared
  ''' myConn and myReader.
  ''' </summary>
  Public Function HämtaUppdragRef(ByVal SökProjektnamn As String, ByRef TabellUpp As String) As Integer
    Dim ID As Integer = 0

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd = myConn.CreateCommand
      myCmd.CommandText = "SELECT [PostID],[UppdragTxt],[Tabell] FROM [tblUppdrag] WHERE [UppdragTxt] LIKE @Projektnamn"
      myCmd.Parameters.AddWithValue("@Projektnamn", SökProjektnamn & "")
      myReader = myCmd.ExecuteReader
      While myReader.Read
        If IsDBNull(myReader("PostID")) Then
          ID = 0
        Else
          ID = myReader("PostID")
        End If
        TabellUpp = myReader("Tabell") & ""
      End While

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaUppdragRef")
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaUppdragRef")
    Finally
      myReader.Close()
      myConn.Close()
    End Try
    Return ID

  End Function
  ''' <summary>
  ''' Reads the column named by Fält from tblSetupBok and returns the value of the last row, or ""
  ''' when there are no rows. GetString requires a non-NULL text value. Errors are shown in a
  ''' message box instead of being logged.
  ''' </summary>
  Public Function HämtaSetupBok(ByVal Fält As String) As String
    Dim myReader2 As SqlDataReader = Nothing
    Dim Bok As String = ""

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd = myConn.CreateCommand
      myCmd.CommandText = "SELECT [" & Fält & "] FROM [tblSetupBok]"
      myReader2 = myCmd.ExecuteReader
      While myReader2.Read
        Bok = myReader2.GetString(0)
      End While
      myReader2.Close()

    Catch ex As Exception
      MessageBox.Show(ex.HResult & vbCrLf & ex.Message, "HämtaSetupBok")

    Finally
      myConn.Close()
    End Try

    Return Bok

  End Function
  ''' <summary>
  ''' Looks up a non-deleted project whose UppdragTxt begins with the trimmed number followed by a
  ''' space. For example, "1234" matches "1234 Office move" but not "12345 Other". On a match,
  ''' Projektnummer is replaced by the full UppdragTxt and TabellUpp by its table, and the PostID is
  ''' returned. With no match, 0 is returned. Exceptions are logged and end the lookup.
  ''' </summary>
  Public Function SökProjektnamn(ByRef Projektnummer As String, ByRef TabellUpp As String) As Integer

    Projektnummer = Trim(Projektnummer)
    Dim RC As Integer

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd = myConn.CreateCommand
      myCmd.CommandText = "SELECT [PostID],[UppdragTxt],[Tabell] FROM [tblUppdrag] WHERE [UppdragTxt] LIKE @Projektnummer + ' %'" &
                            " AND ([Deleted]=0 OR [Deleted] IS NULL)"
      myCmd.Parameters.AddWithValue("@Projektnummer", Projektnummer & "")

      myReader = myCmd.ExecuteReader

      While myReader.Read
        RC = myReader("PostID")
        Projektnummer = myReader("UppdragTxt")
        TabellUpp = myReader("Tabell")
      End While

    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "SökProjektnamn")
    Finally
      myReader.Close()
      myConn.Close()
    End Try
    Return RC

  End Function

  ''' <summary>
  ''' Builds a printable multi-line block for the customer with PostID Kundref, one labelled line
  ''' per field, and returns it through the function name. It returns "" when no row exists. The
  ''' Adress2, mobile phone and e-mail lines are added only when their text has a length above zero.
  ''' </summary>
  Public Function Kundinfo(ByVal Kundref As Integer) As String
    Dim myConn2 As SqlConnection = Nothing
    Dim myReader2 As SqlDataReader = Nothing
    Dim MyCmd As SqlCommand
    Kundinfo = ""
    Dim Info As String = ""

    Try
      ConnectToDBUpp(myConn2)
      If myConn2.State = ConnectionState.Closed Then myConn2.Open()
      MyCmd = myConn2.CreateCommand
      MyCmd.Connection = myConn2

      MyCmd.CommandText = "SELECT * FROM [tblKunder] WHERE [PostID]=" & Kundref
      myReader2 = MyCmd.ExecuteReader
      While myReader2.Read
        Info &= vbCrLf
        Info &= "Kundnr: " & myReader2("Kundnummer") & vbCrLf
        Info &= "Kund: " & myReader2("Kund") & vbCrLf
        Info &= "Adress: " & myReader2("Adress") & vbCrLf
        If Len(myReader2("Adress2")) > 0 Then
          Info &= "Adress2: " & myReader2("Adress2") & vbCrLf
        End If
        Info &= "Postadress: " & myReader2("Postnr") & " " & myReader2("Ort") & vbCrLf
        Info &= "Kontakt: " & myReader2("Kontakt") & "" & vbCrLf
        Info &= "Tel arb: " & myReader2("Tel arbete") & "" & vbCrLf
        If Len(myReader2("Tel mobil")) > 0 Then
          Info &= "Tel mob: " & myReader2("Tel mobil") & vbCrLf
        End If
        If Len(myReader2("Epost")) > 0 Then
          Info &= "Epost: " & myReader2("Epost") & vbCrLf
        End If
        Info &= vbCrLf

      End While
      Kundinfo = Info

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "Kundinfo")
    Finally
      If myReader2 IsNot Nothing Then myReader2.Close()
      myConn2.Close()
    End Try

  End Function
  ''' <summary>
  ''' Rebuilds ListaKopplade, the list of linked table ids that ReadData scans, from the Kopplade
  ''' table. It starts from Nothing and grows by one element per row with ReDim Preserve, so an
  ''' empty table leaves it Nothing and callers must check for that.
  ''' </summary>
  Public Sub LaddaKopplade()
    ListaKopplade = Nothing
    Dim MyCount As Integer = 0

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd = myConn.CreateCommand
      myCmd.CommandText = "SELECT [TabellID] FROM [Kopplade]"
      myReader = myCmd.ExecuteReader

      Do While myReader.Read
        ReDim Preserve ListaKopplade(MyCount)
        ListaKopplade(MyCount) = myReader.GetString(0)
        MyCount += 1
      Loop
      myReader.Close()

    Catch ex As SqlException
      LogERR("Error=" & ex.HResult, ex.Message, "LaddaKopplade")
    Finally
      myConn.Close()

    End Try

  End Sub
  ''' <summary>
  ''' Fills NamnKategori so that a filter number indexes its name. Rows arrive in Filternr order, so
  ''' the array only grows. With filters 1 and 3 it ends with four slots, and the loop below sets
  ''' the unfilled slots 0 and 2 to "".
  ''' </summary>
  Public Sub LaddaKategorier()
    Dim Filternr As Integer
    Dim MaxCount As Integer = 0

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd = myConn.CreateCommand
      myCmd.CommandText = "SELECT [Filternr],[Filternamn] FROM [tblFilter] ORDER BY [Filternr]"
      myReader = myCmd.ExecuteReader

      Do While myReader.Read
        Filternr = myReader.GetInt16(0)
        If Filternr > MaxCount Then
          ReDim Preserve NamnKategori(Filternr)
          MaxCount = Filternr
        End If
        NamnKategori(Filternr) = myReader.GetString(1)
      Loop
      myReader.Close()

      For i = 0 To NamnKategori.Count - 1
        If NamnKategori(i) = Nothing Then
          NamnKategori(i) = ""
        End If
      Next

    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "LaddaKategorier")
    Finally
      myConn.Close()

    End Try

  End Sub

  ''' <summary>
  ''' Tests case-insensitively whether TabellID is in ListaKopplade. If LaddaKopplade found no rows,
  ''' the list is Nothing, the loop throws, the error is logged and False is returned.
  ''' </summary>
  Public Function ÄrTabellKopplad(TabellID As String) As Boolean
    Dim Kopplad As Boolean = False

    Try
      For i = 0 To ListaKopplade.Count - 1
        If TabellID.ToLower = ListaKopplade(i).ToLower Then
          Kopplad = True
          Exit For
        End If
      Next
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "ÄrTabellKopplad")
    End Try
    Return Kopplad

  End Function
  ''' <summary>
  ''' Loads one row of the given table into the shared Person structure. The adapter opens the
  ''' closed connection for Fill and closes it again, so closing myConn beforehand does not stop the
  ''' read. A PostID with no row makes Rows(0) throw before any field is set; the error is logged
  ''' and Person keeps what it held.
  ''' </summary>
  Public Sub HämtaPost(ByVal TabellID As String, PostID As Integer)
    Dim sSQL As String
    Dim Start, Slut As DateTime

    ds = New DataSet

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      sSQL = "SELECT * FROM [" & TabellID & "] WHERE [PostID]=" & PostID
      myDA = New SqlDataAdapter(sSQL, myConn)
      myConn.Close()
      myDA.Fill(ds, "GetData")

      With ds.Tables("GetData").Rows(0)
        Person.Aktiv = .Item("Aktiv")
        Person.Text = .Item("Text")
        Start = .Item("Startdatum")
        Slut = .Item("Slutdatum")
        Person.StartDatum = Format(Start, "yyyy-MM-dd")
        Person.SlutDatum = Format(Slut, "yyyy-MM-dd")
        Person.Startkl = .Item("Startkl")
        Person.Slutkl = .Item("Slutkl")
        Person.VisaTim = .Item("VisaTim")
        Person.Tid = .Item("Tid")
        Person.VerkligTid = .Item("VerkligTid")
        Person.DebTid = .Item("DebTid")
        Person.Duration = .Item("Duration")
        Person.Planned = .Item("Planned")
        If IsDBNull(.Item("Deleted")) Then Person.Deleted = False Else Person.Deleted = .Item("Deleted")
        Person.Resurser = .Item("Resurser") & ""

        ' Created and LastModified are read only when their matching timestamp is set; otherwise
        ' they are cleared. This keeps each name and time pair consistent.
        If IsDBNull(.Item("CreatedTime")) Then
          Person.CreatedTime = Nothing
          Person.Created = ""
        Else
          Person.CreatedTime = .Item("CreatedTime")
          Person.Created = .Item("Created")
        End If
        If IsDBNull(.Item("LastModTime")) Then
          Person.LastModTime = Nothing
          Person.LastModified = ""
        Else
          Person.LastModTime = .Item("LastModTime")
          Person.LastModified = .Item("LastModified")
        End If
        If IsDBNull(.Item("PlanModify")) Then
          Person.PlanModify = Nothing
        Else
          Person.PlanModify = .Item("PlanModify")
        End If
        If IsDBNull(.Item("Anteckning")) Then
          Person.Anteckning = ""
        Else
          Person.Anteckning = .Item("Anteckning")
        End If
        If IsDBNull(.Item("EntryID")) Then
          Person.EntryID = Nothing
        Else
          Person.EntryID = .Item("EntryID")
        End If
        Person.Filter = .Item("Filter")
        Person.Uppdrag = .Item("Uppdrag")
        Person.Uppref = .Item("Uppref")
        Person.Helg = .Item("Helg")
        Person.Ledig = .Item("Ledig")
        Person.LåsDatum = .Item("Låsdatum")
        Person.Deadline = .Item("Deadline")
        If IsDBNull(.Item("DateDeadline")) Then
          Person.DateDeadline = Nothing
        Else
          Person.DateDeadline = .Item("DateDeadline")
        End If

        Person.Checkbox1 = .Item("Levererad")
        Person.checkbox2 = .Item("Fakturerad")
        Person.Checkbox3 = .Item("Checkbox3")
        Person.Checkbox4 = .Item("Checkbox4")

      End With
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaPost")
    End Try

  End Sub

  ''' <summary>
  ''' Returns the smallint Aktiv value of one row, or 0 when no row matches or an error occurs. The
  ''' local myReader hides the shared reader, so the shared one is not replaced.
  ''' </summary>
  Public Function HämtaAktiv(ByVal TabellID As String, PostID As Integer) As Integer
    Dim myReader As SqlDataReader = Nothing
    Dim Aktiv As Integer = 0

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd = myConn.CreateCommand
      myCmd.CommandText = "SELECT [Aktiv] FROM [" & TabellID & "] WHERE [PostID]=" & PostID
      myReader = myCmd.ExecuteReader
      While myReader.Read
        Aktiv = myReader.GetInt16(0)
      End While
      myReader.Close()
    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "HämtaAktiv")
    Finally
      myConn.Close()
    End Try
    Return Aktiv
  End Function

  ''' <summary>
  ''' Resets Person to defaults before a new entry is filled: numbers to 0, texts and dates to
  ''' Nothing or "", and Prioritet to 5.
  ''' </summary>
  Public Sub InitieraPerson()


    Person.Text = ""
    Person.StartDatum = Nothing
    Person.SlutDatum = Nothing
    Person.KvittDatum = Nothing
    Person.Tid = 0
    Person.Duration = 0
    Person.Planned = 0
    Person.VisaTim = False
    Person.PlanModify = False
    Person.Aktiv = 0
    Person.Startkl = Nothing
    Person.Slutkl = Nothing
    Person.LarmKl = 0
    Person.Helg = 0
    Person.Tabell = Nothing
    Person.Post = 0
    Person.Resurser = Nothing
    Person.Plats = Nothing

    Person.Prioritet = 5
    Person.Repetera = 0
    Person.Deadline = 0
    Person.Uppdrag = 0
    Person.Uppref = 0
    Person.Filter = 0
    Person.Anteckning = Nothing
    Person.Dokument = Nothing
    Person.ForegAktivitet = Nothing
    Person.SerieMS = False
    Person.Signatur = ""
    Person.BeställtAv = ""
    Person.KundRef = 0
    Person.KontaktRef = 0
    Person.SummaryRef = 0
    Person.Disposition = 0
    Person.WBS = Nothing
    Person.WBSID = 0
    Person.Parent = 0
    Person.Summary = 0
    Person.Export = 0
    Person.Info1 = Nothing
    Person.Info2 = Nothing
    Person.Info3 = Nothing
    Person.Info4 = Nothing
    Person.Info5 = Nothing
    Person.Info6 = Nothing
    Person.Info7 = Nothing
    Person.Info8 = Nothing
    Person.Info9 = Nothing
    Person.Info10 = Nothing
    Person.Info11 = Nothing
    Person.OmvMoms = 0
    Person.ROT = 0

    Person.LåsDatum = False

    Person.Löpande = False
    Person.Kostnad = 0
    Person.DebTid = 0
    Person.VerkligTid = 0
    Person.Created = Nothing
    Person.LastModified = Nothing
    Person.CreatedTime = Nothing
    Person.LastModTime = Nothing
    Person.DateDeadline = Nothing

    Person.Prelbokad = 0
    Person.Checkbox1 = 0
    Person.checkbox2 = 0
    Person.Checkbox3 = 0
    Person.Checkbox4 = 0

  End Sub

  ''' <summary>
  ''' Writes Person's Anteckning, LastModified and LastModTime back to one row. It reuses the
  ''' command already held in myCmd, rebinds it to myConn and clears its parameters. An earlier call
  ''' must therefore have created myCmd, and leftover parameters do not carry into this update.
  ''' </summary>
  Public Sub SparaLastModTime(ByVal TabellID As String, PostID As Integer)
    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd.Connection = myConn
      myCmd.CommandText = "UPDATE [" & TabellID & "]SET [Anteckning]=@Anteckning,[LastModified]=@LastModified,
                                        [LastModTime]=@LastModtime WHERE [PostID]=" & PostID
      With myCmd.Parameters
        .Clear()
        .Add("@Anteckning", SqlDbType.Text).Value = Person.Anteckning
        .Add("@LastModified", SqlDbType.VarChar, 30).Value = Person.LastModified
        .Add("@LastModtime", SqlDbType.DateTime).Value = Person.LastModTime
      End With
      myCmd.ExecuteNonQuery()

    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "SparaLastModTime")
    Finally
      myConn.Close()
    End Try

  End Sub
  ''' <summary>
  ''' Stores Person.EntryID together with the creation name and time on one row. A CreatedTime still
  ''' at its default is replaced by Now before the update.
  ''' </summary>
  Public Sub SparaEntryIDNy(ByVal TabellID As String, PostID As Integer)
    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd.Connection = myConn
      myCmd.CommandText = "UPDATE [" & TabellID & "]SET [EntryID]=@EntryID,
                                        [Created]=@Created,
                                        [CreatedTime]=@Createdtime WHERE [PostID]=" & PostID
      If Person.CreatedTime = Nothing Then Person.CreatedTime = Now
      With myCmd.Parameters
        .Clear()
        .Add("@EntryID", SqlDbType.Text).Value = Person.EntryID
        .Add("@Created", SqlDbType.VarChar, 30).Value = Person.Created
        .Add("@Createdtime", SqlDbType.DateTime).Value = Person.CreatedTime
      End With
      myCmd.ExecuteNonQuery()

    Catch ex As Exception
      LogERR("Error=" & ex.HResult, ex.Message, "SparaEntryIDNy")
    Finally
      myConn.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Reads the smallint setting named by Fält from tblSetup and returns it, or 0 when it is NULL,
  ''' when no row exists or on error. When the read fails because the column is missing, the column
  ''' is added as SMALLINT NULL so the next call finds it; the current call still returns 0.
  ''' </summary>
  Public Function HämtaSetup16(ByVal Fält As String) As Integer
    Dim myReader2 As SqlDataReader = Nothing
    Dim Setup As Integer = 0

    Try
      ConnectToDB()
      If myConn.State = ConnectionState.Closed Then myConn.Open()
      myCmd = myConn.CreateCommand
      myCmd.CommandText = "SELECT [" & Fält & "] FROM [tblSetup]"
      myReader2 = myCmd.ExecuteReader
      While myReader2.Read
        If Not myReader2.IsDBNull(0) Then
          Setup = myReader2.GetInt16(0)
        Else
          Setup = 0
        End If
      End While
      myReader2.Close()
      myConn.Close()
    Catch ex As SqlException
      ' Error numbers are examined only for this HResult. Other SqlExceptions are neither logged
      ' nor handled further.
      If ex.HResult = -2146232060 Then
        Select Case ex.Number
          Case 208    ' Invalid object name
          Case 207    'Invalid Column name
            myCmd.CommandText = "ALTER TABLE [tblSetup] ADD [" & Fält & "] SMALLINT NULL"
            myCmd.ExecuteNonQuery()
            If Fält = "HelaDagen" Then
              myCmd.CommandText = "UPDATE [tblSetup] SET [HelaDagen]=1"
              myCmd.ExecuteNonQuery()
            End If
          Case Else
            LogERR("Error=" & ex.HResult, ex.Message, "HämtaSetup16")
        End Select
      End If
    Catch ex As Exception
      ' For non-SQL exceptions with the same HResult, the column is created on a fresh connection.
      ' For HelaDagen, the new column is then set to 1 on every row of tblSetup.
      If ex.HResult = -2146232060 Then
        myConn.Close()
        ConnectToDB()
        If myConn.State = ConnectionState.Closed Then myConn.Open()
        myCmd = myConn.CreateCommand
        myCmd.CommandText = "ALTER TABLE [tblSetup] ADD [" & Fält & "] SMALLINT NULL"
        myCmd.ExecuteNonQuery()
        Setup = 0
        If Fält = "HelaDagen" Then
          myCmd.CommandText = "UPDATE [tblSetup] SET [HelaDagen]=1"
          myCmd.ExecuteNonQuery()
        End If
      Else
        LogERR("Error=" & ex.HResult, ex.Message, "HämtaSetup16")
      End If
    Finally
      If myReader2 IsNot Nothing Then myReader2.Close()
      myConn.Close()
    End Try
    Return Setup
  End Function
End Module

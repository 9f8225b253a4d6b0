''' <summary>
''' Readers of the licence file's hex format, and the time and category helpers of the sync.
''' </summary>
Module Rutiner

    ''' <summary>
    ''' Two hex digits to their number: "4F" gives 79.
    ''' </summary>
    Public Function HexToDec(ByVal sHex As String) As Integer
        Return Convert.ToInt32(sHex, 16)
    End Function

    ''' <summary>
    ''' The text of a value with each character as two hex digits: 12345 gives "3132333435".
    ''' </summary>
    Public Function StringToHex(ByVal Värde As Object) As String
        Dim sUt As String = ""
        For Each c As Char In CStr(Värde)
            sUt &= Right("0" & Hex(Asc(c)), 2)
        Next
        Return sUt
    End Function

    ''' <summary>
    ''' Hex till bin: a field of two decimal digits giving its length and then that many hex digits,
    ''' to binary digits, four a hex digit.
    ''' </summary>
    Public Function HexToString(ByVal sFält As String) As String
        Dim sUt As String = ""
        For Each c As Char In Mid(sFält, 3, CInt(Left(sFält, 2)))
            sUt &= Right("000" & Convert.ToString(Convert.ToInt32(c.ToString, 16), 2), 4)
        Next
        Return sUt
    End Function

    ''' <summary>
    ''' Bin till string: every eight binary digits to one character.
    ''' </summary>
    Public Function HexToCha(ByVal sBin As String) As String
        Dim sUt As String = ""
        For I As Integer = 1 To Len(sBin) - 7 Step 8
            sUt &= Chr(Convert.ToInt32(Mid(sBin, I, 8), 2))
        Next
        Return sUt
    End Function

    ''' <summary>
    ''' A packed clock time as Startkl and Slutkl hold it to "HH:mm": 830 gives "08:30".
    ''' </summary>
    Public Function CnvTimMin(ByVal Kl As Integer) As String
        Return Format(Kl \ 100, "00") & ":" & Format(Kl Mod 100, "00")
    End Function

    Public Function BeräknaMinuter(ByVal Start As Date, ByVal Slut As Date) As Integer
        Return DateDiff(DateInterval.Minute, Start, Slut)
    End Function

    ''' <summary>
    ''' The minutes of a timed appointment. On one day the minutes from start to end; across days
    ''' each day counts only its working time between ArbTidStart and ArbTidSlut (half-hours).
    ''' </summary>
    Public Function HeladagenKl(ByVal Start As Date, ByVal Slut As Date) As Integer
        If Start.Date = Slut.Date Then Return BeräknaMinuter(Start, Slut)
        Dim Minuter As Integer = 0
        Dim Dag As Date = Start.Date
        Do While Dag <= Slut.Date
            Dim DagStart As Date = Dag.AddMinutes(Settings.ArbTidStart * 30)
            Dim DagSlut As Date = Dag.AddMinutes(Settings.ArbTidSlut * 30)
            If Start > DagStart Then DagStart = Start
            If Slut < DagSlut Then DagSlut = Slut
            If DagSlut > DagStart Then Minuter += BeräknaMinuter(DagStart, DagSlut)
            Dag = Dag.AddDays(1)
        Loop
        Return Minuter
    End Function

    ''' <summary>
    ''' The filter number whose name in NamnKategori equals the category text, trimmed and without
    ''' regard to case; 0 when there is none.
    ''' </summary>
    Public Function SökFilter(ByVal Kategori As String) As Integer
        If NamnKategori Is Nothing Or Len(Trim(Kategori)) = 0 Then Return 0
        For i As Integer = 1 To NamnKategori.Count - 1
            If String.Equals(Trim(NamnKategori(i)), Trim(Kategori), StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return 0
    End Function
End Module

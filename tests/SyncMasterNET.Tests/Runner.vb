Imports System.Reflection
''' <summary>
''' Runs every public method of the modules whose names end in "Tests", in their order, and ends
''' with the line "N passed, N failed". With "child" as first argument it is the child process
''' that runs a whole sync, since AvslutaPrg ends the process.
''' Arguments: port of the SQL Server stand-in [child mode NoTab].
''' </summary>
Module Runner
    <STAThread()>
    Sub Main(ByVal args As String())
        Port = args(0)
        If args.Length > 1 AndAlso args(1) = "child" Then
            Barn(args(2), CInt(args(3)))
            Return
        End If
        Dim Godkända, Fel As Integer
        For Each t In GetType(Runner).Assembly.GetTypes().Where(Function(x) x.Name.EndsWith("Tests"))
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                Try
                    m.Invoke(Nothing, Nothing)
                    Console.WriteLine("PASS " & t.Name & "." & m.Name)
                    Godkända += 1
                Catch ex As TargetInvocationException
                    Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & ex.InnerException.Message)
                    Fel += 1
                End Try
            Next
        Next
        Console.WriteLine(Godkända & " passed, " & Fel & " failed")
        Environment.Exit(If(Fel = 0, 0, 1))
    End Sub

    Public Sub Kontroll(ByVal Villkor As Boolean, ByVal Text As String)
        If Not Villkor Then Throw New Exception(Text)
    End Sub

    Public Sub Lika(ByVal Väntat As Object, ByVal Fått As Object, ByVal Text As String)
        If Not Equals(CStr(Väntat), CStr(Fått)) Then Throw New Exception(Text & ": expected [" & CStr(Väntat) & "], got [" & CStr(Fått) & "]")
    End Sub
End Module

Imports System.Data.SqlClient
''' <summary>
''' Builds the SQL Server connections from tidplan.ini's [Connection] values in gsDBConn.
''' Authentication 0 is Windows integrated security, any other value the SQL Server login.
''' </summary>
Module Connect
    Private ConnSchema As String

    Private Function ConnString(ByVal Databas As String) As String
        Dim sConn As String = "Data Source=" & gsDBConn.Servername
        If Len(Databas) > 0 Then sConn &= ";Initial Catalog=" & Databas
        If gsDBConn.Authentication Then
            sConn &= ";User ID=" & gsDBConn.Username & ";Password=" & gsDBConn.Password
        Else
            sConn &= ";Integrated Security=True"
        End If
        Return sConn
    End Function

    ''' <summary>
    ''' myConn to the current database gsSchema; the same connection while gsSchema is unchanged.
    ''' </summary>
    Public Sub ConnectToDB()
        If myConn Is Nothing OrElse ConnSchema <> gsSchema Then
            If myConn IsNot Nothing Then myConn.Close()
            myConn = New SqlConnection(ConnString(gsSchema))
            ConnSchema = gsSchema
        End If
    End Sub

    ''' <summary>
    ''' A connection of the caller's own to the current database.
    ''' </summary>
    Public Sub ConnectToDBUpp(ByRef conn As SqlConnection)
        conn = New SqlConnection(ConnString(gsSchema))
    End Sub

    ''' <summary>
    ''' ConnEP to the settings database: the login's default database.
    ''' </summary>
    Public Sub ConnectToDB_EP()
        ConnEP = New SqlConnection(ConnString(""))
    End Sub
End Module

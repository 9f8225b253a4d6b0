Imports System.Net
Imports System.Security
Imports System.Threading
Imports Microsoft.Exchange.WebServices.Data
Imports Microsoft.Identity.Client

Module Program

    ''' <summary>
    ''' The single EWS scope requested on every token call and passed to each MSAL acquisition.
    ''' </summary>
    Dim Scopes As String() = { "https://outlook.office365.com/EWS.AccessAsUser.All" }
    Dim authority As String
    ''' <summary>
    ''' The shared EWS client; the connection routines set its Url, Credentials and headers in place
    ''' rather than creating a new instance.
    ''' </summary>
    Public exch As New ExchangeService(ExchangeVersion.Exchange2013_SP1)

    Private serverURI As New System.Uri("https://outlook.office365.com/ews/exchange.asmx")
    ''' <summary>
    ''' Written by every login function and read by the connection loops to decide whether a token
    ''' exists; each connection routine resets it to Nothing before its loop, so only a token from
    ''' that connection ends the loop.
    ''' </summary>
    Private authResult As AuthenticationResult = Nothing
    Public pca As IPublicClientApplication

    ''' <summary>
    ''' Each login function clears this on entry and sets it when its own token attempt fails, so it
    ''' only reflects the most recent attempt.
    ''' </summary>
    Public Noresult As Boolean
    Public Const sAuth0 As String = "Modern Authentication (OAuth 2.0)"
    Public Const sAuth1 As String = "Basic Authentication (Legacy)"


    ' Set the authority to your specific tenant
    Public sub InitializeAuth()
        ' The authority is the tenant-specific sign-in endpoint, and InitializeAuth must run
        ' before any login function because they all use pca.
        authority = $"https://login.microsoftonline.com/{global1.Settings.TenantID}/"
        ' Initialize the MSAL library by building a PublicClientApplication
        pca = PublicClientApplicationBuilder.Create(global1.Settings.ClientID).WithAuthority(authority).Build()

        ' Enable the token cache
        TokenCacheHelper.EnableSerialization(pca.UserTokenCache)

    End sub

    ''' <summary>
    ''' Builds EWS credentials from the stored authentication type: 0 uses a bearer token, 1 uses
    ''' the stored username and password.
    ''' </summary>
    Public Sub ExchangeServerConnection()
        Dim Cnt As Integer
        Dim skip As Boolean = False
        Select Case Global1.Settings.TypAuth
            Case 0 'Modern Authentication (OAuth 2.0)
                Try
                    ' On a renewal the existing pca and its token cache are kept, so the silent
                    ' attempt can reuse the cached account; otherwise a fresh client is built.
                    If Not Global1.RenewToken Then InitializeAuth()
                    authResult = Nothing
                    Do
                        ' Each pass tries silent acquisition, then username/password if that
                        ' attempt flagged failure, and checks the shared authResult afterwards.
                        ' Each attempt runs on the thread pool and is waited for before the flag
                        ' is read.
                        System.Threading.Tasks.Task.Run(Function() LoginAsync()).Wait() 'First login
                        If Noresult Then System.Threading.Tasks.Task.Run(Function() Login2Async()).Wait() 'Second log in in case of LoginAsync() fail
                        ' Success is detected only through the shared field, not through the
                        ' functions' return values.
                        If authResult IsNot Nothing Then skip = True
                        Thread.Sleep(2000)
                        Cnt = Cnt + 1
                    Loop While Not (skip Or Cnt = 90)

                    ' Cnt reaches 90 only when no token was seen: 90 passes at 2000 ms each is at
                    ' least 180 seconds of waiting before giving up.
                    If Cnt = 90 Then
                        ' Clearing the flag makes the next connection attempt rebuild the MSAL
                        ' client instead of reusing it.
                        Global1.RenewToken = False
                        ' connect fail - Exit
                        Call RunSynk.StartSynk()
                        Exit Sub
                    End If
                    exch.Url = New System.Uri("https://outlook.office365.com/EWS/Exchange.asmx")
                    exch.UseDefaultCredentials = True
                    exch.Credentials = New OAuthCredentials(authResult.AccessToken)
                    ' These headers route requests for the sync mailbox and are added on every
                    ' successful modern login.
                    exch.HttpHeaders.Add("X-AnchorMailbox", Global1.Settings.UserSynk)
                    exch.HttpHeaders.Add("X-PreferServerAffinity", "true")
                Catch ex As Exception
                    ' Exceptions with this HResult end the attempt without being logged.
                    If ex.HResult <> -2147024809 Then
                        Logg.LogERR($"Error={ex.HResult}", ex.Message, "Login Modern auth")
                    End If
                End Try
            Case 1 'Basic Authentication (Legacy)
                Try
                    exch.Url = New System.Uri("https://outlook.office365.com/EWS/Exchange.asmx")
                    exch.UseDefaultCredentials = False
                    exch.Credentials = New NetworkCredential(Global1.Settings.UserSynk, Global1.Settings.PassWLSynk)
                Catch ex As Exception
                    Logg.LogERR($"Error={ex.HResult}", ex.Message, "Login Basic auth")
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Unlike ExchangeServerConnection, this always rebuilds the client, falls back to an
    ''' interactive sign-in and counts passes in Global1.cnt. It loops until a token appears or an
    ''' attempt fails; a failure is logged and passed on to the caller.
    ''' </summary>
    Public Sub ExchangeServerConnectionTest()
        Dim skip As Boolean = False
        Select Case Global1.Settings.TypAuth
            Case 0 'Modern Authentication (OAuth 2.0)
                InitializeAuth()
                authResult = Nothing
                Try
                    Do
                        Global1.cnt = Global1.cnt + 1
                        System.Threading.Tasks.Task.Run(Function() LoginAsyncTest()).Wait()
                        If authResult IsNot Nothing Then skip = True
                        Thread.Sleep(2000)
                    Loop While Not (skip Or Noresult)
                    exch.Url = New System.Uri("https://outlook.office365.com/EWS/Exchange.asmx")
                    exch.UseDefaultCredentials = True
                    exch.Credentials = New OAuthCredentials(authResult.AccessToken)
                Catch ex As Exception
                    Logg.LogERR($"Error={ex.HResult}", ex.Message, "Login Modern auth")
                    Throw
                End Try
            Case 1 'Basic Authentication (Legacy)
                Try
                    exch.Url = New System.Uri("https://outlook.office365.com/EWS/Exchange.asmx")
                    exch.UseDefaultCredentials = False
                    exch.Credentials = New NetworkCredential(Global1.Settings.UserSynk, Global1.Settings.PassWLSynk)
                Catch ex As Exception
                    Logg.LogERR($"Error={ex.HResult}", ex.Message, "Login Basic auth")
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Logs the event, pauses, then sets the renewal flag so ExchangeServerConnection keeps the
    ''' current client and cache before reconnecting.
    ''' </summary>
    Public Sub RefreshToken()
        Logg.LogSynk("---", "Refresh token", 0, "")
        Winapi32.Sleep(60000)
        Global1.RenewToken = True
        ExchangeServerConnection()
    End Sub

    Private Async Function LoginAsync() As System.Threading.Tasks.Task(Of AuthenticationResult)
        ' Only the first cached account is used; with an empty cache firstAccount is Nothing.
        Dim accounts As IEnumerable(Of IAccount) = Await pca.GetAccountsAsync()
        Dim firstAccount = accounts.FirstOrDefault()
        Noresult = False
        Try
            authResult = Await pca.AcquireTokenSilent(Scopes, firstAccount).ExecuteAsync()

        Catch ex As MsalUiRequiredException
            ' A UI-required error with this HResult is not logged but still marks the attempt as
            ' failed.
            If ex.HResult <> -2146233088 Then
                Logg.LogERR($"Error={ex.HResult}", ex.Message, "LoginAsync")
            End If
            Noresult = True

        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", $"Error acquiring token silently:" + vbCrLf + ex.Message, "LoginAsync")
            Noresult = True
        End Try
        ' On failure this returns whatever token the field already held, not Nothing.
        Return authResult
    End Function

    Private Async Function Login2Async() As System.Threading.Tasks.Task(Of AuthenticationResult)
        Dim secureString As New SecureString()
        Noresult = False
        Try
            ' The password is copied one character at a time because MSAL's username/password call
            ' takes a SecureString.
            For Each c In Global1.Settings.PassWLSynk
                secureString.AppendChar(c)
            Next
            authResult = Await pca.AcquireTokenByUsernamePassword(Scopes, Global1.Settings.UserSynk, secureString).ExecuteAsync()
        Catch ex As MsalUiRequiredException
            Logg.LogERR($"Error={ex.HResult}", ex.Message, "Login2Async")
            Noresult = True
        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", $"Error acquiring token:" + vbCrLf + ex.Message, "Login2Async")
            Noresult = True
        End Try
        Return authResult
    End Function

    Private Async Function LoginAsyncTest() As System.Threading.Tasks.Task(Of AuthenticationResult)
        Dim accounts As IEnumerable(Of IAccount) = Await pca.GetAccountsAsync()
        Dim firstAccount = accounts.FirstOrDefault()
        Dim interactive As Boolean = False
        Noresult = False
        Try
            authResult = Await pca.AcquireTokenSilent(Scopes, firstAccount).ExecuteAsync()
            Logg.LogSynk("---", "Token Silent", 0, "")
        Catch ex As MsalUiRequiredException
            ' Only a UI-required error with this HResult leads to the interactive prompt; other
            ' failures are logged and skip it.
            If ex.HResult = -2146233088 Then
                interactive = True
            Else
                Logg.LogERR($"Error={ex.HResult}", ex.Message, "LoginAsync")
                Noresult = True
            End If
        Catch ex As Exception
            Logg.LogERR($"Error={ex.HResult}", $"Error acquiring token silently:" + vbCrLf + ex.Message, "LoginAsync")
            Noresult = True
        End Try
        If interactive Then
            Try
                authResult = Await pca.AcquireTokenInteractive(Scopes).ExecuteAsync()
                Logg.LogSynk("---", "Token Interactive", 0, "")
            Catch ex As Exception 
                    Logg.LogERR($"Error={ex.HResult}", ex.Message, "LoginAsync")
                    Noresult = True
            End Try
        End If
        ' Returns the shared field, so a failed interactive attempt still yields any earlier
        ' token.
        Return authResult
    End Function

    Public Async Function LogoutAsync() As System.Threading.Tasks.Task(Of AuthenticationResult)
        Dim accounts As IEnumerable(Of IAccount) = Await pca.GetAccountsAsync()

        ' With no cached accounts nothing is removed; otherwise only the first account is signed
        ' out, and MSAL errors are logged, not rethrown.
        If accounts.Any() Then

            Try
                Await pca.RemoveAsync(accounts.FirstOrDefault())
            Catch ex As MsalException
                Logg.LogERR($"Error={ex.HResult}", "Error signing-out user:" + ex.Message, "LogoutAsync")
            End Try
        End If
        ' Always returns Nothing; callers can only rely on its completion.
        Return Nothing
    End Function

End Module

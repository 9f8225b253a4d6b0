Imports System.IO
Imports Microsoft.Identity.Client
''' <summary>
''' Keeps MSAL's user token cache in a file beside the program between runs.
''' </summary>
Public Class TokenCacheHelper
    Private Shared ReadOnly CacheFil As String = Application.StartupPath & "\msalcache.bin"

    Public Shared Sub EnableSerialization(ByVal tokenCache As ITokenCache)
        tokenCache.SetBeforeAccess(Sub(args)
                                       If File.Exists(CacheFil) Then args.TokenCache.DeserializeMsalV3(File.ReadAllBytes(CacheFil))
                                   End Sub)
        tokenCache.SetAfterAccess(Sub(args)
                                      If args.HasStateChanged Then File.WriteAllBytes(CacheFil, args.TokenCache.SerializeMsalV3())
                                  End Sub)
    End Sub
End Class

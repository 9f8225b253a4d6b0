' Stands in for the EWS Managed API and the Exchange server: the service object, its
' credentials, errors and id conversion, working on the local mailbox store (Store.vb).
Imports System.Net

Public Enum ExchangeVersion
    Exchange2013_SP1
End Enum

Public Class ExchangeService
    Friend ReadOnly Version As ExchangeVersion

    Public Sub New(requestedServerVersion As ExchangeVersion)
        Version = requestedServerVersion
    End Sub

    Public Property Url As Uri
    ' A System.Net.NetworkCredential or an OAuthCredentials.
    Public Property Credentials As Object
    ' Kept as set; the process has no Windows account that a mailbox here would accept, so
    ' without Credentials a call is refused.
    Public Property UseDefaultCredentials As Boolean
    Public ReadOnly Property HttpHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ' Every call starts here: the server must be named and the caller signed in. Gives the
    ' service's own mailbox: the user name, or the X-AnchorMailbox header with a token.
    Friend Function Check() As String
        If Url Is Nothing Then Throw New Exception("The Url of the ExchangeService must be set before a call is made.")
        If TypeOf Credentials Is NetworkCredential Then
            Dim nc = DirectCast(Credentials, NetworkCredential)
            If Not String.IsNullOrEmpty(nc.UserName) Then Return nc.UserName.Trim().ToLower()
        ElseIf TypeOf Credentials Is OAuthCredentials Then
            If Not String.IsNullOrEmpty(DirectCast(Credentials, OAuthCredentials).Token) Then
                Dim anchor As String = Nothing
                HttpHeaders.TryGetValue("X-AnchorMailbox", anchor)
                Return If(anchor, "").Trim().ToLower()
            End If
        End If
        Throw New Exception("The request failed. The remote server returned an error: (401) Unauthorized.")
    End Function

    ' Items of a folder of the service's own mailbox.
    Public Function FindItems(folderName As WellKnownFolderName, view As ItemView) As FindItemsResults(Of Item)
        Dim own = Check()
        Return Folder.Bind(Me, New FolderId(folderName, own), New PropertySet()).FindItems(Nothing, view)
    End Function

    ' A batch load needs at least one item, as a batch request to the server does.
    Public Sub LoadPropertiesForItems(items As IEnumerable(Of Item), propertySet As PropertySet)
        Check()
        If Not items.Any() Then Throw New ArgumentException("The collection is empty.", "items")
        For Each i In items
            i.Fetch(propertySet)
        Next
    End Sub

    Public Function ConvertId(id As AlternateIdBase, destinationFormat As IdFormat) As AlternateIdBase
        Check()
        Dim a = DirectCast(id, AlternateId)
        Dim bytes = If(a.Format = IdFormat.EwsId, FromEwsId(a.UniqueId), FromHex(a.UniqueId))
        Dim address As String = Nothing, storeId As String = Nothing
        SplitIdBytes(bytes, address, storeId)
        Dim r As New AlternateId()
        r.Format = destinationFormat
        r.Mailbox = a.Mailbox
        r.UniqueId = If(destinationFormat = IdFormat.EwsId, Convert.ToBase64String(bytes), ToHex(bytes))
        Return r
    End Function

    Public Function ConvertIds(ids As IEnumerable(Of AlternateIdBase), destinationFormat As IdFormat) As ServiceResponseCollection(Of ConvertIdResponse)
        Dim r As New ServiceResponseCollection(Of ConvertIdResponse)
        For Each id In ids
            r.Responses.Add(New ConvertIdResponse(ConvertId(id, destinationFormat)))
        Next
        Return r
    End Function
End Class

Public Class OAuthCredentials
    Friend ReadOnly Token As String

    Public Sub New(token As String)
        Me.Token = token
    End Sub
End Class

' An error the server answers with; ErrorCode 304: the mailbox does not exist.
Public Class ServiceResponseException
    Inherits Exception

    Public ReadOnly Property ErrorCode As Integer

    Friend Sub New(code As Integer, message As String)
        MyBase.New(message)
        ErrorCode = code
    End Sub
End Class

Public Enum IdFormat
    EwsId
    HexEntryId
End Enum

Public MustInherit Class AlternateIdBase
    Public Property Format As IdFormat
End Class

Public Class AlternateId
    Inherits AlternateIdBase

    Public Sub New()
    End Sub

    Public Property Mailbox As String
    Public Property UniqueId As String
End Class

Public Class ConvertIdResponse
    Public ReadOnly Property ConvertedId As AlternateIdBase

    Friend Sub New(converted As AlternateIdBase)
        ConvertedId = converted
    End Sub
End Class

Public Class ServiceResponseCollection(Of T)
    Implements IEnumerable(Of T)
    Friend ReadOnly Responses As New List(Of T)

    Friend Sub New()
    End Sub

    Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Responses.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

' Stands in for the EWS Managed API and the Exchange server: this is the server's side, a local
' store that keeps each mailbox in a file instead of on an Exchange server.
'
' The store: one XML file per mailbox, named by its SMTP address in lower case plus ".xml"
' (e.g. "anna@firm.se.xml"), in the folder "mailboxes" beside the running program
' (AppDomain.CurrentDomain.BaseDirectory). A mailbox with no file does not exist (error 304).
' The file is read on every call and written on every change, so it may be edited by hand
' between calls. Format (all elements optional, defaults in brackets):
'
' <Mailbox>
'   <Calendar>
'     <Permission User="sync@firm.se" Level="Editor" ReadItems="2" EditItems="2" DeleteItems="2"
'                 CanCreateItems="true" />
'       User: the SMTP address PrimarySmtpAddress gives back, as written. Level: a name
'       (None, Owner, PublishingEditor, Editor, PublishingAuthor, Author, NoneditingAuthor,
'       Reviewer, Contributor, FreeBusyTimeOnly, FreeBusyTimeAndSubjectAndLocation, Custom) or
'       its number 0..11. ReadItems: 0 None, 1 TimeOnly, 2 TimeAndSubjectAndLocation, 3 FullDetails.
'       EditItems/DeleteItems: 0 None, 1 Owned, 2 All.
'     <Appointment Id="a1">                      Id: unique within the file, required
'       <Subject>Text</Subject>                  [none: Subject is Nothing]
'       <Start>2025-03-10T08:00:00</Start>       local time, yyyy-MM-ddTHH:mm:ss
'       <End>2025-03-10T09:00:00</End>           an all-day event ends at 00:00 the day after
'       <IsAllDayEvent>false</IsAllDayEvent>     true/false or 1/0 [false]
'       <Location>Place</Location>               [none: Location is Nothing]
'       <IsRecurring>false</IsRecurring>         [false]; a series is one item, not expanded
'       <Sensitivity>Normal</Sensitivity>        Normal or Private, or the number [Normal]
'       <Categories><Category>Work</Category></Categories>
'       <LegacyFreeBusyStatus>Busy</LegacyFreeBusyStatus>  Free, Tentative, Busy, OOF or 0..3 [Busy]
'       <LastModifiedTime>2025-03-01T12:00:00</LastModifiedTime>  set on every save and update
'       <Body>line 1&lt;br&gt;line 2</Body>      HTML; TextBody is it as plain text [empty]
'       <ReminderMinutesBeforeStart>15</ReminderMinutesBeforeStart>  [15]
'       <IsReminderSet>true</IsReminderSet>      [true]
'       <Attachments><Attachment Name="a.pdf">base64 of the file</Attachment></Attachments>
'     </Appointment>
'   </Calendar>
'   <DeletedItems> Appointment elements as in Calendar </DeletedItems>
' </Mailbox>
'
' Ids: an item's EWS id is the Base64 of the UTF-8 bytes "mailbox:Id"; its hex entry id is the
' same bytes in hex. A soft delete moves the element to DeletedItems under a new Id.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Friend Module MailboxStore
    Friend Const ErrNoMailbox As Integer = 304
    Friend Const ErrItemNotFound As Integer = 305
    Friend Const ErrMalformedId As Integer = 306

    ' Appointment properties kept in the store, in the order a new item is written.
    Friend ReadOnly AllProps As String() = {"Subject", "Start", "End", "IsAllDayEvent", "Location",
        "IsRecurring", "Sensitivity", "Categories", "LegacyFreeBusyStatus", "LastModifiedTime", "Body",
        "TextBody", "ReminderMinutesBeforeStart", "IsReminderSet"}

    Friend Function FileOf(address As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mailboxes", address.Trim().ToLower() & ".xml")
    End Function

    Friend Function OpenMailbox(address As String) As XDocument
        If String.IsNullOrWhiteSpace(address) OrElse Not File.Exists(FileOf(address)) Then
            Throw New ServiceResponseException(ErrNoMailbox, "The SMTP address '" & address & "' has no mailbox associated with it.")
        End If
        Return XDocument.Load(FileOf(address))
    End Function

    Friend Sub WriteMailbox(address As String, doc As XDocument)
        doc.Save(FileOf(address))
    End Sub

    Friend Function FolderOf(doc As XDocument, name As WellKnownFolderName) As XElement
        Dim el = doc.Root.Element(name.ToString())
        If el Is Nothing Then
            el = New XElement(name.ToString())
            doc.Root.Add(el)
        End If
        Return el
    End Function

    ' An item is looked for in every folder of the mailbox, as an id names an item, not a folder.
    Friend Function FindItem(doc As XDocument, storeId As String) As XElement
        Return doc.Root.Elements().Elements("Appointment").FirstOrDefault(Function(a) CStr(a.Attribute("Id")) = storeId)
    End Function

    Friend Function NewStoreId() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    ' ---- ids ----
    Friend Function IdBytes(address As String, storeId As String) As Byte()
        Return Encoding.UTF8.GetBytes(address.Trim().ToLower() & ":" & storeId)
    End Function

    Friend Sub SplitIdBytes(bytes As Byte(), ByRef address As String, ByRef storeId As String)
        Dim s = Encoding.UTF8.GetString(bytes)
        Dim i = s.IndexOf(":"c)
        If i < 1 OrElse i = s.Length - 1 OrElse s.Substring(0, i).IndexOf("@"c) < 0 Then
            Throw New ServiceResponseException(ErrMalformedId, "Id is malformed.")
        End If
        address = s.Substring(0, i)
        storeId = s.Substring(i + 1)
    End Sub

    Friend Function FromEwsId(ewsId As String) As Byte()
        Try
            Return Convert.FromBase64String(ewsId)
        Catch ex As FormatException
            Throw New ServiceResponseException(ErrMalformedId, "Id is malformed.")
        End Try
    End Function

    Friend Function FromHex(hex As String) As Byte()
        Dim b(hex.Length \ 2 - 1) As Byte
        Try
            If hex.Length Mod 2 <> 0 Then Throw New FormatException()
            For i = 0 To b.Length - 1
                b(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
            Next
        Catch ex As FormatException
            Throw New ServiceResponseException(ErrMalformedId, "Id is malformed.")
        End Try
        Return b
    End Function

    Friend Function ToHex(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", "")
    End Function

    ' ---- properties ----
    Friend Function IsTrue(s As String, dflt As Boolean) As Boolean
        If s Is Nothing Then Return dflt
        s = s.Trim().ToLower()
        Return s = "true" OrElse s = "1"
    End Function

    Friend Function ParseEnum(t As Type, s As String, dflt As Object) As Object
        If String.IsNullOrWhiteSpace(s) Then Return dflt
        Return [Enum].Parse(t, s.Trim(), True)
    End Function

    Friend Function ReadProp(el As XElement, name As String) As Object
        Dim x = el.Element(If(name = "TextBody", "Body", name))
        Dim s As String = If(x Is Nothing, Nothing, x.Value)
        Select Case name
            Case "Subject", "Location" : Return s
            Case "Body" : Return If(s, "")
            Case "TextBody" : Return HtmlToText(If(s, ""))
            Case "Start", "End", "LastModifiedTime"
                If String.IsNullOrWhiteSpace(s) Then Return Date.MinValue
                Return Date.Parse(s, CultureInfo.InvariantCulture)
            Case "IsAllDayEvent", "IsRecurring" : Return IsTrue(s, False)
            Case "IsReminderSet" : Return IsTrue(s, True)
            Case "ReminderMinutesBeforeStart" : Return If(String.IsNullOrWhiteSpace(s), 15, CInt(s))
            Case "Sensitivity" : Return ParseEnum(GetType(Sensitivity), s, Sensitivity.Normal)
            Case "LegacyFreeBusyStatus" : Return ParseEnum(GetType(LegacyFreeBusyStatus), s, LegacyFreeBusyStatus.Busy)
            Case "Categories"
                Dim l As New StringList
                If x IsNot Nothing Then
                    For Each c In x.Elements("Category")
                        l.Add(c.Value)
                    Next
                End If
                Return l
        End Select
        Return Nothing
    End Function

    Friend Sub WriteProp(el As XElement, name As String, value As Object)
        Select Case name
            Case "TextBody" ' follows Body
            Case "Categories"
                If el.Element("Categories") IsNot Nothing Then el.Element("Categories").Remove()
                Dim c As New XElement("Categories")
                If value IsNot Nothing Then
                    For Each v In DirectCast(value, StringList).Values
                        c.Add(New XElement("Category", v))
                    Next
                End If
                el.Add(c)
            Case "Start", "End", "LastModifiedTime"
                el.SetElementValue(name, CDate(value).ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture))
            Case "IsAllDayEvent", "IsRecurring", "IsReminderSet"
                el.SetElementValue(name, If(CBool(value), "true", "false"))
            Case Else
                el.SetElementValue(name, If(value Is Nothing, Nothing, value.ToString()))
        End Select
    End Sub

    ' LastModifiedTime: now, to the second, and always later than the time it had.
    Friend Sub Stamp(el As XElement)
        Dim t = Now
        t = t.AddTicks(-(t.Ticks Mod TimeSpan.TicksPerSecond))
        Dim prev = CDate(ReadProp(el, "LastModifiedTime"))
        If t <= prev Then t = prev.AddSeconds(1)
        WriteProp(el, "LastModifiedTime", t)
    End Sub

    Friend Sub ReadAttachments(el As XElement, col As AttachmentCollection)
        col.Files.Clear()
        Dim x = el.Element("Attachments")
        If x Is Nothing Then Return
        For Each a In x.Elements("Attachment")
            col.Files.Add(New KeyValuePair(Of String, Byte())(CStr(a.Attribute("Name")), Convert.FromBase64String(a.Value)))
        Next
    End Sub

    Friend Sub WriteAttachments(el As XElement, col As AttachmentCollection)
        If el.Element("Attachments") IsNot Nothing Then el.Element("Attachments").Remove()
        Dim x As New XElement("Attachments")
        For Each f In col.Files
            x.Add(New XElement("Attachment", New XAttribute("Name", f.Key), Convert.ToBase64String(f.Value)))
        Next
        el.Add(x)
    End Sub

    ' The plain text of an HTML body: line breaks and paragraph ends become CR LF, other tags go,
    ' entities are decoded.
    Friend Function HtmlToText(html As String) As String
        Dim t = Regex.Replace(html, "<(head|style|script)\b.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        t = Regex.Replace(t, "<\s*br\s*/?\s*>", vbCrLf, RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "</\s*(p|div)\s*>", vbCrLf, RegexOptions.IgnoreCase)
        t = Regex.Replace(t, "<[^>]*>", "")
        Return WebUtility.HtmlDecode(t)
    End Function
End Module

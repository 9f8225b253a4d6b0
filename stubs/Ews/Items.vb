' Stands in for the EWS Managed API and the Exchange server: items (appointments), their ids,
' properties and property sets, read from and written to the local mailbox store (Store.vb).
Imports System.IO
Imports System.Xml.Linq

Public Enum Sensitivity
    Normal = 0
    [Private] = 2
End Enum

Public Enum LegacyFreeBusyStatus
    Free = 0
    Tentative = 1
    Busy = 2
    OOF = 3
End Enum

Public Enum SendInvitationsMode
    SendToNone
End Enum

Public Enum SendInvitationsOrCancellationsMode
    SendToNone
End Enum

Public Enum ConflictResolutionMode
    AlwaysOverwrite
End Enum

' HardDelete removes the item for good; the other modes move it to the mailbox's Deleted Items.
Public Enum DeleteMode
    HardDelete
    SoftDelete
    MoveToDeletedItems
End Enum

Public Enum BasePropertySet
    FirstClassProperties
End Enum

' Property definitions are the names of the properties.
Public NotInheritable Class ItemSchema
    Public Const Id As String = "Id"
    Public Const Subject As String = "Subject"
    Public Const Categories As String = "Categories"
    Public Const Sensitivity As String = "Sensitivity"
    Public Const LastModifiedTime As String = "LastModifiedTime"
    Public Const TextBody As String = "TextBody"
    Public Const Body As String = "Body"
    Public Const ReminderMinutesBeforeStart As String = "ReminderMinutesBeforeStart"
    Public Const ParentFolderId As String = "ParentFolderId"
End Class

Public NotInheritable Class AppointmentSchema
    Public Const Start As String = "Start"
    Public Const [End] As String = "End"
    Public Const IsAllDayEvent As String = "IsAllDayEvent"
    Public Const Location As String = "Location"
    Public Const IsRecurring As String = "IsRecurring"
    Public Const LegacyFreeBusyStatus As String = "LegacyFreeBusyStatus"
End Class

' Which properties a call loads. An empty set loads only the id; the first-class properties are
' all but TextBody (and a folder's Permissions).
Public Class PropertySet
    Friend FirstClass As Boolean
    Friend ReadOnly Names As New HashSet(Of String)

    Public Sub New(ParamArray additionalProperties As String())
        Names.UnionWith(additionalProperties)
    End Sub

    Public Sub New(baseSet As BasePropertySet, ParamArray additionalProperties As String())
        Me.New(additionalProperties)
        FirstClass = (baseSet = BasePropertySet.FirstClassProperties)
    End Sub

    Friend Function Has(name As String) As Boolean
        Return Names.Contains(name) OrElse (FirstClass AndAlso name <> "TextBody" AndAlso name <> "Permissions")
    End Function

    Friend Shared Function FirstClassSet() As PropertySet
        Return New PropertySet(BasePropertySet.FirstClassProperties)
    End Function

    Friend Shared Function Everything() As PropertySet
        Return New PropertySet(BasePropertySet.FirstClassProperties, "TextBody")
    End Function
End Class

Public Class ItemId
    Public ReadOnly Property UniqueId As String

    Public Sub New(uniqueId As String)
        Me.UniqueId = uniqueId
    End Sub

    Public Shared Widening Operator CType(uniqueId As String) As ItemId
        Return New ItemId(uniqueId)
    End Operator
End Class

Public Class StringList
    Friend ReadOnly Values As New List(Of String)

    Public Sub New()
    End Sub

    Public Sub Add(s As String)
        Values.Add(s)
    End Sub

    Public Overrides Function ToString() As String
        Return String.Join(", ", Values)
    End Function
End Class

Public Class AttachmentCollection
    Friend ReadOnly Files As New List(Of KeyValuePair(Of String, Byte()))
    Friend Changed As Boolean

    Friend Sub New()
    End Sub

    Public Sub Clear()
        Files.Clear()
        Changed = True
    End Sub

    ' Reads the file now; a missing file fails here.
    Public Sub AddFileAttachment(fileName As String)
        ' EWS opens an attachment's file only when the item is saved, so a missing file fails at
        ' Save there, not at this call.
        Files.Add(New KeyValuePair(Of String, Byte())(Path.GetFileName(fileName), File.ReadAllBytes(fileName)))
        Changed = True
    End Sub
End Class

Public Class Item
    Friend Service As ExchangeService
    Friend Address As String ' mailbox that holds the item, once saved or bound
    Friend StoreId As String
    Friend ReadOnly Props As New Dictionary(Of String, Object)
    Friend ReadOnly Changed As New HashSet(Of String)
    Private mId As ItemId
    Private ReadOnly mAttachments As New AttachmentCollection

    Friend Sub New(service As ExchangeService)
        Me.Service = service
    End Sub

    Friend Function GetP(name As String) As Object
        If Not Props.ContainsKey(name) Then
            ' This stub throws a plain Exception, where EWS throws ServiceObjectPropertyException
            ' for a property that was neither loaded nor assigned.
            Throw New Exception("The property " & name & " has not been loaded or assigned; request it in the PropertySet.")
        End If
        Return Props(name)
    End Function

    Friend Sub SetP(name As String, value As Object)
        Props(name) = value
        Changed.Add(name)
    End Sub

    Friend Sub SetId(ewsId As String)
        SplitIdBytes(FromEwsId(ewsId), Address, StoreId)
        mId = New ItemId(ewsId)
    End Sub

    ' The item's element in its mailbox file.
    Friend Function Locate(ByRef doc As XDocument) As XElement
        If StoreId Is Nothing Then Throw New ServiceResponseException(ErrItemNotFound, "Item not found: the item has not been saved.")
        doc = OpenMailbox(Address)
        Dim el = FindItem(doc, StoreId)
        If el Is Nothing Then Throw New ServiceResponseException(ErrItemNotFound, "Item not found in mailbox " & Address & ".")
        Return el
    End Function

    Friend Sub Fill(el As XElement, ps As PropertySet)
        For Each p In AllProps
            If ps.Has(p) Then
                Props(p) = ReadProp(el, p)
                Changed.Remove(p)
            End If
        Next
        If ps.Has("Attachments") Then
            ReadAttachments(el, mAttachments)
            mAttachments.Changed = False
        End If
    End Sub

    Friend Sub Fetch(ps As PropertySet)
        Fill(Locate(Nothing), ps)
    End Sub

    ' Keeps only what a find's property set asked for.
    Friend Sub Restrict(ps As PropertySet)
        For Each k In Props.Keys.ToList()
            If Not ps.Has(k) Then Props.Remove(k)
        Next
        If Not ps.Has("Attachments") Then mAttachments.Files.Clear()
    End Sub

    Public Sub Load(propertySet As PropertySet)
        Service.Check()
        Fetch(propertySet)
    End Sub

    Public ReadOnly Property Id As ItemId
        Get
            Return mId
        End Get
    End Property

    Public Property Subject As String
        Get
            Return GetP("Subject")
        End Get
        Set(value As String)
            SetP("Subject", value)
        End Set
    End Property

    ' HTML, as EWS takes a body given as a string.
    Public Property Body As String
        Get
            Return GetP("Body")
        End Get
        Set(value As String)
            SetP("Body", value)
            ' TextBody follows the new body at once and without being marked changed, whereas EWS
            ' TextBody is read-only and is filled only when the item is loaded again from the
            ' server.
            Props("TextBody") = HtmlToText(If(value, ""))
        End Set
    End Property

    Public ReadOnly Property TextBody As String
        Get
            Return GetP("TextBody")
        End Get
    End Property

    Public Property Categories As StringList
        Get
            Return GetP("Categories")
        End Get
        Set(value As StringList)
            SetP("Categories", value)
        End Set
    End Property

    Public ReadOnly Property Sensitivity As Sensitivity
        Get
            Return GetP("Sensitivity")
        End Get
    End Property

    Public ReadOnly Property LastModifiedTime As Date
        Get
            Return GetP("LastModifiedTime")
        End Get
    End Property

    Public Property ReminderMinutesBeforeStart As Integer
        Get
            Return GetP("ReminderMinutesBeforeStart")
        End Get
        Set(value As Integer)
            SetP("ReminderMinutesBeforeStart", value)
        End Set
    End Property

    Public Property IsReminderSet As Boolean
        Get
            Return GetP("IsReminderSet")
        End Get
        Set(value As Boolean)
            SetP("IsReminderSet", value)
        End Set
    End Property

    Public ReadOnly Property Attachments As AttachmentCollection
        Get
            Return mAttachments
        End Get
    End Property

    ' Creates the item in a folder; properties not assigned take the store's defaults.
    Friend Sub SaveTo(folder As FolderId)
        Service.Check()
        Dim doc = OpenMailbox(folder.Address)
        Dim sid = NewStoreId()
        Dim el As New XElement("Appointment", New XAttribute("Id", sid))
        For Each p In AllProps
            WriteProp(el, p, If(Props.ContainsKey(p), Props(p), ReadProp(el, p)))
        Next
        WriteAttachments(el, mAttachments)
        Stamp(el)
        FolderOf(doc, folder.Name).Add(el)
        WriteMailbox(folder.Address, doc)
        SetId(Convert.ToBase64String(IdBytes(folder.Address, sid)))
        Changed.Clear()
        mAttachments.Changed = False
    End Sub

    ' Writes the properties changed since the item was loaded.
    Friend Sub UpdateStore()
        Service.Check()
        If Changed.Count = 0 AndAlso Not mAttachments.Changed Then Return
        Dim doc As XDocument = Nothing
        Dim el = Locate(doc)
        For Each p In Changed
            WriteProp(el, p, Props(p))
        Next
        If mAttachments.Changed Then WriteAttachments(el, mAttachments)
        Stamp(el)
        WriteMailbox(Address, doc)
        Changed.Clear()
        mAttachments.Changed = False
    End Sub

    Friend Sub DeleteFromStore(mode As DeleteMode)
        Service.Check()
        Dim doc As XDocument = Nothing
        Dim el = Locate(doc)
        el.Remove()
        ' SoftDelete also moves the item to Deleted Items here, whereas Exchange puts a
        ' soft-deleted item in the Recoverable Items store, out of every folder's view.
        If mode <> DeleteMode.HardDelete Then
            el.SetAttributeValue("Id", NewStoreId())
            FolderOf(doc, WellKnownFolderName.DeletedItems).Add(el)
        End If
        WriteMailbox(Address, doc)
    End Sub
End Class

Public Class Appointment
    Inherits Item

    Public Sub New(service As ExchangeService)
        MyBase.New(service)
    End Sub

    Public Shared Function Bind(service As ExchangeService, id As ItemId) As Appointment
        Return Bind(service, id, PropertySet.FirstClassSet())
    End Function

    Public Shared Function Bind(service As ExchangeService, id As ItemId, propertySet As PropertySet) As Appointment
        service.Check()
        Dim a As New Appointment(service)
        a.SetId(id.UniqueId)
        a.Fetch(propertySet)
        Return a
    End Function

    ' No attendees are kept, so there is no one to invite.
    Public Sub Save(destinationFolderId As FolderId, sendInvitationsMode As SendInvitationsMode)
        SaveTo(destinationFolderId)
    End Sub

    ' Always overwrites: the changed properties replace what the store holds.
    Public Sub Update(conflictResolutionMode As ConflictResolutionMode, sendInvitationsOrCancellationsMode As SendInvitationsOrCancellationsMode)
        UpdateStore()
    End Sub

    Public Sub Delete(deleteMode As DeleteMode)
        DeleteFromStore(deleteMode)
    End Sub

    Public Property Start As Date
        Get
            Return GetP("Start")
        End Get
        Set(value As Date)
            SetP("Start", value)
        End Set
    End Property

    Public Property [End] As Date
        Get
            Return GetP("End")
        End Get
        Set(value As Date)
            SetP("End", value)
        End Set
    End Property

    Public Property IsAllDayEvent As Boolean
        Get
            Return GetP("IsAllDayEvent")
        End Get
        Set(value As Boolean)
            SetP("IsAllDayEvent", value)
        End Set
    End Property

    Public Property Location As String
        Get
            Return GetP("Location")
        End Get
        Set(value As String)
            SetP("Location", value)
        End Set
    End Property

    Public ReadOnly Property IsRecurring As Boolean
        Get
            Return GetP("IsRecurring")
        End Get
    End Property

    Public Property LegacyFreeBusyStatus As LegacyFreeBusyStatus
        Get
            Return GetP("LegacyFreeBusyStatus")
        End Get
        Set(value As LegacyFreeBusyStatus)
            SetP("LegacyFreeBusyStatus", value)
        End Set
    End Property
End Class

' Stands in for the EWS Managed API and the Exchange server: folders, their permissions, and
' finding items in them (views, search filters, ordering), over the local mailbox store (Store.vb).
Imports System.Collections.ObjectModel
Imports System.Xml.Linq

Public Enum WellKnownFolderName
    Calendar
    DeletedItems
End Enum

Public Enum ItemTraversal
    Shallow
End Enum

Public Enum SortDirection
    Ascending
End Enum

Public Enum LogicalOperator
    [And]
End Enum

Public Enum FolderPermissionLevel
    None = 0
    Owner = 1
    PublishingEditor = 2
    Editor = 3
    PublishingAuthor = 4
    Author = 5
    NoneditingAuthor = 6
    Reviewer = 7
    Contributor = 8
    FreeBusyTimeOnly = 9
    FreeBusyTimeAndSubjectAndLocation = 10
    Custom = 11
End Enum

Public NotInheritable Class FolderSchema
    Public Const Permissions As String = "Permissions"
End Class

Public Class Mailbox
    Friend ReadOnly Address As String

    Public Sub New(smtpAddress As String)
        Address = smtpAddress
    End Sub
End Class

Public Class FolderId
    Friend ReadOnly Name As WellKnownFolderName
    Friend ReadOnly Address As String

    Public Sub New(folderName As WellKnownFolderName, smtpAddress As String)
        Name = folderName
        ' The address is trimmed and lowercased here, so case and surrounding spaces never tell
        ' two mailboxes apart, whereas EWS keeps the Mailbox address as it was given.
        Address = If(smtpAddress, "").Trim().ToLower()
    End Sub

    Public Sub New(folderName As WellKnownFolderName, mailbox As Mailbox)
        Me.New(folderName, mailbox.Address)
    End Sub
End Class

Public Class UserId
    Public ReadOnly Property PrimarySmtpAddress As String

    Friend Sub New(address As String)
        PrimarySmtpAddress = address
    End Sub
End Class

' ReadItems: 0 None, 1 TimeOnly, 2 TimeAndSubjectAndLocation, 3 FullDetails. EditItems, DeleteItems:
' 0 None, 1 Owned, 2 All.
Public Class FolderPermission
    Public ReadOnly Property UserId As UserId
    Public ReadOnly Property PermissionLevel As FolderPermissionLevel
    Public ReadOnly Property ReadItems As Integer
    Public ReadOnly Property EditItems As Integer
    Public ReadOnly Property DeleteItems As Integer
    Public ReadOnly Property CanCreateItems As Boolean

    Friend Sub New(el As XElement)
        UserId = New UserId(CStr(el.Attribute("User")))
        PermissionLevel = ParseEnum(GetType(FolderPermissionLevel), CStr(el.Attribute("Level")), FolderPermissionLevel.None)
        ReadItems = CInt(If(CStr(el.Attribute("ReadItems")), "0"))
        EditItems = CInt(If(CStr(el.Attribute("EditItems")), "0"))
        DeleteItems = CInt(If(CStr(el.Attribute("DeleteItems")), "0"))
        CanCreateItems = IsTrue(CStr(el.Attribute("CanCreateItems")), False)
    End Sub
End Class

Public Class OrderByCollection
    Friend ReadOnly Keys As New List(Of String)

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' sortDirection is ignored and every key sorts ascending, whereas EWS honours the direction
    ''' passed.
    ''' </summary>
    Public Sub Add(propertyDefinition As String, sortDirection As SortDirection)
        Keys.Add(propertyDefinition)
    End Sub
End Class

Public Class ItemView
    Friend ReadOnly PageSize As Integer

    Public Sub New(pageSize As Integer)
        Me.PageSize = pageSize
    End Sub

    Public Property PropertySet As PropertySet
    Public Property Traversal As ItemTraversal
    Public ReadOnly Property OrderBy As New OrderByCollection
End Class

Public Class CalendarView
    Friend ReadOnly StartDate As Date, EndDate As Date, MaxItems As Integer

    Public Sub New(startDate As Date, endDate As Date, maxItemsReturned As Integer)
        Me.StartDate = startDate
        Me.EndDate = endDate
        MaxItems = maxItemsReturned
    End Sub

    Public Property PropertySet As PropertySet
    Public Property Traversal As ItemTraversal
End Class

Public MustInherit Class SearchFilter
    Friend MustOverride Function Matches(props As Dictionary(Of String, Object)) As Boolean

    Friend Shared Function Compare(props As Dictionary(Of String, Object), name As String, value As Object, ByRef result As Integer) As Boolean
        If Not props.ContainsKey(name) OrElse props(name) Is Nothing OrElse value Is Nothing Then Return False
        result = Comparer.Default.Compare(props(name), Convert.ChangeType(value, props(name).GetType()))
        Return True
    End Function

    Public Class IsGreaterThanOrEqualTo
        Inherits SearchFilter
        Private ReadOnly Prop As String, Value As Object

        Public Sub New(propertyDefinition As String, value As Object)
            Prop = propertyDefinition
            Me.Value = value
        End Sub

        Friend Overrides Function Matches(props As Dictionary(Of String, Object)) As Boolean
            Dim r As Integer
            Return Compare(props, Prop, Value, r) AndAlso r >= 0
        End Function
    End Class

    Public Class IsLessThanOrEqualTo
        Inherits SearchFilter
        Private ReadOnly Prop As String, Value As Object

        Public Sub New(propertyDefinition As String, value As Object)
            Prop = propertyDefinition
            Me.Value = value
        End Sub

        Friend Overrides Function Matches(props As Dictionary(Of String, Object)) As Boolean
            Dim r As Integer
            Return Compare(props, Prop, Value, r) AndAlso r <= 0
        End Function
    End Class

    ' Case is ignored; a list property matches when one of its values holds the text.
    Public Class ContainsSubstring
        Inherits SearchFilter
        Private ReadOnly Prop As String, Value As String

        Public Sub New(propertyDefinition As String, value As String)
            Prop = propertyDefinition
            Me.Value = value
        End Sub

        Friend Overrides Function Matches(props As Dictionary(Of String, Object)) As Boolean
            If Not props.ContainsKey(Prop) OrElse props(Prop) Is Nothing Then Return False
            Dim vals As IEnumerable(Of String)
            If TypeOf props(Prop) Is StringList Then
                vals = DirectCast(props(Prop), StringList).Values
            Else
                vals = {props(Prop).ToString()}
            End If
            Return vals.Any(Function(v) v IsNot Nothing AndAlso v.IndexOf(Value, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function
    End Class

    Public Class SearchFilterCollection
        Inherits SearchFilter
        Private ReadOnly Filters As SearchFilter()

        Public Sub New(logicalOperator As LogicalOperator, ParamArray searchFilters As SearchFilter())
            Filters = searchFilters
        End Sub

        ' And: every filter must match.
        Friend Overrides Function Matches(props As Dictionary(Of String, Object)) As Boolean
            Return Filters.All(Function(f) f.Matches(props))
        End Function
    End Class
End Class

Public Class FindItemsResults(Of T)
    Implements IEnumerable(Of T)

    Public ReadOnly Property Items As New Collection(Of T)

    Friend Sub New()
    End Sub

    Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Items.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class Folder
    Friend Service As ExchangeService
    Friend Id As FolderId
    Private mPermissions As Collection(Of FolderPermission)

    Friend Sub New()
    End Sub

    Public Shared Function Bind(service As ExchangeService, id As FolderId, propertySet As PropertySet) As Folder
        service.Check()
        Dim doc = OpenMailbox(id.Address)
        Dim f As Folder = If(id.Name = WellKnownFolderName.Calendar, New CalendarFolder(), New Folder())
        f.Service = service
        f.Id = id
        If propertySet.Has("Permissions") Then
            f.mPermissions = New Collection(Of FolderPermission)
            For Each p In FolderOf(doc, id.Name).Elements("Permission")
                f.mPermissions.Add(New FolderPermission(p))
            Next
        End If
        Return f
    End Function

    Public ReadOnly Property Permissions As Collection(Of FolderPermission)
        Get
            ' This stub throws a plain Exception, where EWS throws ServiceObjectPropertyException
            ' for a property that was not loaded.
            If mPermissions Is Nothing Then Throw New Exception("The property Permissions has not been loaded; request it in the PropertySet.")
            Return mPermissions
        End Get
    End Property

    ' Every item of the folder with all its properties, for filtering and sorting.
    Friend Function AllItems() As List(Of Appointment)
        Service.Check()
        Dim doc = OpenMailbox(Id.Address)
        Dim all As New List(Of Appointment)
        For Each el In FolderOf(doc, Id.Name).Elements("Appointment")
            Dim a As New Appointment(Service)
            a.SetId(Convert.ToBase64String(IdBytes(Id.Address, CStr(el.Attribute("Id")))))
            a.Fill(el, PropertySet.Everything())
            all.Add(a)
        Next
        Return all
    End Function

    Friend Shared Function Results(Of T As Item)(items As IEnumerable(Of T), max As Integer, ps As PropertySet) As FindItemsResults(Of T)
        Dim r As New FindItemsResults(Of T)
        For Each i In items.Take(max)
            ' Found items keep Body and the other first-class properties here, whereas EWS
            ' FindItems returns no body for the first-class set and refuses a property set that
            ' names it, so the items must be loaded before their body is read.
            i.Restrict(If(ps, PropertySet.FirstClassSet()))
            r.Items.Add(i)
        Next
        Return r
    End Function

    Public Function FindItems(searchFilter As SearchFilter, view As ItemView) As FindItemsResults(Of Item)
        Dim found As IEnumerable(Of Item) = AllItems().Where(Function(a) searchFilter Is Nothing OrElse searchFilter.Matches(a.Props))
        Dim sorted As IOrderedEnumerable(Of Item) = Nothing
        For Each k In view.OrderBy.Keys
            Dim key = k
            Dim sel As Func(Of Item, Object) = Function(a) If(a.Props.ContainsKey(key), a.Props(key), Nothing)
            sorted = If(sorted Is Nothing, found.OrderBy(sel, Comparer(Of Object).Default), sorted.ThenBy(sel, Comparer(Of Object).Default))
        Next
        Return Results(If(sorted, found), view.PageSize, view.PropertySet)
    End Function
End Class

Public Class CalendarFolder
    Inherits Folder

    Friend Sub New()
    End Sub

    Public Shared Shadows Function Bind(service As ExchangeService, id As FolderId, propertySet As PropertySet) As CalendarFolder
        Return DirectCast(Folder.Bind(service, id, propertySet), CalendarFolder)
    End Function

    ' The appointments that overlap the view's window, by start, at most MaxItems of them.
    Public Function FindAppointments(view As CalendarView) As FindItemsResults(Of Appointment)
        Dim found = AllItems().Where(Function(a) a.Start < view.EndDate AndAlso a.End > view.StartDate).OrderBy(Function(a) a.Start)
        Return Results(found, view.MaxItems, view.PropertySet)
    End Function
End Class

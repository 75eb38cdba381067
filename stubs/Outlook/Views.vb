' Stand-in for Outlook and Redemption (not the real programs): the bases that Outlook's objects and Redemption's
' objects share, since both are views of the same stored data (Item.vb, Profile.vb): the view of one stored
' object, the 1-based collections, the item (MailItem and RDOMail), its recipients and its attachments.
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices

Namespace OutlookStandIn

    ''' <summary>An object of either program that shows one stored object (item, recipient, attachment, folder, store, account...).</summary>
    Public MustInherit Class DataView(Of TData)
        ''' <summary>Stand-in: the stored object.</summary>
        Public ReadOnly Property Data As TData

        Protected Sub New(data As TData)
            Me.Data = data
        End Sub
    End Class

    ''' <summary>The collections of both programs: Count, Item (1-based, or by name where the collection has names) and
    ''' For Each, each over a snapshot of the source taken under the profile's lock.</summary>
    Public MustInherit Class ViewList(Of T)
        Implements IEnumerable
        Private ReadOnly P As Profile
        Private ReadOnly Source As Func(Of IEnumerable(Of T))
        Private ReadOnly NameOfItem As Func(Of T, String)
        Private ReadOnly Missing As String

        ''' <param name="p">The profile whose lock guards the source (Nothing: none).</param>
        ''' <param name="name">An element's name, for Item(String) (Nothing: the collection has no names).</param>
        ''' <param name="missing">What Item(String) says it did not find ("folder") when it fails; Nothing: it gives Nothing.</param>
        Protected Sub New(p As Profile, source As Func(Of IEnumerable(Of T)), Optional name As Func(Of T, String) = Nothing, Optional missing As String = Nothing)
            Me.P = p
            Me.Source = source
            NameOfItem = name
            Me.Missing = missing
        End Sub

        Protected Function Snapshot() As List(Of T)
            If P Is Nothing Then Return Source().ToList()
            SyncLock P.Sync
                Return Source().ToList()
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Snapshot().Count
            End Get
        End Property

        Default Public Overridable ReadOnly Property Item(Index As Object) As T
            Get
                If NameOfItem Is Nothing OrElse Not TypeOf Index Is String Then Return At(Index)
                Dim hit = Snapshot().FirstOrDefault(Function(x) String.Equals(NameOfItem(x), CStr(Index), StringComparison.OrdinalIgnoreCase))
                If hit Is Nothing AndAlso Missing IsNot Nothing Then Throw Profile.NotFound(Missing & " " & CStr(Index))
                Return hit
            End Get
        End Property

        ''' <summary>The element at a 1-based index; out of range fails with Outlook's or Redemption's wording.</summary>
        Protected Function At(index As Object) As T
            Dim l = Snapshot()
            Dim i = CInt(index)
            If i < 1 OrElse i > l.Count Then
                Throw New COMException(If(Me.GetType().Namespace = "Redemption", "Index out of bounds: " & i, "Array index out of bounds."), &H80020008)
            End If
            Return l(i - 1)
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Snapshot().GetEnumerator()
        End Function
    End Class

    ''' <summary>What Outlook's MailItem and Redemption's RDOMail show alike of the stored item.</summary>
    Public MustInherit Class ItemView
        Inherits DataView(Of ItemData)

        Protected Sub New(data As ItemData)
            MyBase.New(data)
        End Sub

        Protected ReadOnly Property P As Profile
            Get
                Return Data.Profile
            End Get
        End Property

        Public Property MessageClass As String
            Get
                Return Data.MessageClass
            End Get
            Set(value As String)
                Data.MessageClass = value
            End Set
        End Property

        ''' <summary>Nothing until the item is saved.</summary>
        Public ReadOnly Property EntryID As String
            Get
                Return Data.EntryID
            End Get
        End Property

        Public Property Subject As String
            Get
                Return Data.Subject
            End Get
            Set(value As String)
                Data.Subject = value
            End Set
        End Property

        Public Property Body As String
            Get
                Return Data.Body
            End Get
            Set(value As String)
                Data.Body = value
            End Set
        End Property

        Public Property HTMLBody As String
            Get
                Return Data.HTMLBody
            End Get
            Set(value As String)
                Data.HTMLBody = value
            End Set
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return CStr(If(Data.GetProp(PR_SENDER_EMAIL_ADDRESS), ""))
            End Get
        End Property

        Public Property Categories As String
            Get
                Return Data.Categories
            End Get
            Set(value As String)
                Data.Categories = If(value, "")
                Data.Saved = False
            End Set
        End Property

        Public Property UnRead As Boolean
            Get
                Return Data.UnRead
            End Get
            Set(value As Boolean)
                Data.UnRead = value
            End Set
        End Property

        Public ReadOnly Property Sent As Boolean
            Get
                Return Data.Sent
            End Get
        End Property

        Public Sub Save()
            Data.Save()
        End Sub

        ''' <summary>Send's check: there are recipients and each resolves (each program words the failure its own way).</summary>
        Protected Sub RequireRecipients(hresult As Integer, none As String, unresolved As Func(Of RecipientData, String))
            SyncLock P.Sync
                If Data.Recipients.Count = 0 Then Throw New COMException(none, hresult)
                For Each r In Data.Recipients
                    If Not r.Resolve(P) Then Throw New COMException(unresolved(r), hresult)
                Next
            End SyncLock
        End Sub

        ''' <summary>Moves the item into a folder, where it gets a new entry id.</summary>
        Protected Sub MoveInto(target As FolderData)
            Data.MoveTo(target)
            P.Say("moved to " & target.Path & ": """ & Data.Subject & """")
        End Sub
    End Class

    ''' <summary>The recipients (or reply recipients) of an item in either program.</summary>
    Public MustInherit Class RecipientList(Of T)
        Inherits ViewList(Of T)
        Protected ReadOnly Mail As ItemData
        Protected ReadOnly List As List(Of RecipientData)
        Private ReadOnly View As Func(Of RecipientData, T)

        Protected Sub New(mail As ItemData, list As List(Of RecipientData), view As Func(Of RecipientData, T),
                          Optional name As Func(Of T, String) = Nothing, Optional missing As String = Nothing)
            MyBase.New(mail.Profile, Function() list.Select(view), name, missing)
            Me.Mail = mail
            Me.List = list
            Me.View = view
        End Sub

        ''' <summary>Adds a To recipient, resolved at once where the profile knows it or it is an address.</summary>
        Public Function Add(Name As String) As T
            Dim r = RecipientData.Make(Mail.Profile, Name, 1)
            Mail.Edit(Sub() List.Add(r))
            Return View(r)
        End Function

        Public Sub Remove(Index As Integer)
            Mail.Edit(Sub() List.RemoveAt(Index - 1))
        End Sub

        ''' <summary>Resolves every recipient; True when all of them resolved.</summary>
        Protected Function ResolveEach() As Boolean
            SyncLock Mail.Profile.Sync
                Dim ok = True
                For Each r In List
                    ok = r.Resolve(Mail.Profile) AndAlso ok
                Next
                Return ok
            End SyncLock
        End Function
    End Class

    ''' <summary>A recipient in either program.</summary>
    Public MustInherit Class RecipientView
        Inherits DataView(Of RecipientData)
        Private ReadOnly Mail As ItemData
        Private ReadOnly List As List(Of RecipientData)

        ''' <param name="list">The item's list the recipient is in (Nothing for a user of the profile: Delete does nothing).</param>
        Protected Sub New(mail As ItemData, list As List(Of RecipientData), data As RecipientData)
            MyBase.New(data)
            Me.Mail = mail
            Me.List = list
        End Sub

        Public ReadOnly Property Address As String
            Get
                Return Data.Address
            End Get
        End Property

        ''' <summary>1 To, 2 CC, 3 BCC.</summary>
        Public Property Type As Integer
            Get
                Return Data.Type
            End Get
            Set(value As Integer)
                Data.Type = value
            End Set
        End Property

        Public ReadOnly Property Resolved As Boolean
            Get
                Return Data.Resolved
            End Get
        End Property

        Public Sub Delete()
            If List IsNot Nothing Then Mail.Edit(Sub() List.Remove(Data))
        End Sub
    End Class

    ''' <summary>The attachments of an item in either program.</summary>
    Public MustInherit Class AttachmentList(Of T)
        Inherits ViewList(Of T)
        Private ReadOnly Mail As ItemData
        Private ReadOnly View As Func(Of AttachmentData, T)

        Protected Sub New(mail As ItemData, view As Func(Of AttachmentData, T))
            MyBase.New(mail.Profile, Function() mail.Attachments.Select(view))
            Me.Mail = mail
            Me.View = view
        End Sub

        ''' <summary>Attaches a file (path), bytes (a Byte array) or another item (as .msg).</summary>
        Protected Function Attach(source As Object, displayName As Object) As T
            Dim a = AttachmentData.Make(source)
            If displayName IsNot Nothing Then a.DisplayName = CStr(displayName)
            Mail.Edit(Sub() Mail.Attachments.Add(a))
            Return View(a)
        End Function
    End Class

    ''' <summary>An attachment in either program.</summary>
    Public MustInherit Class AttachmentView
        Inherits DataView(Of AttachmentData)

        Protected Sub New(data As AttachmentData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return Data.Data.Length
            End Get
        End Property
    End Class
End Namespace

' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook), not the real interop: only the
' types, members and enum values the add-in uses (enum numbers are Outlook's), over the in-memory profile
' of OutlookStandIn. Application, NameSpace, Explorer, Inspectors, folders, stores and accounts are here;
' MailItem and its parts are in OutlookItem.vb, the bases shared with Redemption's objects (the collections'
' ViewList among them) in Views.vb. Members marked "stand-in" are for the host and tests.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports OutlookStandIn

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlObjectClass
        olFolder = 2
        olAppointment = 26
        olContact = 40
        olMail = 43
        olNote = 44
        olPost = 45
        olReport = 46
        olTask = 48
    End Enum

    Public Enum OlItemType
        olMailItem = 0
        olAppointmentItem = 1
        olContactItem = 2
    End Enum

    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderDrafts = 16
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlUserPropertyType
        olText = 1
        olNumber = 3
        olDateTime = 5
        olYesNo = 6
        olInteger = 20
    End Enum

    Public Enum OlSensitivity
        olNormal = 0
        olPersonal = 1
        olPrivate = 2
        olConfidential = 3
    End Enum

    Public Enum OlSaveAsType
        olMSGUnicode = 9
    End Enum

    Public Enum OlAttachmentType
        olByValue = 1
        olByReference = 4
        olEmbeddeditem = 5
    End Enum

    Public Enum OlMailRecipientType
        olOriginator = 0
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    Public Enum OlAccountType
        olExchange = 0
        olImap = 1
        olPop3 = 2
        olEas = 4
        olOtherAccount = 5
    End Enum

    Public Class Application
        Public Event ItemSend(Item As Object, ByRef Cancel As Boolean)
        Public Event Quit()

        ''' <summary>Stand-in: the profile this Outlook shows.</summary>
        Public ReadOnly Property Profile As Profile
        ''' <summary>Stand-in: called after the NewInspector handlers when an inspector is shown (the host loads its ribbon).</summary>
        Public Property InspectorShown As Action(Of Inspector)
        Private ReadOnly SessionObject As [NameSpace]
        Private ReadOnly ExplorerObject As Explorer
        Private ReadOnly InspectorsObject As Inspectors
        ''' <summary>The window the user works in: the explorer or an open inspector.</summary>
        Friend Focus As Object

        Public Sub New(Optional profile As Profile = Nothing)
            Me.Profile = If(profile, New Profile())
            Me.Profile.Application = Me
            OutlookStandIn.Profile.Current = Me.Profile
            SessionObject = New [NameSpace](Me)
            InspectorsObject = New Inspectors(Me)
            ExplorerObject = New Explorer(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Name As String = "Outlook"
        ''' <summary>
        ''' Fixed in this stub, whereas Outlook reports the build that is installed.
        ''' </summary>
        Public ReadOnly Property Version As String = "16.0.0.0"

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return SessionObject
            End Get
        End Property

        ''' <summary>
        ''' Type is ignored here, and any string returns the one session. Outlook supports only
        ''' "MAPI" as a namespace type.
        ''' </summary>
        Public Function GetNamespace(Type As String) As [NameSpace]
            Return SessionObject
        End Function

        ''' <summary>
        ''' Always returns the single explorer made with the Application. Outlook gives Nothing when
        ''' no explorer window is open.
        ''' </summary>
        Public Function ActiveExplorer() As Explorer
            Return ExplorerObject
        End Function

        Public ReadOnly Property Inspectors As Inspectors
            Get
                Return InspectorsObject
            End Get
        End Property

        ''' <summary>The inspector shown or activated last, or Nothing.</summary>
        Public Function ActiveInspector() As Inspector
            Return InspectorsObject.Last()
        End Function

        ''' <summary>The window activated last (an inspector still open, else the explorer).</summary>
        Public Function ActiveWindow() As Object
            Dim i = TryCast(Focus, Inspector)
            If i IsNot Nothing AndAlso i.IsOpen Then Return i
            If Focus Is ExplorerObject Then Return ExplorerObject
            Return If(CObj(ActiveInspector()), ExplorerObject)
        End Function

        ''' <summary>A new unsaved item; Save puts it into the default store's Drafts.</summary>
        Public Function CreateItem(ItemType As OlItemType) As Object
            Dim it As New ItemData(Profile)
            If ItemType = OlItemType.olAppointmentItem Then it.MessageClass = "IPM.Appointment"
            If ItemType = OlItemType.olContactItem Then it.MessageClass = "IPM.Contact"
            it.Saved = False
            If Profile.DefaultStore IsNot Nothing Then it.HomeFolder = Profile.DefaultStore.GetDefaultFolder(16)
            Return it.View
        End Function

        ''' <summary>A new unsaved item with the content of a file written by MailItem.SaveAs.</summary>
        Public Function CreateItemFromTemplate(TemplatePath As String, Optional InFolder As Object = Nothing) As Object
            Dim it = ItemData.ReadMsg(Profile, TemplatePath)
            it.MsgFile = Nothing
            it.Saved = False
            it.Flags = ItemData.MSGFLAG_UNSENT Or ItemData.MSGFLAG_READ
            Dim f = TryCast(InFolder, MAPIFolder)
            it.HomeFolder = If(f IsNot Nothing, f.Data, Profile.DefaultStore.GetDefaultFolder(16))
            Return it.View
        End Function

        ''' <summary>Stand-in: raises ItemSend as Outlook does before sending; returns Cancel.</summary>
        Public Function RaiseItemSend(item As Object) As Boolean
            Dim cancel = False
            RaiseEvent ItemSend(item, cancel)
            Return cancel
        End Function

        ''' <summary>Stand-in: raises Quit, as Outlook does when it closes.</summary>
        Public Sub RaiseQuit()
            RaiseEvent Quit()
        End Sub
    End Class

    Public Class [NameSpace]
        Private ReadOnly App As Application

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        Private ReadOnly Property P As Profile
            Get
                Return App.Profile
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Type As String = "MAPI"

        ''' <summary>The MAPI session (the profile) that Redemption's RDOSession.MAPIOBJECT binds to.</summary>
        Public ReadOnly Property MAPIOBJECT As Object
            Get
                Return P
            End Get
        End Property

        ''' <summary>The user of the default account; fails offline or without an account.</summary>
        Public ReadOnly Property CurrentUser As Recipient
            Get
                Dim a = P.DefaultAccount
                If P.Offline OrElse a Is Nothing Then Throw New COMException("The operation failed because of a registry or installation problem (offline).", &H80040111)
                Return New Recipient(Nothing, Nothing, New RecipientData With {.Name = a.User.Name, .Entry = a.User})
            End Get
        End Property

        Public ReadOnly Property Accounts As Accounts
            Get
                Return New Accounts(P)
            End Get
        End Property

        Public ReadOnly Property Stores As Stores
            Get
                Return New Stores(P)
            End Get
        End Property

        Public ReadOnly Property DefaultStore As Store
            Get
                Return If(P.DefaultStore Is Nothing, Nothing, New Store(P.DefaultStore))
            End Get
        End Property

        ''' <summary>
        ''' EntryIDStore is ignored in this stub, and the item is looked up across the whole
        ''' profile. Outlook uses the store ID to open the item from that store.
        ''' </summary>
        Public Function GetItemFromID(EntryIDItem As String, Optional EntryIDStore As Object = Nothing) As Object
            Return Profile.Found(P.FindItem(EntryIDItem), "item " & EntryIDItem).View
        End Function

        ''' <summary>
        ''' EntryIDStore is ignored here as well. Outlook uses it to pick the store the folder is
        ''' opened from.
        ''' </summary>
        Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing) As MAPIFolder
            Return New Folder(Profile.Found(P.FindFolderById(EntryIDFolder), "folder " & EntryIDFolder))
        End Function

        Public Function GetStoreFromID(ID As String) As Store
            Return New Store(Profile.Found(P.FindStore(ID), "store " & ID))
        End Function

        Public Function GetAddressEntryFromID(ID As String) As AddressEntry
            Return New AddressEntry(Profile.Found(P.FindAddress(ID), "address entry " & ID))
        End Function

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return New Folder(P.DefaultStore.GetDefaultFolder(FolderType))
        End Function

        ''' <summary>Sends what waits in the Outboxes (unless Profile.HoldOutbox).</summary>
        Public Sub SendAndReceive(showProgressDialog As Boolean)
            ' showProgressDialog is ignored in this stub, and no progress is shown. Outlook
            ' displays its progress dialog when it is True.
            P.SendAndReceive()
        End Sub
    End Class

    Public Class Explorer
        Public Event SelectionChange()
        Private ReadOnly App As Application
        Private Shown As New List(Of Object)
        Private FolderObject As MAPIFolder
        Private InlineObject As Object

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property Selection As Selection
            Get
                SyncLock App.Profile.Sync
                    Return New Selection(App.Profile, New List(Of Object)(Shown))
                End SyncLock
            End Get
        End Property

        ''' <summary>The folder shown; the default store's Inbox at first. Setting it empties the selection.</summary>
        Public Property CurrentFolder As MAPIFolder
            Get
                If FolderObject Is Nothing AndAlso App.Profile.DefaultStore IsNot Nothing Then FolderObject = New Folder(App.Profile.DefaultStore.Inbox)
                Return FolderObject
            End Get
            Set(value As MAPIFolder)
                SelectItems(value, New Object() {})
            End Set
        End Property

        ''' <summary>The reply being written in the reading pane, or Nothing.</summary>
        Public ReadOnly Property ActiveInlineResponse As Object
            Get
                Return InlineObject
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return If(CurrentFolder Is Nothing, "Outlook", CurrentFolder.Name & " - Outlook")
            End Get
        End Property

        Public Sub Activate()
            App.Focus = Me
        End Sub

        Public Sub Display()
            App.Focus = Me
        End Sub

        ''' <summary>Stand-in: shows a folder with these items selected and raises SelectionChange, as a user's click does.</summary>
        Public Sub SelectItems(folder As MAPIFolder, items As IEnumerable(Of Object))
            SyncLock App.Profile.Sync
                FolderObject = folder
                Shown = items.ToList()
            End SyncLock
            App.Focus = Me
            RaiseEvent SelectionChange()
        End Sub

        ''' <summary>Stand-in: starts (or with Nothing ends) an inline response in the reading pane.</summary>
        Public Sub ShowInlineResponse(item As Object)
            InlineObject = item
            If item IsNot Nothing Then
                App.Focus = Me
                App.Profile.Say("inline response: """ & CType(item, MailItem).Subject & """")
            End If
        End Sub
    End Class

    Public Class Selection
        Inherits ViewList(Of Object)

        Friend Sub New(p As Profile, items As List(Of Object))
            MyBase.New(p, Function() items)
        End Sub
    End Class

    Public Class Inspector
        Private ReadOnly App As Application
        Private ReadOnly ItemObject As MailItem

        Friend Sub New(app As Application, item As MailItem)
            Me.App = app
            ItemObject = item
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return App
            End Get
        End Property

        Public ReadOnly Property CurrentItem As Object
            Get
                Return ItemObject
            End Get
        End Property

        Public ReadOnly Property Caption As String
            Get
                Return ItemObject.Subject
            End Get
        End Property

        ''' <summary>Stand-in: True for a mail being written (not sent yet): the compose ribbon; False: the read ribbon.</summary>
        Public ReadOnly Property IsCompose As Boolean
            Get
                Return Not ItemObject.Data.Sent
            End Get
        End Property

        ''' <summary>Stand-in: shown and not closed.</summary>
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return App.Inspectors.Contains(Me)
            End Get
        End Property

        ''' <summary>Shows the window: the first time it joins Inspectors and NewInspector is raised.</summary>
        Public Sub Display(Optional Modal As Object = Nothing)
            ' Modal is ignored, so the window never blocks the caller. In Outlook, True makes the
            ' inspector modal.
            If App.Inspectors.Open(Me) Then
                App.Profile.Say("inspector opened (" & If(IsCompose, "compose", "read") & "): """ & ItemObject.Subject & """")
            End If
        End Sub

        Public Sub Activate()
            App.Inspectors.Open(Me)
        End Sub

        ''' <summary>Closes the window: olSave and olPromptForSave save, olDiscard drops unsaved changes.</summary>
        Public Sub Close(SaveMode As OlInspectorClose)
            ' olPromptForSave saves here without asking. Outlook asks the user whether to save the
            ' changes.
            If SaveMode = OlInspectorClose.olDiscard Then ItemObject.Data.Revert() Else ItemObject.Save()
            If App.Inspectors.Close(Me) Then App.Profile.Say("inspector closed: """ & ItemObject.Subject & """")
        End Sub
    End Class

    Public Class Inspectors
        Inherits ViewList(Of Inspector)
        Public Event NewInspector(Inspector As Inspector)
        Private ReadOnly App As Application
        Private ReadOnly Shown As List(Of Inspector)

        Friend Sub New(app As Application)
            Me.New(app, New List(Of Inspector))
        End Sub

        Private Sub New(app As Application, shown As List(Of Inspector))
            MyBase.New(app.Profile, Function() shown)
            Me.App = app
            Me.Shown = shown
        End Sub

        Public Function Add(Item As Object) As Inspector
            Return CType(Item, MailItem).GetInspector
        End Function

        Friend Function Contains(i As Inspector) As Boolean
            Return Snapshot().Contains(i)
        End Function

        Friend Function Last() As Inspector
            Return Snapshot().LastOrDefault()
        End Function

        ''' <summary>Shows or activates; True (and NewInspector raised) when it was not shown yet.</summary>
        Friend Function Open(i As Inspector) As Boolean
            Dim isNew As Boolean
            SyncLock App.Profile.Sync
                isNew = Not Shown.Contains(i)
                Shown.Remove(i)
                Shown.Add(i)
                App.Focus = i
            End SyncLock
            If isNew Then
                RaiseEvent NewInspector(i)
                Dim hook = App.InspectorShown
                If hook IsNot Nothing Then hook(i)
            End If
            Return isNew
        End Function

        Friend Function Close(i As Inspector) As Boolean
            SyncLock App.Profile.Sync
                Return Shown.Remove(i)
            End SyncLock
        End Function
    End Class

    ''' <summary>A folder (Outlook's MAPIFolder; every folder object is also a Folder).</summary>
    Public Class MAPIFolder
        Inherits DataView(Of FolderData)

        Friend Sub New(data As FolderData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property [Class] As OlObjectClass = OlObjectClass.olFolder

        Public Property Name As String
            Get
                Return Data.Name
            End Get
            Set(value As String)
                Data.Name = value
            End Set
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return Data.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return Data.Store.EntryID
            End Get
        End Property

        Public ReadOnly Property Store As Store
            Get
                Return New Store(Data.Store)
            End Get
        End Property

        Public ReadOnly Property DefaultItemType As OlItemType
            Get
                Return CType(Data.DefaultItemType, OlItemType)
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return If(Data.Parent Is Nothing, Nothing, New Folder(Data.Parent))
            End Get
        End Property

        Public ReadOnly Property Items As Items
            Get
                Return New Items(Data)
            End Get
        End Property

        Public ReadOnly Property Folders As Folders
            Get
                Return New Folders(Data)
            End Get
        End Property
    End Class

    Public Class Folder
        Inherits MAPIFolder

        Public Sub New(data As FolderData)
            MyBase.New(data)
        End Sub
    End Class

    Public Class Folders
        Inherits ViewList(Of MAPIFolder)
        Private ReadOnly Data As FolderData

        ''' <summary>Item by number or by name (a missing name fails, as in Outlook).</summary>
        Friend Sub New(data As FolderData)
            MyBase.New(data.Store.Profile, Function() data.Folders.Select(Function(f) CType(New Folder(f), MAPIFolder)), Function(f) f.Name, "folder")
            Me.Data = data
        End Sub

        ''' <summary>
        ''' Type is ignored, and the new folder gets whatever item type FolderData.AddFolder gives
        ''' it. In Outlook, Type sets the kind of items the new folder holds.
        ''' </summary>
        Public Function Add(Name As String, Optional Type As Object = Nothing) As MAPIFolder
            Return New Folder(Data.AddFolder(Name))
        End Function
    End Class

    Public Class Items
        Inherits ViewList(Of Object)

        Friend Sub New(data As FolderData)
            MyBase.New(data.Store.Profile, Function() data.Items.Select(Function(i) CObj(i.View)))
        End Sub
    End Class

    Public Class Store
        Inherits DataView(Of StoreData)

        Friend Sub New(data As StoreData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return Data.EntryID
            End Get
        End Property

        ''' <summary>Reads and writes the store's properties (PR 0x6632000B: cached Exchange mode, set for Exchange stores).</summary>
        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Dim d = Data
                Return New PropertyAccessor(d.Profile, Function(t) Bag(d.Props, t), Sub(t, v) SetBag(d.Props, t, v))
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As OlDefaultFolders) As MAPIFolder
            Return New Folder(Data.GetDefaultFolder(FolderType))
        End Function
    End Class

    Public Class Stores
        Inherits ViewList(Of Store)
        Private ReadOnly P As Profile

        Friend Sub New(p As Profile)
            MyBase.New(p, Function() p.Stores.Select(Function(s) New Store(s)))
            Me.P = p
        End Sub

        ''' <summary>By number, or by its account's name or address or the store's name or entry id.</summary>
        Default Public Overrides ReadOnly Property Item(Index As Object) As Store
            Get
                If TypeOf Index Is String Then Return New Store(Profile.Found(P.FindStore(CStr(Index)), "store " & CStr(Index)))
                Return At(Index)
            End Get
        End Property
    End Class

    Public Class Account
        Inherits DataView(Of AccountData)

        Friend Sub New(data As AccountData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property DisplayName As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property UserName As String
            Get
                Return Data.UserName
            End Get
        End Property

        Public ReadOnly Property SmtpAddress As String
            Get
                Return Data.SmtpAddress
            End Get
        End Property

        Public ReadOnly Property AccountType As OlAccountType
            Get
                Select Case Data.Kind
                    Case AccountKind.POP3 : Return OlAccountType.olPop3
                    Case AccountKind.IMAP : Return OlAccountType.olImap
                    Case AccountKind.ActiveSync : Return OlAccountType.olEas
                    Case AccountKind.PST : Return OlAccountType.olOtherAccount
                    Case Else : Return OlAccountType.olExchange
                End Select
            End Get
        End Property

        Public ReadOnly Property DeliveryStore As Store
            Get
                Return New Store(Data.Store)
            End Get
        End Property

        Public ReadOnly Property CurrentUser As Recipient
            Get
                Return New Recipient(Nothing, Nothing, New RecipientData With {.Name = Data.User.Name, .Entry = Data.User})
            End Get
        End Property
    End Class

    Public Class Accounts
        Inherits ViewList(Of Account)

        ''' <summary>Item by number or by name (a missing name fails).</summary>
        Friend Sub New(p As Profile)
            MyBase.New(p, Function() p.Accounts.Select(Function(a) New Account(a)), Function(a) a.DisplayName, "account")
        End Sub
    End Class
End Namespace

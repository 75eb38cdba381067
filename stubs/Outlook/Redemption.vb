' Stand-in for Redemption (not the real library): RDOSession, stores, folders, items, accounts and address
' entries over the same in-memory profile that the Outlook stand-in shows, with only the members and enum
' values the add-in uses (rdoAccountType and TxStoreKind numbers after the first seven are the stand-in's own).
' RDOMail and the Safe* objects are in RedemptionItem.vb, the bases shared with Outlook's objects in Views.vb.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports OutlookStandIn
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    Public Enum rdoItemType
        olMailItem = 0
    End Enum

    Public Enum rdoDefaultFolders
        olFolderDeletedItems = 3
        olFolderOutbox = 4
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderCalendar = 9
        olFolderContacts = 10
        olFolderDrafts = 16
    End Enum

    Public Enum rdoAccountType
        atPOP3 = 0
        atIMAP = 1
        atHTTP = 2
        atExchange = 3
        atMAPI = 4
        atLDAP = 5
        atOther = 6
        atPST = 7
        atEAS = 8
    End Enum

    Public Enum rdoAccountCategory
        acStore = 1
        acMail = 2
        acAddressBook = 4
    End Enum

    Public Enum TxStoreKind
        skUnknown = 0
        skPstAnsi = 1
        skPstUnicode = 2
        skPrimaryExchangeMailbox = 3
        skDelegateExchangeMailbox = 4
        skPublicFolders = 5
        skBCM = 6
        skIMAP4 = 7
        skEAS = 8
    End Enum

    Public Enum rdoEncryptionKind
        ecUnknown = 0
        ecClearSigned = 1
        ecOpaqueSignedOrEncrypted = 2
    End Enum

    ''' <summary>A Redemption session: bound to Outlook's through MAPIOBJECT (unbound, it uses Profile.Current).</summary>
    Public Class RDOSession
        Private Bound As Profile

        ''' <summary>Set it to NameSpace.MAPIOBJECT to share Outlook's session; Nothing logs off.</summary>
        Public Property MAPIOBJECT As Object
            Get
                Return Bound
            End Get
            Set(value As Object)
                Bound = TryCast(value, Profile)
            End Set
        End Property

        Public ReadOnly Property LoggedOn As Boolean
            Get
                Return Bound IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Logon ignores every argument and binds to Profile.Current, whereas Redemption logs on to
        ''' the profile named by ProfileName and can show the profile dialog or open a new session
        ''' as asked.
        ''' </summary>
        Public Sub Logon(Optional ProfileName As Object = Nothing, Optional Password As Object = Nothing, Optional ShowDialog As Object = Nothing,
                         Optional NewSession As Object = Nothing, Optional ParentWindowHandle As Object = Nothing, Optional NoMail As Object = Nothing)
            Bound = Profile.Current
        End Sub

        Public Sub Logoff()
            Bound = Nothing
        End Sub

        Friend ReadOnly Property P As Profile
            Get
                Dim result = If(Bound, Profile.Current)
                If result Is Nothing Then Throw New COMException("MAPI session is not initialized.", &H80040111)
                Return result
            End Get
        End Property

        Public ReadOnly Property Stores As RDOStores
            Get
                Return New RDOStores(P)
            End Get
        End Property

        Public ReadOnly Property Accounts As RDOAccounts
            Get
                Return New RDOAccounts(P)
            End Get
        End Property

        ''' <summary>The user of the default account.</summary>
        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                Dim a = P.DefaultAccount
                Return If(a Is Nothing, Nothing, New RDOAddressEntry(a.User))
            End Get
        End Property

        ''' <summary>
        ''' EntryIDStore and Flags are ignored here and in the GetFolderFromID, GetStoreFromID and
        ''' GetAddressEntryFromID below, so the object is looked up by its own entry id alone, where
        ''' Redemption opens it in the store given.
        ''' </summary>
        Public Function GetMessageFromID(EntryIDMessage As String, Optional EntryIDStore As Object = Nothing, Optional Flags As Object = Nothing) As RDOMail
            Return New RDOMail(Profile.Found(P.FindItem(EntryIDMessage), "message " & EntryIDMessage))
        End Function

        Public Function GetFolderFromID(EntryIDFolder As String, Optional EntryIDStore As Object = Nothing, Optional Flags As Object = Nothing) As RDOFolder
            Return New RDOFolder(Profile.Found(P.FindFolderById(EntryIDFolder), "folder " & EntryIDFolder))
        End Function

        Public Function GetStoreFromID(EntryIDStore As String, Optional Flags As Object = Nothing) As RDOStore
            Return RDOStore.Make(Profile.Found(P.FindStore(EntryIDStore), "store " & EntryIDStore))
        End Function

        Public Function GetAddressEntryFromID(EntryID As String, Optional Flags As Object = Nothing) As RDOAddressEntry
            Return New RDOAddressEntry(Profile.Found(P.FindAddress(EntryID), "address entry " & EntryID))
        End Function

        Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
            Return New RDOFolder(P.DefaultStore.GetDefaultFolder(FolderType))
        End Function

        ''' <summary>The Redemption object for an Outlook MailItem, Folder or Store (the same stored object).</summary>
        Public Function GetRDOObjectFromOutlookObject(OutlookObject As Object, Optional ReturnStoreItem As Boolean = False) As Object
            ' Only MailItem, MAPIFolder and Store are converted, and ReturnStoreItem is ignored;
            ' any other Outlook object throws E_INVALIDARG, whereas Redemption also converts other
            ' item kinds such as contacts and appointments.
            If TypeOf OutlookObject Is Outlook.MailItem Then Return New RDOMail(CType(OutlookObject, Outlook.MailItem).Data)
            If TypeOf OutlookObject Is Outlook.MAPIFolder Then Return New RDOFolder(CType(OutlookObject, Outlook.MAPIFolder).Data)
            If TypeOf OutlookObject Is Outlook.Store Then Return RDOStore.Make(CType(OutlookObject, Outlook.Store).Data)
            Throw New COMException("Unsupported Outlook object " & If(OutlookObject Is Nothing, "Nothing", OutlookObject.GetType().Name), &H80070057)
        End Function

        ''' <summary>Reads a file written by MailItem.SaveAs (or makes a new empty one with CreateNew); S/MIME messages come
        ''' as RDOEncryptedMessage. Saving the message writes the file.</summary>
        Public Function GetMessageFromMsgFile(FileName As String, Optional CreateNew As Boolean = False) As RDOMail
            Dim it As ItemData
            If CreateNew Then
                it = New ItemData(P) With {.MsgFile = FileName}
                it.WriteMsg(FileName)
            Else
                it = ItemData.ReadMsg(P, FileName)
            End If
            If it.MessageClass.StartsWith("IPM.Note.SMIME", StringComparison.OrdinalIgnoreCase) Then Return New RDOEncryptedMessage(it)
            Return New RDOMail(it)
        End Function
    End Class

    Public Class RDOStores
        Inherits ViewList(Of RDOStore)
        Private ReadOnly P As Profile

        Friend Sub New(p As Profile)
            MyBase.New(p, Function() p.Stores.Select(Function(s) RDOStore.Make(s)))
            Me.P = p
        End Sub

        ''' <summary>By number, or by its account's name or address or the store's name or entry id.</summary>
        Default Public Overrides ReadOnly Property Item(Index As Object) As RDOStore
            Get
                If TypeOf Index Is String Then Return RDOStore.Make(Profile.Found(P.FindStore(CStr(Index)), "store " & CStr(Index)))
                Return At(Index)
            End Get
        End Property

        Public ReadOnly Property DefaultStore As RDOStore
            Get
                Dim s = P.DefaultStore
                Return If(s Is Nothing, Nothing, RDOStore.Make(s))
            End Get
        End Property

        ''' <summary>The store itself (the stand-in has no wrapping stores such as cached-mode wrappers).</summary>
        Public Function UnwrapStore(Store As RDOStore) As RDOStore
            Return Store
        End Function
    End Class

    ''' <summary>A store (Exchange mailboxes and archives are RDOExchangeMailboxStore).</summary>
    Public Class RDOStore
        Inherits DataView(Of StoreData)

        Friend Sub New(data As StoreData)
            MyBase.New(data)
        End Sub

        Friend Shared Function Make(s As StoreData) As RDOStore
            Return If(s.IsExchange, New RDOExchangeMailboxStore(s), New RDOStore(s))
        End Function

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return Data.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreKind As TxStoreKind
            Get
                ' Every kind not listed is reported as skPstUnicode, so this stub never gives
                ' skUnknown, skPstAnsi, skPublicFolders or skBCM, which Redemption reports for
                ' such stores.
                Select Case Data.Kind
                    Case AccountKind.ExchangePrimary : Return TxStoreKind.skPrimaryExchangeMailbox
                    Case AccountKind.ExchangeDelegate, AccountKind.ExchangeArchive : Return TxStoreKind.skDelegateExchangeMailbox
                    Case AccountKind.IMAP : Return TxStoreKind.skIMAP4
                    Case AccountKind.ActiveSync : Return TxStoreKind.skEAS
                    Case Else : Return TxStoreKind.skPstUnicode
                End Select
            End Get
        End Property

        ''' <summary>The account that owns the store (an archive's is its mailbox account).</summary>
        Public ReadOnly Property StoreAccount As RDOAccount
            Get
                Return If(Data.Account Is Nothing, Nothing, New RDOAccount(Data.Account))
            End Get
        End Property

        Public Function GetDefaultFolder(FolderType As rdoDefaultFolders) As RDOFolder
            Return New RDOFolder(Data.GetDefaultFolder(FolderType))
        End Function

        Public ReadOnly Property IPMRootFolder As RDOFolder
            Get
                Return New RDOFolder(Data.IpmRoot)
            End Get
        End Property

        ''' <summary>The store's root (above the IPM subtree); typed by interface, as Redemption's.</summary>
        Public ReadOnly Property RootFolder As IRDOFolder
            Get
                Return New RDOFolder(Data.Root)
            End Get
        End Property

        Public Property Fields(PropTag As Object) As Object
            Get
                SyncLock Data.Profile.Sync
                    Return Bag(Data.Props, TagOf(PropTag))
                End SyncLock
            End Get
            Set(value As Object)
                SyncLock Data.Profile.Sync
                    Data.Props(TagOf(PropTag)) = value
                End SyncLock
            End Set
        End Property
    End Class

    Public Class RDOExchangeMailboxStore
        Inherits RDOStore

        Friend Sub New(data As StoreData)
            MyBase.New(data)
        End Sub

        ''' <summary>The mailbox owner (type EX, with its SMTP address).</summary>
        Public ReadOnly Property Owner As RDOAddressEntry
            Get
                Return If(Data.Account Is Nothing, Nothing, New RDOAddressEntry(Data.Account.User))
            End Get
        End Property

        Public ReadOnly Property IsArchive As Boolean
            Get
                Return Data.IsArchive
            End Get
        End Property
    End Class

    Public Interface IRDOFolder
        ReadOnly Property Name As String
        ReadOnly Property EntryID As String
        ReadOnly Property Folders As RDOFolders
        ReadOnly Property Items As RDOItems
    End Interface

    Public Class RDOFolder
        Inherits DataView(Of FolderData)
        Implements IRDOFolder

        Friend Sub New(data As FolderData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property Name As String Implements IRDOFolder.Name
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property EntryID As String Implements IRDOFolder.EntryID
            Get
                Return Data.EntryID
            End Get
        End Property

        Public ReadOnly Property StoreID As String
            Get
                Return Data.Store.EntryID
            End Get
        End Property

        Public ReadOnly Property Store As RDOStore
            Get
                Return RDOStore.Make(Data.Store)
            End Get
        End Property

        Public ReadOnly Property DefaultItemType As Integer
            Get
                Return Data.DefaultItemType
            End Get
        End Property

        Public ReadOnly Property Parent As RDOFolder
            Get
                Return If(Data.Parent Is Nothing, Nothing, New RDOFolder(Data.Parent))
            End Get
        End Property

        ''' <summary>The folder's items; each RDOItems object obtained here hears ItemAdd for this folder.</summary>
        Public ReadOnly Property Items As RDOItems Implements IRDOFolder.Items
            Get
                Dim l As New RDOItems(Data)
                Data.Listen(l)
                Return l
            End Get
        End Property

        Public ReadOnly Property Folders As RDOFolders Implements IRDOFolder.Folders
            Get
                Return New RDOFolders(Data)
            End Get
        End Property
    End Class

    Public Class RDOFolders
        Inherits ViewList(Of RDOFolder)
        Private ReadOnly Data As FolderData

        ''' <summary>Item by number, or by name (Nothing when there is no such folder).</summary>
        Friend Sub New(data As FolderData)
            MyBase.New(data.Store.Profile, Function() data.Folders.Select(Function(f) New RDOFolder(f)), Function(f) f.Name)
            Me.Data = data
        End Sub

        ''' <summary>
        ''' FolderType is ignored and AddFolder gets only the name, whereas Redemption creates a
        ''' folder of the requested kind, such as a calendar or contacts folder.
        ''' </summary>
        Public Function Add(Name As String, Optional FolderType As Object = Nothing) As RDOFolder
            Return New RDOFolder(Data.AddFolder(Name))
        End Function
    End Class

    Public Interface IRDOItems
        Function Add(Optional Type As Object = Nothing) As RDOMail
    End Interface

    Public Class RDOItems
        Inherits ViewList(Of RDOMail)
        Implements IRDOItems
        Public Event ItemAdd(Item As Object)
        Private ReadOnly Data As FolderData

        Friend Sub New(data As FolderData)
            MyBase.New(data.Store.Profile, Function() data.Items.Select(Function(i) New RDOMail(i)))
            Me.Data = data
        End Sub

        ''' <summary>A new message for this folder (it is in the folder once saved or sent).</summary>
        Public Function Add(Optional Type As Object = Nothing) As RDOMail Implements IRDOItems.Add
            ' Type is ignored, so the new item takes nothing from it, whereas Redemption uses it
            ' as the message class or item type of the new item.
            Dim it As New ItemData(Data.Store.Profile) With {.HomeFolder = Data}
            Return New RDOMail(it)
        End Function

        ''' <summary>The first item that matches the restriction (see ItemFilter), or Nothing.</summary>
        Public Function Find(Filter As String) As RDOMail
            Dim f As New ItemFilter(Filter)
            Dim hit = Data.Snapshot().FirstOrDefault(Function(i) f.Matches(i))
            Return If(hit Is Nothing, Nothing, New RDOMail(hit))
        End Function

        Friend Sub RaiseItemAdd(item As Object)
            RaiseEvent ItemAdd(item)
        End Sub
    End Class

    Public Class RDOAccount
        Inherits DataView(Of AccountData)

        Friend Sub New(data As AccountData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                Return Data.SmtpAddress
            End Get
        End Property

        Public ReadOnly Property AccountType As rdoAccountType
            Get
                ' Every kind not listed falls to atExchange, so this stub never reports atHTTP,
                ' atMAPI, atLDAP or atOther, values Redemption can return for such accounts.
                Select Case Data.Kind
                    Case AccountKind.POP3 : Return rdoAccountType.atPOP3
                    Case AccountKind.IMAP : Return rdoAccountType.atIMAP
                    Case AccountKind.PST : Return rdoAccountType.atPST
                    Case AccountKind.ActiveSync : Return rdoAccountType.atEAS
                    Case Else : Return rdoAccountType.atExchange
                End Select
            End Get
        End Property

        Public ReadOnly Property CurrentUser As RDOAddressEntry
            Get
                Return New RDOAddressEntry(Data.User)
            End Get
        End Property
    End Class

    Public Class RDOAccounts
        Inherits ViewList(Of RDOAccount)
        Private ReadOnly P As Profile

        ''' <summary>Item by number, or by name (Nothing when there is no such account).</summary>
        Friend Sub New(p As Profile)
            MyBase.New(p, Function() p.Accounts.Select(Function(a) New RDOAccount(a)), Function(a) a.Name)
            Me.P = p
        End Sub

        ''' <summary>The accounts in their order (the first is the default for mail).</summary>
        Public Function GetOrder(AccountCategory As rdoAccountCategory) As RDOAccountOrderList
            ' AccountCategory is ignored, so the list is every account in the profile's order,
            ' whereas Redemption returns only the accounts of the requested category (store, mail
            ' or address book), each category with its own order.
            Return New RDOAccountOrderList(P, Snapshot())
        End Function
    End Class

    Public Class RDOAccountOrderList
        Inherits ViewList(Of RDOAccount)

        Friend Sub New(p As Profile, list As List(Of RDOAccount))
            MyBase.New(p, Function() list)
        End Sub
    End Class

    Public Interface IRDOAddressEntry
        ReadOnly Property Name As String
        ReadOnly Property Address As String
        ReadOnly Property SMTPAddress As String
        ReadOnly Property EntryID As String
    End Interface

    ''' <summary>An address entry: a user, contact, one-off address or distribution list (Members).</summary>
    Public Class RDOAddressEntry
        Inherits DataView(Of AddressData)
        Implements IRDOAddressEntry

        Friend Sub New(data As AddressData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property Name As String Implements IRDOAddressEntry.Name
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property Address As String Implements IRDOAddressEntry.Address
            Get
                Return Data.Address
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String Implements IRDOAddressEntry.SMTPAddress
            Get
                Return If(Data.SmtpAddress, "")
            End Get
        End Property

        Public ReadOnly Property EntryID As String Implements IRDOAddressEntry.EntryID
            Get
                Return Data.EntryID
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return Data.AddressType
            End Get
        End Property

        ''' <summary>The members of a distribution list; Nothing for anything else.</summary>
        Public ReadOnly Property Members As RDOAddressEntries
            Get
                Return If(Data.IsGroup, New RDOAddressEntries(Data.Members), Nothing)
            End Get
        End Property

        Public ReadOnly Property Fields(PropTag As Object) As Object
            Get
                Return Data.GetProp(TagOf(PropTag))
            End Get
        End Property
    End Class

    Public Class RDOAddressEntries
        Inherits ViewList(Of RDOAddressEntry)

        Friend Sub New(list As List(Of AddressData))
            MyBase.New(Nothing, Function() list.Select(Function(e) New RDOAddressEntry(e)))
        End Sub
    End Class
End Namespace

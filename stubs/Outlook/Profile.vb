' Stand-in for Outlook and Redemption (not the real programs): the in-memory mail profile behind both
' object models of this assembly. Profile, accounts, stores and folders live here; items are in Item.vb.
' Everything is guarded by one profile-wide lock (Profile.Sync); events for the add-in are queued while
' the lock is held and raised after it is released.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace OutlookStandIn

    ''' <summary>What an account and its store are.</summary>
    Public Enum AccountKind
        ExchangePrimary
        ExchangeDelegate
        ExchangeArchive
        POP3
        IMAP
        PST
        ActiveSync
    End Enum

    ''' <summary>One mail profile: accounts with their stores, an address book, and the sending rules.</summary>
    Public Class Profile
        ''' <summary>The profile of the Outlook.Application created last (Redemption.SafeCurrentUser and an unbound RDOSession use it).</summary>
        Public Shared Property Current As Profile

        ''' <summary>The profile-wide lock: hold it to read lists consistently while the add-in's timer runs.</summary>
        Public ReadOnly Sync As New Object
        Public ReadOnly Property Stores As New List(Of StoreData)
        ''' <summary>Mail accounts in their order (Exchange archives are stores, not accounts).</summary>
        Public ReadOnly Property Accounts As New List(Of AccountData)
        ''' <summary>Contacts and distribution lists that names resolve against, beside the accounts' users.</summary>
        Public ReadOnly Property AddressBook As New List(Of AddressData)
        ''' <summary>When True, NameSpace.CurrentUser fails, as Outlook does offline without a full profile.</summary>
        Public Property Offline As Boolean
        ''' <summary>When True, SendAndReceive leaves queued mail in the Outboxes (a send/receive that has not run yet).</summary>
        Public Property HoldOutbox As Boolean
        ''' <summary>Gets one line for each change: items saved, sent, delivered, moved, copied, deleted; inspectors.</summary>
        Public Property Trace As Action(Of String)
        ''' <summary>The Outlook.Application over this profile (raises ItemSend and shows inspectors).</summary>
        Public Property Application As Microsoft.Office.Interop.Outlook.Application

        Private ReadOnly Entries As New Dictionary(Of String, AddressData)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Pending As New List(Of Action)
        <ThreadStatic> Private Shared Depth As Integer
        Private Shared Counter As Integer

        Public Sub New()
            Current = Me
        End Sub

        ''' <summary>A new unique entry id (hex, as MAPI's look).</summary>
        Public Shared Function NewId(kind As Integer) As String
            Dim n = System.Threading.Interlocked.Increment(Counter)
            Return "00000000" & kind.ToString("X2") & Guid.NewGuid().ToString("N").ToUpperInvariant() & n.ToString("X8")
        End Function

        Friend Shared Function NotFound(what As String) As COMException
            Return New COMException("The operation failed. An object could not be found. (" & what & ")", &H8004010F)
        End Function

        ''' <summary>What a lookup found; when it found nothing, fails with NotFound(what).</summary>
        Friend Shared Function Found(Of T As Class)(value As T, what As String) As T
            If value Is Nothing Then Throw NotFound(what)
            Return value
        End Function

#Region "locking and events"
        ''' <summary>Runs a change under the lock; events it queued are raised once the outermost change is done.</summary>
        Friend Function Change(Of T)(work As Func(Of T)) As T
            Dim result As T
            Depth += 1
            Try
                SyncLock Sync
                    result = work()
                End SyncLock
            Finally
                Depth -= 1
            End Try
            If Depth = 0 Then Flush()
            Return result
        End Function

        Friend Sub Change(work As Action)
            Change(Function()
                       work()
                       Return True
                   End Function)
        End Sub

        ''' <summary>Queues an event (raised after the lock is released).</summary>
        Friend Sub Later(raise As Action)
            SyncLock Sync
                Pending.Add(raise)
            End SyncLock
        End Sub

        Private Sub Flush()
            Do
                Dim todo As List(Of Action)
                SyncLock Sync
                    If Pending.Count = 0 Then Return
                    todo = New List(Of Action)(Pending)
                    Pending.Clear()
                End SyncLock
                For Each raise In todo
                    raise()
                Next
            Loop
        End Sub

        Friend Sub Say(line As String)
            Dim t = Trace
            If t IsNot Nothing Then t(line)
        End Sub
#End Region

#Region "accounts, stores, address book"
        ''' <summary>Adds an account and its store with Inbox, Outbox, Sent Items, Drafts, Deleted Items, Calendar and Contacts.
        ''' An Exchange archive is only a store (IsArchive); it is not listed among the accounts.</summary>
        Public Function AddAccount(name As String, address As String, kind As AccountKind, Optional userName As String = Nothing) As AccountData
            Return Change(Function()
                              Dim a As New AccountData With {.Profile = Me, .Name = name, .SmtpAddress = address, .Kind = kind,
                                                             .UserName = If(String.IsNullOrEmpty(userName), name, userName)}
                              Dim exchange = kind = AccountKind.ExchangePrimary OrElse kind = AccountKind.ExchangeDelegate OrElse kind = AccountKind.ExchangeArchive
                              a.User = NewAddress(a.UserName, If(exchange, "/o=StandIn/ou=Exchange Administrative Group/cn=Recipients/cn=" & address.Split("@"c)(0), address),
                                                  If(exchange, "EX", "SMTP"), address)
                              Dim s As New StoreData(Me, name, a)
                              If exchange Then s.Props(&H6632000B) = True ' cached Exchange mode
                              a.Store = s
                              Stores.Add(s)
                              If kind <> AccountKind.ExchangeArchive Then Accounts.Add(a)
                              Say("account " & name & " <" & address & "> (" & kind.ToString() & ") with its store")
                              Return a
                          End Function)
        End Function

        ''' <summary>Adds a contact to the address book.</summary>
        Public Function AddContact(name As String, address As String) As AddressData
            Return Change(Function()
                              Dim e = NewAddress(name, address, "SMTP", address)
                              AddressBook.Add(e)
                              Return e
                          End Function)
        End Function

        ''' <summary>Adds a distribution list (contact group). Without an address it has no SMTP address of its own,
        ''' so its members must be expanded; each member is "name &lt;address&gt;", a bare address or a known name.</summary>
        Public Function AddGroup(name As String, members As IEnumerable(Of String), Optional address As String = "") As AddressData
            Return Change(Function()
                              Dim g = NewAddress(name, address, If(address = "", "MAPIPDL", "SMTP"), address)
                              g.IsGroup = True
                              For Each m In members
                                  Dim e = Resolve(m)
                                  If e Is Nothing Then e = NewAddress(m, m, "SMTP", "")
                                  g.Members.Add(e)
                              Next
                              AddressBook.Add(g)
                              Return g
                          End Function)
        End Function

        Friend Function NewAddress(name As String, address As String, type As String, smtp As String) As AddressData
            Dim e As New AddressData With {.EntryID = NewId(1), .Name = name, .Address = address, .AddressType = type, .SmtpAddress = smtp}
            SyncLock Sync
                Entries(e.EntryID) = e
            End SyncLock
            Return e
        End Function

        Friend Sub Register(e As AddressData)
            SyncLock Sync
                If Not Entries.ContainsKey(e.EntryID) Then Entries(e.EntryID) = e
                For Each m In e.Members
                    Register(m)
                Next
            End SyncLock
        End Sub

        Public Function FindAddress(entryID As String) As AddressData
            SyncLock Sync
                Dim e As AddressData = Nothing
                If entryID IsNot Nothing AndAlso Entries.TryGetValue(entryID, e) Then Return e
                Return Nothing
            End SyncLock
        End Function

        Public ReadOnly Property DefaultAccount As AccountData
            Get
                SyncLock Sync
                    Return Accounts.FirstOrDefault()
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property DefaultStore As StoreData
            Get
                SyncLock Sync
                    If Accounts.Count > 0 Then Return Accounts(0).Store
                    Return Stores.FirstOrDefault()
                End SyncLock
            End Get
        End Property

        ''' <summary>A store by its account's name or address or the store's name or entry id.</summary>
        Public Function FindStore(key As String) As StoreData
            SyncLock Sync
                Return Stores.FirstOrDefault(Function(s) String.Equals(s.Name, key, StringComparison.OrdinalIgnoreCase) OrElse s.EntryID = key OrElse
                                                 (s.Account IsNot Nothing AndAlso String.Equals(s.Account.SmtpAddress, key, StringComparison.OrdinalIgnoreCase)))
            End SyncLock
        End Function

        ''' <summary>A folder as "store/path", path below the store's top folder ("alice@a.example/Sent Items/Sub"); a store alone is its Inbox.</summary>
        Public Function FindFolder(spec As String) As FolderData
            SyncLock Sync
                Dim parts = spec.Replace("\"c, "/"c).Split({"/"c}, StringSplitOptions.RemoveEmptyEntries)
                If parts.Length = 0 Then Return Nothing
                Dim s = FindStore(parts(0))
                If s Is Nothing Then Return Nothing
                If parts.Length = 1 Then Return s.GetDefaultFolder(6)
                Dim f = s.IpmRoot
                For Each name In parts.Skip(1)
                    f = f.Folders.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                    If f Is Nothing Then Return Nothing
                Next
                Return f
            End SyncLock
        End Function

        Public Function FindItem(entryID As String) As ItemData
            SyncLock Sync
                For Each s In Stores
                    Dim it = s.FindItem(entryID)
                    If it IsNot Nothing Then Return it
                Next
                Return Nothing
            End SyncLock
        End Function

        Public Function FindFolderById(entryID As String) As FolderData
            SyncLock Sync
                For Each s In Stores
                    Dim f = s.AllFolders().FirstOrDefault(Function(x) x.EntryID = entryID)
                    If f IsNot Nothing Then Return f
                Next
                Return Nothing
            End SyncLock
        End Function

#End Region

#Region "name resolution"
        Private Shared ReadOnly MailPattern As New Regex("^[^@\s<>;,""]+@[^@\s<>;,""]+\.[^@\s<>;,""]+$")

        Public Shared Function LooksLikeAddress(s As String) As Boolean
            Return s IsNot Nothing AndAlso MailPattern.IsMatch(s.Trim())
        End Function

        ''' <summary>Resolves a typed name: "Name &lt;address&gt;" or a bare address always resolve (to the known entry
        ''' for that address, else a one-off SMTP entry); a plain name resolves only to a known user, contact or group.</summary>
        Public Function Resolve(text As String) As AddressData
            If text Is Nothing Then Return Nothing
            Dim t = text.Trim()
            If t = "" Then Return Nothing
            Dim name As String = Nothing, addr As String = Nothing
            Dim m = Regex.Match(t, "^(.*?)\s*<([^<>]+)>$")
            If m.Success AndAlso LooksLikeAddress(m.Groups(2).Value) Then
                name = m.Groups(1).Value.Trim().Trim(""""c, "'"c)
                addr = m.Groups(2).Value.Trim()
            ElseIf LooksLikeAddress(t) Then
                addr = t
            End If
            SyncLock Sync
                Dim known = KnownEntries()
                If addr IsNot Nothing Then
                    Dim hit = known.FirstOrDefault(Function(e) String.Equals(e.SmtpAddress, addr, StringComparison.OrdinalIgnoreCase))
                    If hit IsNot Nothing Then Return hit
                    Return NewAddress(If(String.IsNullOrEmpty(name), addr, name), addr, "SMTP", addr)
                End If
                Dim byName = known.FirstOrDefault(Function(e) String.Equals(e.Name, t, StringComparison.OrdinalIgnoreCase))
                If byName IsNot Nothing Then Return byName
                Dim acc = Accounts.FirstOrDefault(Function(a) String.Equals(a.Name, t, StringComparison.OrdinalIgnoreCase))
                If acc IsNot Nothing Then Return acc.User
                Return Nothing
            End SyncLock
        End Function

        Private Function KnownEntries() As List(Of AddressData)
            Dim l As New List(Of AddressData)
            For Each s In Stores
                If s.Account IsNot Nothing Then l.Add(s.Account.User)
            Next
            l.AddRange(AddressBook)
            Return l
        End Function
#End Region

#Region "sending"
        ''' <summary>Sends an item now: it is marked sent, moved to its SaveSentMessageFolder or the account's Sent Items, and a
        ''' copy is delivered to the Inbox of each store whose account address is among the recipients (groups expanded).</summary>
        Friend Sub Deliver(item As ItemData)
            Change(Sub()
                       Dim acc = item.SendingAccount()
                       If item.Sender Is Nothing AndAlso acc IsNot Nothing Then item.Sender = acc.User
                       Dim now = DateTime.UtcNow
                       item.Flags = (item.Flags Or ItemData.MSGFLAG_READ Or ItemData.MSGFLAG_FROMME) And Not (ItemData.MSGFLAG_UNSENT Or ItemData.MSGFLAG_SUBMIT)
                       item.SetProp(PropTags.PR_CLIENT_SUBMIT_TIME, now)
                       item.SetProp(PropTags.PR_MESSAGE_DELIVERY_TIME, now)
                       If item.GetProp(PropTags.PR_CONVERSATION_INDEX) Is Nothing Then item.SetProp(PropTags.PR_CONVERSATION_INDEX, ItemData.NewConversationIndex())
                       Dim target = item.SaveSentFolder
                       If target Is Nothing Then
                           Dim st = If(acc IsNot Nothing, acc.Store, If(item.Folder IsNot Nothing, item.Folder.Store, DefaultStore))
                           target = st.GetDefaultFolder(5)
                       End If
                       item.SaveSentFolder = Nothing
                       item.MoveTo(target)
                       item.Saved = True
                       Dim who = If(acc IsNot Nothing, acc.Name, "?")
                       Say("sent from " & who & ": """ & item.Subject & """ -> " & target.Path)
                       Dim addresses = item.RecipientAddresses()
                       For Each s In Stores.ToList()
                           If s.Account Is Nothing OrElse s.IsArchive Then Continue For
                           If Not addresses.Contains(s.Account.SmtpAddress.ToLowerInvariant()) Then Continue For
                           Dim copy = item.Clone()
                           copy.Recipients.RemoveAll(Function(r) r.Type = 3)
                           copy.UserProperties.Clear()
                           copy.Categories = ""
                           copy.Flags = 0
                           copy.AccountRef = Nothing
                           copy.SetProp(PropTags.PR_MESSAGE_DELIVERY_TIME, now)
                           copy.Saved = True
                           Dim inbox = s.GetDefaultFolder(6)
                           inbox.Add(copy)
                           Say("delivered to " & inbox.Path & ": """ & copy.Subject & """")
                       Next
                   End Sub)
        End Sub

        ''' <summary>Sends what waits in the Outboxes (unless HoldOutbox).</summary>
        Public Sub SendAndReceive()
            Change(Sub()
                       If HoldOutbox Then Return
                       For Each s In Stores.ToList()
                           Dim outbox = s.GetDefaultFolder(4)
                           For Each it In outbox.Items.Where(Function(x) (x.Flags And ItemData.MSGFLAG_SUBMIT) <> 0).ToList()
                               Deliver(it)
                           Next
                       Next
                   End Sub)
        End Sub

        ''' <summary>A mail from someone else arrives in an account's Inbox (ItemAdd is raised for it).</summary>
        Public Function Receive(account As AccountData, from As String, subject As String, Optional body As String = "", Optional html As String = "",
                                Optional [to] As String = Nothing, Optional cc As String = Nothing,
                                Optional attachments As IEnumerable(Of KeyValuePair(Of String, Byte())) = Nothing,
                                Optional messageClass As String = "IPM.Note", Optional sensitivity As Integer = 0, Optional flags As Integer = 0) As ItemData
            Return Change(Function()
                              Dim it As New ItemData(Me)
                              it.MessageClass = messageClass
                              it.Subject = subject
                              If Not String.IsNullOrEmpty(html) Then it.HTMLBody = html Else it.Body = If(body, "")
                              it.Sender = If(Resolve(from), NewAddress(from, from, "SMTP", ""))
                              For Each r In SplitNames(If([to], account.SmtpAddress))
                                  it.Recipients.Add(RecipientData.Make(Me, r, 1))
                              Next
                              For Each r In SplitNames(cc)
                                  it.Recipients.Add(RecipientData.Make(Me, r, 2))
                              Next
                              If attachments IsNot Nothing Then
                                  For Each a In attachments
                                      it.Attachments.Add(New AttachmentData With {.FileName = a.Key, .DisplayName = a.Key, .Data = a.Value})
                                  Next
                              End If
                              it.SetProp(PropTags.PR_SENSITIVITY, sensitivity)
                              Dim now = DateTime.UtcNow
                              it.SetProp(PropTags.PR_CLIENT_SUBMIT_TIME, now)
                              it.SetProp(PropTags.PR_MESSAGE_DELIVERY_TIME, now)
                              it.SetProp(PropTags.PR_CONVERSATION_INDEX, ItemData.NewConversationIndex())
                              it.Flags = flags
                              it.Saved = True
                              Dim inbox = account.Store.GetDefaultFolder(6)
                              inbox.Add(it)
                              Say("received in " & inbox.Path & ": """ & subject & """ from " & it.Sender.Name)
                              Return it
                          End Function)
        End Function

        Public Shared Function SplitNames(list As String) As List(Of String)
            If String.IsNullOrEmpty(list) Then Return New List(Of String)
            Return list.Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToList()
        End Function
#End Region
    End Class

    ''' <summary>An account: its name, user (name and addresses), kind and delivery store.</summary>
    Public Class AccountData
        Public Property Profile As Profile
        Public Property Name As String
        Public Property SmtpAddress As String
        Public Property UserName As String
        Public Property Kind As AccountKind
        Public Property Store As StoreData
        ''' <summary>The account's user as an address entry (Exchange: type EX with an X.500 address).</summary>
        Public Property User As AddressData
        ''' <summary>POP3 and PST accounts keep what Redemption sends in the Outbox until a send/receive.</summary>
        Public ReadOnly Property QueuesInOutbox As Boolean
            Get
                Return Kind = AccountKind.POP3 OrElse Kind = AccountKind.PST
            End Get
        End Property
    End Class

    ''' <summary>A store with its folders and a property bag (e.g. &amp;H6632000B, cached Exchange mode).</summary>
    Public Class StoreData
        Public ReadOnly Property Profile As Profile
        Public Property Name As String
        Public ReadOnly Property EntryID As String = OutlookStandIn.Profile.NewId(2)
        Public ReadOnly Property Account As AccountData
        Public ReadOnly Property Root As FolderData
        Public ReadOnly Property IpmRoot As FolderData
        Public ReadOnly Property Props As New Dictionary(Of Integer, Object)
        Private ReadOnly Defaults As New Dictionary(Of Integer, FolderData)

        Friend Sub New(p As Profile, name As String, account As AccountData)
            Profile = p
            Me.Name = name
            Me.Account = account
            Root = New FolderData(Me, Nothing, "")
            IpmRoot = Root.AddFolder("Top of Information Store")
            For Each d In {(6, "Inbox", 0), (4, "Outbox", 0), (5, "Sent Items", 0), (16, "Drafts", 0), (3, "Deleted Items", 0), (9, "Calendar", 1), (10, "Contacts", 2)}
                Dim f = IpmRoot.AddFolder(d.Item2)
                f.DefaultItemType = d.Item3
                f.DefaultKind = d.Item1
                Defaults(d.Item1) = f
            Next
        End Sub

        Public ReadOnly Property Kind As AccountKind
            Get
                Return If(Account Is Nothing, AccountKind.PST, Account.Kind)
            End Get
        End Property

        Public ReadOnly Property IsArchive As Boolean
            Get
                Return Kind = AccountKind.ExchangeArchive
            End Get
        End Property

        Public ReadOnly Property IsExchange As Boolean
            Get
                Return Kind = AccountKind.ExchangePrimary OrElse Kind = AccountKind.ExchangeDelegate OrElse Kind = AccountKind.ExchangeArchive
            End Get
        End Property

        ''' <summary>A default folder by Outlook's number (3 Deleted Items, 4 Outbox, 5 Sent Items, 6 Inbox, 9 Calendar, 10 Contacts, 16 Drafts).</summary>
        Public Function GetDefaultFolder(kind As Integer) As FolderData
            Dim f As FolderData = Nothing
            If Defaults.TryGetValue(kind, f) Then Return f
            Throw OutlookStandIn.Profile.NotFound("default folder " & kind)
        End Function

        Public ReadOnly Property Inbox As FolderData
            Get
                Return GetDefaultFolder(6)
            End Get
        End Property

        Public ReadOnly Property SentItems As FolderData
            Get
                Return GetDefaultFolder(5)
            End Get
        End Property

        Public Function AllFolders() As List(Of FolderData)
            Dim l As New List(Of FolderData)
            Dim walk As Action(Of FolderData) = Sub(f)
                                                    l.Add(f)
                                                    For Each c In f.Folders
                                                        walk(c)
                                                    Next
                                                End Sub
            walk(Root)
            Return l
        End Function

        Public Function FindItem(entryID As String) As ItemData
            If entryID Is Nothing Then Return Nothing
            For Each f In AllFolders()
                Dim it = f.Items.FirstOrDefault(Function(x) x.EntryID = entryID)
                If it IsNot Nothing Then Return it
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>A folder: subfolders and items; RDOItems objects obtained for it hear its ItemAdd.</summary>
    Public Class FolderData
        Public ReadOnly Property Store As StoreData
        Public ReadOnly Property Parent As FolderData
        Public Property Name As String
        Public ReadOnly Property EntryID As String = OutlookStandIn.Profile.NewId(3)
        ''' <summary>0 mail, 1 appointments, 2 contacts (Outlook's OlItemType).</summary>
        Public Property DefaultItemType As Integer
        ''' <summary>The default-folder number this folder is, or 0.</summary>
        Public Property DefaultKind As Integer
        Public ReadOnly Property Folders As New List(Of FolderData)
        Public ReadOnly Property Items As New List(Of ItemData)
        Friend ReadOnly Listeners As New List(Of Redemption.RDOItems)

        Friend Sub New(store As StoreData, parent As FolderData, name As String)
            Me.Store = store
            Me.Parent = parent
            Me.Name = name
        End Sub

        Public Function AddFolder(name As String) As FolderData
            Return Store.Profile.Change(Function()
                                            If Folders.Any(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase)) Then
                                                Throw New COMException("Cannot create the folder. A folder with this name already exists.", &H80040604)
                                            End If
                                            Dim f As New FolderData(Store, Me, name)
                                            Folders.Add(f)
                                            If Store.Profile.Stores.Contains(Store) Then Store.Profile.Say("folder created: " & f.Path)
                                            Return f
                                        End Function)
        End Function

        ''' <summary>"store/Inbox/Sub" (the spec Profile.FindFolder takes).</summary>
        Public ReadOnly Property Path As String
            Get
                If Parent Is Nothing Then Return Store.Name
                If Parent.Parent Is Nothing Then Return Store.Name
                Return Parent.Path & "/" & Name
            End Get
        End Property

        ''' <summary>Puts an item into the folder with a new entry id and queues ItemAdd for the RDOItems listening here.</summary>
        Friend Sub Add(item As ItemData)
            Dim p = Store.Profile
            p.Change(Sub()
                         item.Folder = Me
                         item.HomeFolder = Me
                         item.EntryID = OutlookStandIn.Profile.NewId(4)
                         Items.Add(item)
                         item.Remember()
                         For Each l In Listeners.ToList()
                             Dim target = l
                             p.Later(Sub() target.RaiseItemAdd(New Redemption.RDOMail(item)))
                         Next
                     End Sub)
        End Sub

        Friend Sub Listen(items As Redemption.RDOItems)
            SyncLock Store.Profile.Sync
                Listeners.Add(items)
            End SyncLock
        End Sub

        Public Function Snapshot() As List(Of ItemData)
            SyncLock Store.Profile.Sync
                Return New List(Of ItemData)(Items)
            End SyncLock
        End Function
    End Class
End Namespace

' Stand-in for Outlook and Redemption (not the real programs): the stored item that Outlook's MailItem and
' Redemption's RDOMail and SafeMailItem all show, with its recipients, attachments, user properties, a
' MAPI property bag (typed properties are views of the same tags), the stand-in's own .msg file format
' and the Find filter of RDOItems.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Linq

Namespace OutlookStandIn

    ''' <summary>MAPI property tags the add-in reads or writes. Strings are kept as PT_UNICODE (001F); 001E tags map to them.</summary>
    Public Module PropTags
        Public Const PR_MESSAGE_CLASS As Integer = &H1A001F
        Public Const PR_SUBJECT As Integer = &H37001F
        Public Const PR_SENSITIVITY As Integer = &H360003
        Public Const PR_CLIENT_SUBMIT_TIME As Integer = &H390040
        Public Const PR_SENT_REPRESENTING_NAME As Integer = &H42001F
        Public Const PR_SENT_REPRESENTING_EMAIL_ADDRESS As Integer = &H65001F
        Public Const PR_CONVERSATION_KEY As Integer = &HB0102
        Public Const PR_CONVERSATION_TOPIC As Integer = &H70001F
        Public Const PR_CONVERSATION_INDEX As Integer = &H710102
        Public Const PR_ORIGINATOR_DELIVERY_REPORT_REQUESTED As Integer = &H23000B
        Public Const PR_READ_RECEIPT_REQUESTED As Integer = &H29000B
        Public Const PR_SENDER_NAME As Integer = &HC1A001F
        Public Const PR_SENDER_ADDRTYPE As Integer = &HC1E001F
        Public Const PR_SENDER_EMAIL_ADDRESS As Integer = &HC1F001F
        Public Const PR_SENDER_SMTP_ADDRESS As Integer = &H5D01001F
        Public Const PR_RECIPIENT_TYPE As Integer = &HC150003
        Public Const PR_DISPLAY_BCC As Integer = &HE02001F
        Public Const PR_DISPLAY_CC As Integer = &HE03001F
        Public Const PR_DISPLAY_TO As Integer = &HE04001F
        Public Const PR_MESSAGE_DELIVERY_TIME As Integer = &HE060040
        Public Const PR_MESSAGE_FLAGS As Integer = &HE070003
        Public Const PR_HASATTACH As Integer = &HE1B000B
        Public Const PR_ATTACH_SIZE As Integer = &HE200003
        Public Const PR_BODY As Integer = &H1000001F
        Public Const PR_BODY_HTML As Integer = &H1013001F
        Public Const PR_DISPLAY_NAME As Integer = &H3001001F
        Public Const PR_ADDRTYPE As Integer = &H3002001F
        Public Const PR_EMAIL_ADDRESS As Integer = &H3003001F
        Public Const PR_CREATION_TIME As Integer = &H30070040
        Public Const PR_ATTACH_DATA_BIN As Integer = &H37010102
        Public Const PR_ATTACH_FILENAME As Integer = &H3704001F
        Public Const PR_ATTACH_METHOD As Integer = &H37050003
        Public Const PR_ATTACH_LONG_FILENAME As Integer = &H3707001F
        Public Const PR_ATTACH_MIME_TAG As Integer = &H370E001F
        Public Const PR_SMTP_ADDRESS As Integer = &H39FE001F

        ''' <summary>A tag given as a number or as "http://schemas.microsoft.com/mapi/proptag/0x...", string type normalised.</summary>
        Public Function TagOf(key As Object) As Integer
            Dim tag As Integer
            If TypeOf key Is String Then
                Dim m = Regex.Match(CStr(key), "proptag/0x([0-9a-fA-F]{8})\s*$")
                If Not m.Success Then Throw New ArgumentException("Unknown property name " & CStr(key))
                tag = Integer.Parse(m.Groups(1).Value, NumberStyles.HexNumber)
            Else
                tag = CInt(key)
            End If
            If (tag And &HFFFF) = &H1E Then tag = (tag And &HFFFF0000) Or &H1F
            Return tag
        End Function

        Friend Function Bag(props As Dictionary(Of Integer, Object), tag As Integer) As Object
            Dim v As Object = Nothing
            If props.TryGetValue(tag, v) Then Return v
            Return Nothing
        End Function

        ''' <summary>Puts a value into a property bag; Nothing removes the tag.</summary>
        Friend Sub SetBag(props As Dictionary(Of Integer, Object), tag As Integer, value As Object)
            If value Is Nothing Then props.Remove(tag) Else props(tag) = value
        End Sub

        Friend Function NoEmpty(s As String) As String
            Return If(String.IsNullOrEmpty(s), Nothing, s)
        End Function
    End Module

    ''' <summary>An address entry: a user, a contact, a one-off address, or a distribution list with members.</summary>
    Public Class AddressData
        Public Property EntryID As String
        Public Property Name As String
        Public Property Address As String
        ''' <summary>"SMTP", "EX" (Exchange, X.500 address) or "MAPIPDL" (contact group).</summary>
        Public Property AddressType As String
        Public Property SmtpAddress As String
        Public Property IsGroup As Boolean
        Public ReadOnly Property Members As New List(Of AddressData)
        Public ReadOnly Property Props As New Dictionary(Of Integer, Object)

        Public Function GetProp(tag As Integer) As Object
            Dim v = Bag(Props, tag)
            If v IsNot Nothing Then Return v
            Select Case tag
                Case PR_SMTP_ADDRESS : Return NoEmpty(SmtpAddress)
                Case PR_EMAIL_ADDRESS : Return NoEmpty(Address)
                Case PR_ADDRTYPE : Return AddressType
                Case PR_DISPLAY_NAME : Return Name
            End Select
            Return Nothing
        End Function

        Friend Function ToXml(tagName As String) As XElement
            Dim x As New XElement(tagName, New XAttribute("id", EntryID), New XAttribute("name", If(Name, "")), New XAttribute("address", If(Address, "")),
                                  New XAttribute("type", If(AddressType, "")), New XAttribute("smtp", If(SmtpAddress, "")), New XAttribute("group", IsGroup))
            For Each m In Members
                x.Add(m.ToXml("member"))
            Next
            Return x
        End Function

        Friend Shared Function FromXml(p As Profile, x As XElement) As AddressData
            If x Is Nothing Then Return Nothing
            Dim known = p.FindAddress(CStr(x.@id))
            If known IsNot Nothing Then Return known
            Dim e As New AddressData With {.EntryID = x.@id, .Name = x.@name, .Address = x.@address, .AddressType = x.@type,
                                           .SmtpAddress = x.@smtp, .IsGroup = CBool(x.@group)}
            For Each m In x.Elements("member")
                e.Members.Add(FromXml(p, m))
            Next
            p.Register(e)
            Return e
        End Function
    End Class

    ''' <summary>A recipient: the name typed, its type (1 To, 2 CC, 3 BCC) and the entry it resolved to (Nothing: unresolved).</summary>
    Public Class RecipientData
        Public Property Name As String
        Public Property Type As Integer = 1
        Public Property Entry As AddressData
        Public ReadOnly Property Props As New Dictionary(Of Integer, Object)

        ''' <summary>A recipient for a typed name or address, resolved against the profile where it can be.</summary>
        Public Shared Function Make(p As Profile, text As String, type As Integer) As RecipientData
            Dim r As New RecipientData With {.Name = text.Trim(), .Type = type}
            r.Resolve(p)
            Return r
        End Function

        Public Function Resolve(p As Profile) As Boolean
            If Entry Is Nothing Then
                Entry = p.Resolve(Name)
                If Entry IsNot Nothing Then Name = Entry.Name
            End If
            Return Entry IsNot Nothing
        End Function

        Public ReadOnly Property Resolved As Boolean
            Get
                Return Entry IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return If(Entry Is Nothing, "", Entry.Address)
            End Get
        End Property

        Public ReadOnly Property SmtpAddress As String
            Get
                Return If(Entry Is Nothing, Nothing, NoEmpty(Entry.SmtpAddress))
            End Get
        End Property

        Public Function GetProp(tag As Integer) As Object
            Dim v = Bag(Props, tag)
            If v IsNot Nothing Then Return v
            Select Case tag
                Case PR_SMTP_ADDRESS : Return SmtpAddress
                Case PR_ADDRTYPE : Return If(Entry Is Nothing, Nothing, Entry.AddressType)
                Case PR_EMAIL_ADDRESS : Return If(Entry Is Nothing, Nothing, NoEmpty(Entry.Address))
                Case PR_DISPLAY_NAME : Return Name
                Case PR_RECIPIENT_TYPE : Return Type
            End Select
            Return Nothing
        End Function

        Public Function Clone() As RecipientData
            Dim r As New RecipientData With {.Name = Name, .Type = Type, .Entry = Entry}
            For Each kv In Props
                r.Props(kv.Key) = kv.Value
            Next
            Return r
        End Function
    End Class

    ''' <summary>An attachment: file name, display name, bytes and its own properties (e.g. PR_ATTACH_MIME_TAG).</summary>
    Public Class AttachmentData
        Public Property FileName As String = ""
        Public Property DisplayName As String = ""
        Public Property Data As Byte() = New Byte() {}
        ''' <summary>1 by value (OlAttachmentType).</summary>
        Public Property Method As Integer = 1
        Public ReadOnly Property Props As New Dictionary(Of Integer, Object)

        Public Function GetProp(tag As Integer) As Object
            Select Case tag
                Case PR_ATTACH_LONG_FILENAME, PR_ATTACH_FILENAME : Return FileName
                Case PR_DISPLAY_NAME : Return DisplayName
                Case PR_ATTACH_DATA_BIN : Return Data
                ' The size here is only the data length. In MAPI and in Outlook's Attachment.Size
                ' it also counts the attachment's other properties, so real values come out
                ' larger.
                Case PR_ATTACH_SIZE : Return Data.Length
                Case PR_ATTACH_METHOD : Return Method
            End Select
            Return Bag(Props, tag)
        End Function

        Public Sub SetProp(tag As Integer, value As Object)
            Select Case tag
                Case PR_ATTACH_LONG_FILENAME, PR_ATTACH_FILENAME : FileName = CStr(value)
                Case PR_DISPLAY_NAME : DisplayName = CStr(value)
                Case PR_ATTACH_DATA_BIN : Data = CType(value, Byte())
                Case Else : SetBag(Props, tag, value)
            End Select
        End Sub

        ''' <summary>An attachment made from a path, bytes or an item (as .msg), as Outlook and Redemption take them.</summary>
        Public Shared Function Make(source As Object) As AttachmentData
            Dim a As New AttachmentData
            If TypeOf source Is Byte() Then
                a.Data = CType(source, Byte())
                a.FileName = "attachment"
            ElseIf TypeOf source Is String Then
                Dim path = CStr(source)
                a.Data = File.ReadAllBytes(path)
                a.FileName = path.Substring(Math.Max(path.LastIndexOf("/"c), path.LastIndexOf("\"c)) + 1)
            Else
                Dim it = TryCast(source, ItemView)?.Data
                If it Is Nothing Then Throw New ArgumentException("Cannot attach " & source.GetType().Name)
                Dim tmp = IO.Path.GetTempFileName()
                it.WriteMsg(tmp)
                a.Data = File.ReadAllBytes(tmp)
                File.Delete(tmp)
                a.FileName = it.Subject & ".msg"
                a.Method = 5
            End If
            a.DisplayName = a.FileName
            Return a
        End Function

        Public Function Clone() As AttachmentData
            Dim a As New AttachmentData With {.FileName = FileName, .DisplayName = DisplayName, .Data = CType(Data.Clone(), Byte()), .Method = Method}
            For Each kv In Props
                a.Props(kv.Key) = kv.Value
            Next
            Return a
        End Function
    End Class

    ''' <summary>A user property (Outlook's UserProperty): name, OlUserPropertyType number and value.</summary>
    Public Class UserPropertyData
        Public Property Name As String
        Public Property Type As Integer
        Public Property Value As Object
    End Class

    ''' <summary>A stored item. EntryID is Nothing until the item is saved into a folder.</summary>
    Public Class ItemData
        Public Const MSGFLAG_READ As Integer = 1
        Public Const MSGFLAG_SUBMIT As Integer = 4
        Public Const MSGFLAG_UNSENT As Integer = 8
        Public Const MSGFLAG_HASATTACH As Integer = &H10
        Public Const MSGFLAG_FROMME As Integer = &H20
        ''' <summary>A hidden (associated) item.</summary>
        Public Const MSGFLAG_ASSOCIATED As Integer = &H40

        Public ReadOnly Property Profile As Profile
        Public Property EntryID As String
        ''' <summary>The folder the item is in (Nothing: not saved yet, deleted, or read from a .msg file).</summary>
        Public Property Folder As FolderData
        ''' <summary>Where Save puts a new item (Drafts, or the folder RDOItems.Add was called on).</summary>
        Public Property HomeFolder As FolderData
        ''' <summary>The .msg file the item was read from (Save writes it back there).</summary>
        Public Property MsgFile As String
        Public ReadOnly Property Props As New Dictionary(Of Integer, Object)
        Public ReadOnly Property Recipients As New List(Of RecipientData)
        Public ReadOnly Property ReplyRecipients As New List(Of RecipientData)
        Public ReadOnly Property Attachments As New List(Of AttachmentData)
        Public ReadOnly Property UserProperties As New List(Of UserPropertyData)
        Public Property Categories As String = ""
        Public Property Sender As AddressData
        ''' <summary>The account chosen to send with (SendUsingAccount, RDOMail.Account); Nothing: the store's.</summary>
        Public Property AccountRef As AccountData
        Public Property SaveSentFolder As FolderData
        Public Property Mileage As String = ""
        ''' <summary>No unsaved changes.</summary>
        Public Property Saved As Boolean
        Public Property Deleted As Boolean
        Private ViewObject As Microsoft.Office.Interop.Outlook.MailItem
        Private LastSaved As ItemData

        Public Sub New(p As Profile)
            Profile = p
            Props(PR_MESSAGE_CLASS) = "IPM.Note"
            Props(PR_MESSAGE_FLAGS) = MSGFLAG_UNSENT Or MSGFLAG_READ
            Props(PR_CREATION_TIME) = DateTime.UtcNow
            Props(PR_SENSITIVITY) = 0
        End Sub

        ''' <summary>The one Outlook MailItem that shows this item (events such as BeforeAttachmentOpen are raised on it).</summary>
        Public ReadOnly Property View As Microsoft.Office.Interop.Outlook.MailItem
            Get
                SyncLock Profile.Sync
                    If ViewObject Is Nothing Then ViewObject = New Microsoft.Office.Interop.Outlook.MailItem(Me)
                    Return ViewObject
                End SyncLock
            End Get
        End Property

        ''' <summary>The folder the item is in; for a new item, the folder Save puts it in.</summary>
        Public ReadOnly Property Location As FolderData
            Get
                Return If(Folder, HomeFolder)
            End Get
        End Property

        ''' <summary>Changes the item's content under the lock; the item then has unsaved changes.</summary>
        Friend Sub Edit(work As Action)
            SyncLock Profile.Sync
                work()
                Saved = False
            End SyncLock
        End Sub

#Region "properties"
        Public Function GetProp(key As Object) As Object
            Dim tag = TagOf(key)
            SyncLock Profile.Sync
                Select Case tag
                    Case PR_MESSAGE_FLAGS : Return Flags Or If(Attachments.Count > 0, MSGFLAG_HASATTACH, 0)
                    Case PR_HASATTACH : Return Attachments.Count > 0
                    Case PR_DISPLAY_TO : Return Names(1)
                    Case PR_DISPLAY_CC : Return Names(2)
                    Case PR_DISPLAY_BCC : Return Names(3)
                End Select
                Dim v = Bag(Props, tag)
                If v IsNot Nothing Then Return v
                If tag = PR_CONVERSATION_TOPIC Then Return Regex.Replace(Subject, "^((RE|FW|AW|WG|TR)\s*:\s*)+", "", RegexOptions.IgnoreCase)
                If Sender Is Nothing Then Return Nothing
                Select Case tag
                    Case PR_SENDER_NAME, PR_SENT_REPRESENTING_NAME : Return Sender.Name
                    Case PR_SENDER_EMAIL_ADDRESS, PR_SENT_REPRESENTING_EMAIL_ADDRESS : Return NoEmpty(Sender.Address)
                    Case PR_SENDER_ADDRTYPE : Return Sender.AddressType
                    Case PR_SENDER_SMTP_ADDRESS : Return NoEmpty(Sender.SmtpAddress)
                End Select
                Return Nothing
            End SyncLock
        End Function

        ''' <summary>Writes a property by tag (Nothing removes it); the item then counts as changed.</summary>
        Public Sub SetProp(key As Object, value As Object)
            Dim tag = TagOf(key)
            SyncLock Profile.Sync
                If TypeOf value Is [Enum] Then value = CInt(value)
                If tag = PR_BODY_HTML AndAlso value IsNot Nothing Then Props(PR_BODY) = HtmlToText(CStr(value))
                SetBag(Props, tag, value)
                Saved = False
            End SyncLock
        End Sub

        Private Function Str(tag As Integer) As String
            Dim v = GetProp(tag)
            Return If(v Is Nothing, "", CStr(v))
        End Function

        Private Function Names(type As Integer) As String
            Return String.Join("; ", Recipients.Where(Function(r) r.Type = type).Select(Function(r) r.Name))
        End Function

        Public Property MessageClass As String
            Get
                Return Str(PR_MESSAGE_CLASS)
            End Get
            Set(value As String)
                SetProp(PR_MESSAGE_CLASS, value)
            End Set
        End Property

        Public Property Subject As String
            Get
                Return Str(PR_SUBJECT)
            End Get
            Set(value As String)
                SetProp(PR_SUBJECT, value)
            End Set
        End Property

        ''' <summary>The plain text body; setting it drops the HTML body.</summary>
        Public Property Body As String
            Get
                Return Str(PR_BODY)
            End Get
            Set(value As String)
                SyncLock Profile.Sync
                    Props.Remove(PR_BODY_HTML)
                    SetProp(PR_BODY, If(value, ""))
                End SyncLock
            End Set
        End Property

        ''' <summary>The HTML body ("" for a plain text mail); setting it also sets the plain body to its text.</summary>
        Public Property HTMLBody As String
            Get
                Return Str(PR_BODY_HTML)
            End Get
            Set(value As String)
                SetProp(PR_BODY_HTML, If(value, ""))
            End Set
        End Property

        Public Property Flags As Integer
            Get
                Dim v = Bag(Props, PR_MESSAGE_FLAGS)
                Return If(v Is Nothing, 0, CInt(v))
            End Get
            Set(value As Integer)
                Props(PR_MESSAGE_FLAGS) = value
            End Set
        End Property

        ''' <summary>0 normal, 1 personal, 2 private, 3 confidential.</summary>
        Public Property Sensitivity As Integer
            Get
                Dim v = GetProp(PR_SENSITIVITY)
                Return If(v Is Nothing, 0, CInt(v))
            End Get
            Set(value As Integer)
                SetProp(PR_SENSITIVITY, value)
            End Set
        End Property

        Public Property UnRead As Boolean
            Get
                Return (Flags And MSGFLAG_READ) = 0
            End Get
            Set(value As Boolean)
                SyncLock Profile.Sync
                    Flags = If(value, Flags And Not MSGFLAG_READ, Flags Or MSGFLAG_READ)
                End SyncLock
            End Set
        End Property

        ''' <summary>False for a mail not sent yet (a draft); True for sent and received mail.</summary>
        Public ReadOnly Property Sent As Boolean
            Get
                Return (Flags And MSGFLAG_UNSENT) = 0
            End Get
        End Property

        ''' <summary>Local time; kept as PR_MESSAGE_DELIVERY_TIME in UTC. 4501-01-01 when there is none.</summary>
        Public Property ReceivedTime As DateTime
            Get
                Return LocalTime(PR_MESSAGE_DELIVERY_TIME)
            End Get
            Set(value As DateTime)
                SetProp(PR_MESSAGE_DELIVERY_TIME, ToUtc(value))
            End Set
        End Property

        Public Property SentOn As DateTime
            Get
                Return LocalTime(PR_CLIENT_SUBMIT_TIME)
            End Get
            Set(value As DateTime)
                SetProp(PR_CLIENT_SUBMIT_TIME, ToUtc(value))
            End Set
        End Property

        Private Function LocalTime(tag As Integer) As DateTime
            Dim v = GetProp(tag)
            If v Is Nothing Then Return New DateTime(4501, 1, 1)
            Return DateTime.SpecifyKind(CDate(v), DateTimeKind.Utc).ToLocalTime()
        End Function

        Private Shared Function ToUtc(value As DateTime) As DateTime
            Return If(value.Kind = DateTimeKind.Utc, value, DateTime.SpecifyKind(value, DateTimeKind.Local).ToUniversalTime())
        End Function

        Public Shared Function NewConversationIndex() As Byte()
            Dim b = New Byte(21) {}
            b(0) = 1
            Dim t = BitConverter.GetBytes(DateTime.UtcNow.ToFileTimeUtc())
            For i = 0 To 4
                b(1 + i) = t(7 - i)
            Next
            Guid.NewGuid().ToByteArray().CopyTo(b, 6)
            Return b
        End Function

        Public Shared Function HtmlToText(html As String) As String
            ' Tags are simply stripped, and only br, closing p and closing div become line breaks.
            ' Lists, tables and link targets therefore come out plainer than in Outlook's own
            ' HTML-to-text conversion.
            Dim s = Regex.Replace(html, "<(script|style|head)[^>]*>.*?</\1>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            s = Regex.Replace(s, "<br\s*/?>|</p>|</div>", vbCrLf, RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "<[^>]+>", "")
            Return System.Net.WebUtility.HtmlDecode(s).Trim()
        End Function
#End Region

#Region "store operations"
        ''' <summary>The account this item is sent with: the chosen one, else its store's, else the profile's default.</summary>
        Public Function SendingAccount() As AccountData
            If AccountRef IsNot Nothing Then Return AccountRef
            Dim f = Location
            If f IsNot Nothing AndAlso f.Store.Account IsNot Nothing AndAlso Not f.Store.IsArchive Then Return f.Store.Account
            Return Profile.DefaultAccount
        End Function

        ''' <summary>Saves: a new item goes into its home folder (getting its entry id); a .msg item is written back to its file.</summary>
        Public Sub Save()
            Profile.Change(Sub()
                               If Deleted Then Throw New Runtime.InteropServices.COMException("The item has been moved or deleted.", &H8004010F)
                               If Folder Is Nothing AndAlso MsgFile IsNot Nothing Then
                                   WriteMsg(MsgFile)
                               ElseIf Folder Is Nothing Then
                                   If HomeFolder Is Nothing Then HomeFolder = Profile.DefaultStore.GetDefaultFolder(16)
                                   HomeFolder.Add(Me)
                                   Profile.Say("saved in " & Folder.Path & ": """ & Subject & """")
                               End If
                               Saved = True
                               Remember()
                           End Sub)
        End Sub

        ''' <summary>Moves the item into another folder; like MAPI, it gets a new entry id there.</summary>
        Public Sub MoveTo(target As FolderData)
            Profile.Change(Sub()
                               If Folder IsNot Nothing Then Folder.Items.Remove(Me)
                               target.Add(Me)
                           End Sub)
        End Sub

        ''' <summary>Removes the item from its store for good.</summary>
        Public Sub Remove()
            Profile.Change(Sub()
                               If Folder IsNot Nothing Then
                                   Folder.Items.Remove(Me)
                                   Profile.Say("deleted from " & Folder.Path & ": """ & Subject & """")
                               End If
                               Folder = Nothing
                               Deleted = True
                           End Sub)
        End Sub

        ''' <summary>An unsaved duplicate (no entry id, no folder) with the same content.</summary>
        Public Function Clone() As ItemData
            SyncLock Profile.Sync
                Dim c As New ItemData(Profile)
                CopyContent(Me, c)
                c.HomeFolder = Location
                Return c
            End SyncLock
        End Function

        Private Shared Sub CopyContent(source As ItemData, target As ItemData)
            target.Props.Clear()
            For Each kv In source.Props
                target.Props(kv.Key) = If(TypeOf kv.Value Is Byte(), CType(kv.Value, Byte()).Clone(), kv.Value)
            Next
            For Each pair In {(source.Recipients, target.Recipients), (source.ReplyRecipients, target.ReplyRecipients)}
                pair.Item2.Clear()
                pair.Item2.AddRange(pair.Item1.Select(Function(r) r.Clone()))
            Next
            target.Attachments.Clear()
            target.Attachments.AddRange(source.Attachments.Select(Function(a) a.Clone()))
            target.UserProperties.Clear()
            target.UserProperties.AddRange(source.UserProperties.Select(Function(u) New UserPropertyData With {.Name = u.Name, .Type = u.Type, .Value = u.Value}))
            target.Categories = source.Categories
            target.Sender = source.Sender
            target.AccountRef = source.AccountRef
            target.Mileage = source.Mileage
        End Sub

        ''' <summary>Keeps the content as saved (an inspector closed with olDiscard goes back to it).</summary>
        Friend Sub Remember()
            SyncLock Profile.Sync
                LastSaved = New ItemData(Profile)
                CopyContent(Me, LastSaved)
            End SyncLock
        End Sub

        ''' <summary>Drops unsaved changes of an item in a folder (its read state stays).</summary>
        Public Sub Revert()
            SyncLock Profile.Sync
                If LastSaved Is Nothing OrElse Saved OrElse Folder Is Nothing Then Return
                Dim flags = Me.Flags
                CopyContent(LastSaved, Me)
                Me.Flags = flags
                Saved = True
                Profile.Say("changes discarded: """ & Subject & """")
            End SyncLock
        End Sub

        ''' <summary>The recipients' SMTP addresses, lower case, with distribution lists expanded.</summary>
        Public Function RecipientAddresses() As HashSet(Of String)
            Dim result As New HashSet(Of String)
            Dim add As Action(Of AddressData) = Sub(e)
                                                    If e Is Nothing Then Return
                                                    If Not String.IsNullOrEmpty(e.SmtpAddress) Then result.Add(e.SmtpAddress.ToLowerInvariant())
                                                    For Each m In e.Members
                                                        add(m)
                                                    Next
                                                End Sub
            For Each r In Recipients
                add(r.Entry)
            Next
            Return result
        End Function
#End Region

#Region ".msg file (the stand-in's own format: XML)"
        Public Sub WriteMsg(path As String)
            Dim x As XElement
            SyncLock Profile.Sync
                x = New XElement("msg", New XAttribute("categories", Categories), New XAttribute("mileage", Mileage))
                Dim acc = SendingAccount()
                If acc IsNot Nothing Then x.Add(New XAttribute("account", acc.Name), New XAttribute("accountAddress", acc.SmtpAddress))
                x.Add(PropsXml(Props))
                If Sender IsNot Nothing Then x.Add(Sender.ToXml("sender"))
                For Each pair In {("to", Recipients), ("replyto", ReplyRecipients)}
                    For Each r In pair.Item2
                        x.Add(New XElement(pair.Item1, New XAttribute("name", r.Name), New XAttribute("type", r.Type), r.Entry?.ToXml("entry"), PropsXml(r.Props)))
                    Next
                Next
                For Each a In Attachments
                    x.Add(New XElement("attachment", New XAttribute("filename", a.FileName), New XAttribute("displayname", a.DisplayName),
                                       New XAttribute("method", a.Method), New XElement("data", Convert.ToBase64String(a.Data)), PropsXml(a.Props)))
                Next
                For Each u In UserProperties
                    Dim ux = ValueXml("userprop", u.Type, u.Value)
                    ux.Add(New XAttribute("name", u.Name))
                    x.Add(ux)
                Next
            End SyncLock
            ' Entitized line breaks keep a body's CR and LF exact through the XML reader.
            Using w = XmlWriter.Create(path, New XmlWriterSettings With {.NewLineHandling = NewLineHandling.Entitize})
                x.Save(w)
            End Using
        End Sub

        Public Shared Function ReadMsg(p As Profile, path As String) As ItemData
            Dim x = XElement.Load(path)
            Dim it As New ItemData(p)
            it.Props.Clear()
            it.Categories = x.@categories
            it.Mileage = x.@mileage
            If x.@account IsNot Nothing Then
                it.AccountRef = p.Accounts.FirstOrDefault(Function(a) a.Name = x.@account AndAlso a.SmtpAddress = x.@accountAddress)
            End If
            ReadProps(x, it.Props)
            it.Sender = AddressData.FromXml(p, x.Element("sender"))
            For Each pair In {("to", it.Recipients), ("replyto", it.ReplyRecipients)}
                For Each rx In x.Elements(pair.Item1)
                    Dim r As New RecipientData With {.Name = rx.@name, .Type = CInt(rx.@type), .Entry = AddressData.FromXml(p, rx.Element("entry"))}
                    ReadProps(rx, r.Props)
                    pair.Item2.Add(r)
                Next
            Next
            For Each ax In x.Elements("attachment")
                Dim a As New AttachmentData With {.FileName = ax.@filename, .DisplayName = ax.@displayname, .Method = CInt(ax.@method),
                                                  .Data = Convert.FromBase64String(ax.Element("data").Value)}
                ReadProps(ax, a.Props)
                it.Attachments.Add(a)
            Next
            For Each ux In x.Elements("userprop")
                it.UserProperties.Add(New UserPropertyData With {.Name = ux.@name, .Type = CInt(ux.@tag), .Value = ValueOf(ux)})
            Next
            it.MsgFile = path
            it.Saved = True
            Return it
        End Function

        ''' <summary>A property bag as &lt;prop&gt; elements.</summary>
        Private Shared Function PropsXml(props As Dictionary(Of Integer, Object)) As List(Of XElement)
            Return props.Select(Function(kv) ValueXml("prop", kv.Key, kv.Value)).ToList()
        End Function

        Private Shared Sub ReadProps(x As XElement, props As Dictionary(Of Integer, Object))
            For Each px In x.Elements("prop")
                props(CInt(px.@tag)) = ValueOf(px)
            Next
        End Sub

        Private Shared Function ValueXml(name As String, tag As Integer, v As Object) As XElement
            Dim t As String, s As String
            Select Case True
                Case TypeOf v Is String : t = "s" : s = CStr(v)
                Case TypeOf v Is Boolean : t = "b" : s = CStr(v)
                Case TypeOf v Is DateTime : t = "d" : s = CDate(v).Ticks & ":" & CInt(CDate(v).Kind)
                Case TypeOf v Is Byte() : t = "x" : s = Convert.ToBase64String(CType(v, Byte()))
                Case TypeOf v Is Long : t = "l" : s = CLng(v).ToString(CultureInfo.InvariantCulture)
                Case TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal : t = "f" : s = CDbl(v).ToString("R", CultureInfo.InvariantCulture)
                Case TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is [Enum] : t = "i" : s = CInt(v).ToString(CultureInfo.InvariantCulture)
                Case v Is Nothing : t = "n" : s = ""
                Case Else : t = "s" : s = v.ToString()
            End Select
            Return New XElement(name, New XAttribute("tag", tag), New XAttribute("t", t), s)
        End Function

        Private Shared Function ValueOf(x As XElement) As Object
            Dim s = x.Value
            Select Case x.@t
                Case "b" : Return Boolean.Parse(s)
                Case "d"
                    Dim parts = s.Split(":"c)
                    Return New DateTime(Long.Parse(parts(0)), CType(CInt(parts(1)), DateTimeKind))
                Case "x" : Return Convert.FromBase64String(s)
                Case "l" : Return Long.Parse(s, CultureInfo.InvariantCulture)
                Case "f" : Return Double.Parse(s, CultureInfo.InvariantCulture)
                Case "i" : Return Integer.Parse(s, CultureInfo.InvariantCulture)
                Case "n" : Return Nothing
                Case Else : Return s
            End Select
        End Function
#End Region
    End Class

    ''' <summary>The restriction RDOItems.Find takes: comparisons joined by AND; [Name] or "DASL proptag" on the left,
    ''' =, &lt;&gt;, &lt;, &gt;, &lt;=, &gt;= or LIKE ('%' wildcard, case-insensitive) and a quoted literal ('' for ') on the right.
    ''' Dates in [Name] comparisons are local time, as Outlook shows them.</summary>
    Public Class ItemFilter
        Private ReadOnly Clauses As New List(Of Tuple(Of String, String, String))
        Private Shared ReadOnly ClausePattern As New Regex("^\s*(\[[^\]]+\]|""[^""]+"")\s*(<=|>=|<>|=|<|>|LIKE)\s*('(?:[^']|'')*'|[^\s']+)\s*$", RegexOptions.IgnoreCase)

        Public Sub New(filter As String)
            ' OR, NOT and parentheses, which Redemption's Find accepts, do not fit the clause
            ' pattern here, so a filter using them throws the invalid-restriction COMException.
            For Each part In SplitAnd(filter)
                Dim m = ClausePattern.Match(part)
                If Not m.Success Then Throw New Runtime.InteropServices.COMException("Invalid restriction: " & part, &H80070057)
                Dim lit = m.Groups(3).Value
                If lit.StartsWith("'") Then lit = lit.Substring(1, lit.Length - 2).Replace("''", "'")
                Clauses.Add(Tuple.Create(m.Groups(1).Value, m.Groups(2).Value.ToUpperInvariant(), lit))
            Next
        End Sub

        Private Shared Function SplitAnd(filter As String) As List(Of String)
            Dim parts As New List(Of String), start = 0, quote As Char = Nothing
            For i = 0 To filter.Length - 1
                Dim c = filter(i)
                If quote <> Nothing Then
                    If c = quote Then quote = Nothing
                ElseIf c = "'"c OrElse c = """"c Then
                    quote = c
                ElseIf String.Compare(filter, i, " AND ", 0, 5, StringComparison.OrdinalIgnoreCase) = 0 Then
                    parts.Add(filter.Substring(start, i - start))
                    start = i + 5
                End If
            Next
            parts.Add(filter.Substring(start))
            Return parts
        End Function

        Public Function Matches(item As ItemData) As Boolean
            For Each c In Clauses
                If Not Test(ValueOf(item, c.Item1), c.Item2, c.Item3) Then Return False
            Next
            Return True
        End Function

        Private Shared Function ValueOf(item As ItemData, lhs As String) As Object
            If lhs.StartsWith("""") Then Return item.GetProp(lhs.Trim(""""c))
            Select Case lhs.Trim("["c, "]"c).ToLowerInvariant()
                Case "receivedtime" : Return item.ReceivedTime
                Case "senton" : Return item.SentOn
                Case "subject" : Return item.Subject
                Case "messageclass" : Return item.MessageClass
                Case "unread" : Return item.UnRead
                Case "categories" : Return item.Categories
                Case "sendername" : Return item.GetProp(PR_SENDER_NAME)
                Case "senderemailaddress" : Return item.GetProp(PR_SENDER_EMAIL_ADDRESS)
                Case "body" : Return item.Body
                ' Only these nine Outlook property names are known. Others such as [To] or
                ' [Importance], which Redemption resolves, throw here.
                Case Else : Throw New Runtime.InteropServices.COMException("Unknown property in restriction: " & lhs, &H80070057)
            End Select
        End Function

        Private Shared Function Test(v As Object, op As String, lit As String) As Boolean
            If v Is Nothing Then Return op = "<>"
            Dim cmp As Integer
            If op = "LIKE" Then
                Dim pattern = "^" & String.Join(".*", lit.Split("%"c).Select(Function(p) Regex.Escape(p))) & "$"
                Return Regex.IsMatch(CStr(v), pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ElseIf TypeOf v Is DateTime Then
                cmp = CDate(v).CompareTo(DateTime.Parse(lit, CultureInfo.InvariantCulture))
            ElseIf TypeOf v Is Boolean Then
                cmp = If(CBool(v) = (lit.ToLowerInvariant() = "true" OrElse lit = "1"), 0, 1)
            ElseIf TypeOf v Is Integer Then
                cmp = CInt(v).CompareTo(Integer.Parse(lit, CultureInfo.InvariantCulture))
            Else
                cmp = String.Compare(CStr(v), lit, StringComparison.OrdinalIgnoreCase)
            End If
            Select Case op
                Case "=" : Return cmp = 0
                Case "<>" : Return cmp <> 0
                Case "<" : Return cmp < 0
                Case ">" : Return cmp > 0
                Case "<=" : Return cmp <= 0
                Case Else : Return cmp >= 0
            End Select
        End Function
    End Class
End Namespace

' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook), not the real interop: MailItem and
' its recipients, address entries, attachments, user properties and PropertyAccessor, over the stored items
' of OutlookStandIn (Item.vb). Redemption's RDOMail shows the same stored item.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports OutlookStandIn

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>A mail item. There is one MailItem per stored item, so events hooked on it are raised by the host.</summary>
    Public Class MailItem
        Public Event BeforeAttachmentOpen(Attachment As Attachment, ByRef Cancel As Boolean)

        ''' <summary>Stand-in: the stored item.</summary>
        Public ReadOnly Property Data As ItemData
        Private InspectorObject As Inspector

        Friend Sub New(data As ItemData)
            Me.Data = data
        End Sub

        Private ReadOnly Property P As Profile
            Get
                Return Data.Profile
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return P.Application
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return P.Application.Session
            End Get
        End Property

        Public ReadOnly Property [Class] As OlObjectClass
            Get
                Dim c = Data.MessageClass
                If c.StartsWith("REPORT.", StringComparison.OrdinalIgnoreCase) Then Return OlObjectClass.olReport
                If c.StartsWith("IPM.Appointment", StringComparison.OrdinalIgnoreCase) Then Return OlObjectClass.olAppointment
                If c.StartsWith("IPM.Contact", StringComparison.OrdinalIgnoreCase) Then Return OlObjectClass.olContact
                If c.StartsWith("IPM.Task", StringComparison.OrdinalIgnoreCase) Then Return OlObjectClass.olTask
                If c.StartsWith("IPM.Post", StringComparison.OrdinalIgnoreCase) Then Return OlObjectClass.olPost
                If c.StartsWith("IPM.StickyNote", StringComparison.OrdinalIgnoreCase) Then Return OlObjectClass.olNote
                Return OlObjectClass.olMail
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

        Public Property [To] As String
            Get
                Return CStr(Data.GetProp(PR_DISPLAY_TO))
            End Get
            Set(value As String)
                Recipients.SetType(1, value)
            End Set
        End Property

        Public Property CC As String
            Get
                Return CStr(Data.GetProp(PR_DISPLAY_CC))
            End Get
            Set(value As String)
                Recipients.SetType(2, value)
            End Set
        End Property

        Public Property BCC As String
            Get
                Return CStr(Data.GetProp(PR_DISPLAY_BCC))
            End Get
            Set(value As String)
                Recipients.SetType(3, value)
            End Set
        End Property

        Public ReadOnly Property Recipients As Recipients
            Get
                Return New Recipients(Data, Data.Recipients)
            End Get
        End Property

        Public ReadOnly Property ReplyRecipients As Recipients
            Get
                Return New Recipients(Data, Data.ReplyRecipients)
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return New Attachments(Me)
            End Get
        End Property

        Public ReadOnly Property UserProperties As UserProperties
            Get
                Return New UserProperties(Data)
            End Get
        End Property

        Public Property Categories As String
            Get
                Return Data.Categories
            End Get
            Set(value As String)
                Data.Categories = value
                Data.Saved = False
            End Set
        End Property

        Public Property Sensitivity As OlSensitivity
            Get
                Return CType(Data.Sensitivity, OlSensitivity)
            End Get
            Set(value As OlSensitivity)
                Data.Sensitivity = value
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

        Public ReadOnly Property ReceivedTime As Date
            Get
                Return Data.ReceivedTime
            End Get
        End Property

        Public ReadOnly Property SentOn As Date
            Get
                Return Data.SentOn
            End Get
        End Property

        Public ReadOnly Property CreationTime As Date
            Get
                Return Data.CreationTime
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return Data.Saved
            End Get
        End Property

        Public ReadOnly Property Sent As Boolean
            Get
                Return Data.Sent
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return Data.Body.Length + Data.HTMLBody.Length + Data.Attachments.Sum(Function(a) a.Data.Length)
            End Get
        End Property

        Public ReadOnly Property ConversationTopic As String
            Get
                Return CStr(Data.GetProp(PR_CONVERSATION_TOPIC))
            End Get
        End Property

        Public ReadOnly Property ConversationIndex As String
            Get
                Dim b = TryCast(Data.GetProp(PR_CONVERSATION_INDEX), Byte())
                Return If(b Is Nothing, "", BitConverter.ToString(b).Replace("-", ""))
            End Get
        End Property

        Public Property Sender As AddressEntry
            Get
                Return If(Data.Sender Is Nothing, Nothing, New AddressEntry(Data.Sender))
            End Get
            Set(value As AddressEntry)
                Data.Sender = If(value Is Nothing, Nothing, value.Data)
                Data.Saved = False
            End Set
        End Property

        Public ReadOnly Property SenderName As String
            Get
                Return CStr(If(Data.GetProp(PR_SENDER_NAME), ""))
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return CStr(If(Data.GetProp(PR_SENDER_EMAIL_ADDRESS), ""))
            End Get
        End Property

        ''' <summary>The account chosen to send with, or Nothing (then the store's account sends).</summary>
        Public Property SendUsingAccount As Account
            Get
                Return If(Data.AccountRef Is Nothing, Nothing, New Account(Data.AccountRef))
            End Get
            Set(value As Account)
                Data.AccountRef = If(value Is Nothing, Nothing, value.Data)
                Data.Saved = False
            End Set
        End Property

        ''' <summary>The folder the item is in (for a new item: the folder Save will put it in).</summary>
        Public ReadOnly Property Parent As Object
            Get
                Dim f = If(Data.Folder, Data.HomeFolder)
                Return If(f Is Nothing, Nothing, New Folder(f))
            End Get
        End Property

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Dim d = Data
                Return New PropertyAccessor(P, Function(t) d.GetProp(t), Sub(t, v) d.SetProp(t, v))
            End Get
        End Property

        ''' <summary>The item's inspector (made, not shown, on first use).</summary>
        Public ReadOnly Property GetInspector As Inspector
            Get
                SyncLock P.Sync
                    If InspectorObject Is Nothing Then InspectorObject = New Inspector(P.Application, Me)
                    Return InspectorObject
                End SyncLock
            End Get
        End Property

        Public Sub Display(Optional Modal As Object = Nothing)
            GetInspector.Display()
        End Sub

        Public Sub Close(SaveMode As OlInspectorClose)
            GetInspector.Close(SaveMode)
        End Sub

        Public Sub Save()
            Data.Save()
        End Sub

        ''' <summary>Writes the item to a file: the stand-in's own .msg format (read back by RDOSession.GetMessageFromMsgFile
        ''' and Application.CreateItemFromTemplate), or the text or HTML body for olTXT and olHTML.</summary>
        Public Sub SaveAs(Path As String, Optional Type As Object = Nothing)
            Dim t = If(Type Is Nothing, OlSaveAsType.olMSG, CType(CInt(Type), OlSaveAsType))
            Select Case t
                Case OlSaveAsType.olTXT : File.WriteAllText(Path, "Subject: " & Subject & vbCrLf & vbCrLf & Body)
                Case OlSaveAsType.olHTML : File.WriteAllText(Path, HTMLBody)
                Case Else : Data.WriteMsg(Path)
            End Select
        End Sub

        ''' <summary>Outlook's Send: raises Application.ItemSend (Cancel stops it), needs resolvable recipients, closes the
        ''' inspector, then sends now (Sent Items, and copies into the profile's Inboxes that are among the recipients).</summary>
        Public Sub Send()
            If P.Application IsNot Nothing AndAlso P.Application.RaiseItemSend(Me) Then Return
            If Data.Deleted Then Return
            SyncLock P.Sync
                If Data.Recipients.Count = 0 Then Throw New COMException("There must be at least one name or contact group in the To, Cc, or Bcc box.", &H80004005)
                For Each r In Data.Recipients
                    If Not r.Resolve(P) Then Throw New COMException("Outlook does not recognize one or more names.", &H80004005)
                Next
            End SyncLock
            If InspectorObject IsNot Nothing AndAlso InspectorObject.IsOpen Then P.Application.Inspectors.Close(InspectorObject)
            P.Deliver(Data)
        End Sub

        ''' <summary>Moves the item to Deleted Items (deletes it for good when it is there already).</summary>
        Public Sub Delete()
            If InspectorObject IsNot Nothing Then P.Application.Inspectors.Close(InspectorObject)
            If Data.Folder Is Nothing Then
                Data.Deleted = True
                Return
            End If
            Dim bin = Data.Folder.Store.GetDefaultFolder(3)
            If Data.Folder Is bin Then
                Data.Remove()
            Else
                Data.MoveTo(bin)
                P.Say("moved to " & bin.Path & ": """ & Data.Subject & """")
            End If
        End Sub

        ''' <summary>A saved duplicate in the same folder.</summary>
        Public Function Copy() As Object
            Return P.Change(Function()
                                Dim c = Data.Clone()
                                Dim f = If(Data.Folder, Data.HomeFolder)
                                f.Add(c)
                                c.Saved = True
                                P.Say("copied in " & f.Path & ": """ & c.Subject & """")
                                Return c.View
                            End Function)
        End Function

        ''' <summary>Moves the item and returns it (it has a new entry id there).</summary>
        Public Function Move(DestFldr As MAPIFolder) As Object
            If Data.Folder Is Nothing Then Data.Save()
            Data.MoveTo(DestFldr.Data)
            P.Say("moved to " & DestFldr.Data.Path & ": """ & Data.Subject & """")
            Return Me
        End Function

        Public Function Reply() As MailItem
            Return Respond("RE: ", False, False)
        End Function

        Public Function ReplyAll() As MailItem
            Return Respond("RE: ", True, False)
        End Function

        Public Function Forward() As MailItem
            Return Respond("FW: ", False, True)
        End Function

        ''' <summary>A new unsaved draft as Outlook makes it: subject with RE:/FW:, the original quoted below, replies
        ''' addressed to the reply-to list or the sender (reply all: also the other To and CC recipients but the user).</summary>
        Private Function Respond(prefix As String, all As Boolean, forward As Boolean) As MailItem
            SyncLock P.Sync
                Dim d = Data
                Dim f = If(d.Folder, d.HomeFolder)
                Dim st = If(f IsNot Nothing, f.Store, P.DefaultStore)
                Dim r As New ItemData(P)
                r.Subject = If(d.Subject.StartsWith(prefix, StringComparison.OrdinalIgnoreCase), d.Subject, prefix & d.Subject)
                Dim header = "-----Original Message-----" & vbCrLf & "From: " & If(d.Sender Is Nothing, "", d.Sender.Name) & vbCrLf &
                             "Sent: " & d.SentOn.ToString("F") & vbCrLf & "To: " & CStr(d.GetProp(PR_DISPLAY_TO)) & vbCrLf & "Subject: " & d.Subject
                r.Body = vbCrLf & vbCrLf & header & vbCrLf & vbCrLf & d.Body
                If d.HTMLBody <> "" Then r.HTMLBody = "<html><body><p></p><hr><p>" & System.Net.WebUtility.HtmlEncode(header).Replace(vbCrLf, "<br>") & "</p>" & d.HTMLBody & "</body></html>"
                Dim own = If(st.Account Is Nothing, "", st.Account.SmtpAddress)
                If forward Then
                    r.Attachments.AddRange(d.Attachments.Select(Function(a) a.Clone()))
                Else
                    If d.ReplyRecipients.Count > 0 Then
                        r.Recipients.AddRange(d.ReplyRecipients.Select(Function(x) New RecipientData With {.Name = x.Name, .Entry = x.Entry, .Type = 1}))
                    ElseIf d.Sender IsNot Nothing Then
                        r.Recipients.Add(New RecipientData With {.Name = d.Sender.Name, .Entry = d.Sender, .Type = 1})
                    End If
                    If all Then
                        For Each x In d.Recipients.Where(Function(y) y.Type <> 3)
                            If x.Entry IsNot Nothing AndAlso String.Equals(x.Entry.SmtpAddress, own, StringComparison.OrdinalIgnoreCase) Then Continue For
                            If r.Recipients.Any(Function(y) y.Entry IsNot Nothing AndAlso y.Entry Is x.Entry) Then Continue For
                            r.Recipients.Add(x.Clone())
                        Next
                    End If
                End If
                Dim index = TryCast(d.GetProp(PR_CONVERSATION_INDEX), Byte())
                If index IsNot Nothing Then r.SetProp(PR_CONVERSATION_INDEX, index.Concat(Guid.NewGuid().ToByteArray().Take(5)).ToArray())
                r.SetProp(PR_CONVERSATION_TOPIC, d.GetProp(PR_CONVERSATION_TOPIC))
                If st.Account IsNot Nothing AndAlso Not st.IsArchive Then r.AccountRef = st.Account
                r.HomeFolder = st.GetDefaultFolder(16)
                r.Saved = False
                Return r.View
            End SyncLock
        End Function

        ''' <summary>Stand-in: the user opens attachment n (1-based): BeforeAttachmentOpen is raised; True when not cancelled.</summary>
        Public Function OpenAttachment(index As Integer) As Boolean
            Dim att = Attachments(index)
            Dim cancel = False
            RaiseEvent BeforeAttachmentOpen(att, cancel)
            Return Not cancel
        End Function
    End Class

    Public Class Recipients
        Inherits OutlookList(Of Recipient)
        Private ReadOnly Mail As ItemData
        Private ReadOnly List As List(Of RecipientData)

        Friend Sub New(item As ItemData, list As List(Of RecipientData))
            Mail = item
            Me.List = list
        End Sub

        Protected Overrides Function Snapshot() As List(Of Recipient)
            SyncLock Mail.Profile.Sync
                Return List.Select(Function(r) New Recipient(Me, r)).ToList()
            End SyncLock
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Recipient
            Get
                If TypeOf Index Is String Then
                    Dim r = Snapshot().FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If r Is Nothing Then Throw Profile.NotFound("recipient " & CStr(Index))
                    Return r
                End If
                Return At(Index)
            End Get
        End Property

        ''' <summary>Adds a To recipient, resolved at once where the profile knows it or it is an address.</summary>
        Public Function Add(Name As String) As Recipient
            Dim r = RecipientData.Make(Mail.Profile, Name, 1)
            SyncLock Mail.Profile.Sync
                List.Add(r)
                Mail.Saved = False
            End SyncLock
            Return New Recipient(Me, r)
        End Function

        Public Sub Remove(Index As Integer)
            SyncLock Mail.Profile.Sync
                List.RemoveAt(Index - 1)
                Mail.Saved = False
            End SyncLock
        End Sub

        Public Function ResolveAll() As Boolean
            SyncLock Mail.Profile.Sync
                Dim ok = True
                For Each r In List
                    ok = r.Resolve(Mail.Profile) AndAlso ok
                Next
                Return ok
            End SyncLock
        End Function

        Friend Sub SetType(type As Integer, names As String)
            SyncLock Mail.Profile.Sync
                List.RemoveAll(Function(r) r.Type = type)
                For Each n In Profile.SplitNames(names)
                    List.Add(RecipientData.Make(Mail.Profile, n, type))
                Next
                Mail.Saved = False
            End SyncLock
        End Sub

        Friend Sub Drop(r As RecipientData)
            SyncLock Mail.Profile.Sync
                List.Remove(r)
                Mail.Saved = False
            End SyncLock
        End Sub
    End Class

    Public Class Recipient
        ''' <summary>Stand-in: the stored recipient.</summary>
        Public ReadOnly Property Data As RecipientData
        Private ReadOnly List As Recipients

        Friend Sub New(list As Recipients, data As RecipientData)
            Me.List = list
            Me.Data = data
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return Data.Address
            End Get
        End Property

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

        ''' <summary>Nothing while unresolved.</summary>
        Public ReadOnly Property AddressEntry As AddressEntry
            Get
                Return If(Data.Entry Is Nothing, Nothing, New AddressEntry(Data.Entry))
            End Get
        End Property

        Public Function Resolve() As Boolean
            Return Data.Resolve(Profile.Current)
        End Function

        Public Sub Delete()
            If List IsNot Nothing Then List.Drop(Data)
        End Sub

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Dim d = Data
                Return New PropertyAccessor(Profile.Current, Function(t) d.GetProp(t), Sub(t, v)
                                                                                           If v Is Nothing Then d.Props.Remove(t) Else d.Props(t) = v
                                                                                       End Sub)
            End Get
        End Property
    End Class

    Public Class AddressEntry
        ''' <summary>Stand-in: the stored address entry.</summary>
        Public ReadOnly Property Data As AddressData

        Friend Sub New(data As AddressData)
            Me.Data = data
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property Address As String
            Get
                Return Data.Address
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return Data.AddressType
            End Get
        End Property

        Public ReadOnly Property ID As String
            Get
                Return Data.EntryID
            End Get
        End Property
    End Class

    Public Class Attachments
        Inherits OutlookList(Of Attachment)
        Private ReadOnly Mail As MailItem

        Friend Sub New(mail As MailItem)
            Me.Mail = mail
        End Sub

        Protected Overrides Function Snapshot() As List(Of Attachment)
            SyncLock Mail.Data.Profile.Sync
                Return Mail.Data.Attachments.Select(Function(a) New Attachment(Mail, a)).ToList()
            End SyncLock
        End Function

        Default Public ReadOnly Property Item(Index As Object) As Attachment
            Get
                Return At(Index)
            End Get
        End Property

        ''' <summary>Attaches a file (path), bytes, or another item (as .msg).</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            Dim a = MakeAttachment(Source)
            If DisplayName IsNot Nothing Then a.DisplayName = CStr(DisplayName)
            SyncLock Mail.Data.Profile.Sync
                Mail.Data.Attachments.Add(a)
                Mail.Data.Saved = False
            End SyncLock
            Return New Attachment(Mail, a)
        End Function

        Public Sub Remove(Index As Integer)
            Item(Index).Delete()
        End Sub

        ''' <summary>Stand-in: an attachment made from a path, bytes or an item, as Outlook and Redemption take them.</summary>
        Public Shared Function MakeAttachment(source As Object) As AttachmentData
            Dim a As New AttachmentData
            If TypeOf source Is Byte() Then
                a.Data = CType(source, Byte())
                a.FileName = "attachment"
            ElseIf TypeOf source Is String Then
                Dim path = CStr(source)
                a.Data = File.ReadAllBytes(path)
                a.FileName = path.Substring(Math.Max(path.LastIndexOf("/"c), path.LastIndexOf("\"c)) + 1)
            Else
                Dim it = If(TryCast(source, MailItem)?.Data, TryCast(source, Redemption.RDOMail)?.Data)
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
    End Class

    Public Class Attachment
        ''' <summary>Stand-in: the stored attachment.</summary>
        Public ReadOnly Property Data As AttachmentData
        Private ReadOnly Mail As MailItem

        Friend Sub New(mail As MailItem, data As AttachmentData)
            Me.Mail = mail
            Me.Data = data
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return Mail
            End Get
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return Data.FileName
            End Get
        End Property

        Public Property DisplayName As String
            Get
                Return Data.DisplayName
            End Get
            Set(value As String)
                Data.DisplayName = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Mail.Data.Attachments.IndexOf(Data) + 1
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                Return Data.Data.Length
            End Get
        End Property

        Public ReadOnly Property Type As OlAttachmentType
            Get
                Return CType(Data.Method, OlAttachmentType)
            End Get
        End Property

        Public Sub SaveAsFile(Path As String)
            File.WriteAllBytes(Path, Data.Data)
        End Sub

        Public Sub Delete()
            SyncLock Mail.Data.Profile.Sync
                Mail.Data.Attachments.Remove(Data)
                Mail.Data.Saved = False
            End SyncLock
        End Sub

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Dim d = Data
                Return New PropertyAccessor(Mail.Data.Profile, Function(t) d.GetProp(t), Sub(t, v) d.SetProp(t, v))
            End Get
        End Property
    End Class

    Public Class UserProperties
        Inherits OutlookList(Of UserProperty)
        Private ReadOnly Mail As ItemData

        Friend Sub New(item As ItemData)
            Mail = item
        End Sub

        Protected Overrides Function Snapshot() As List(Of UserProperty)
            SyncLock Mail.Profile.Sync
                Return Mail.UserProperties.Select(Function(u) New UserProperty(Mail, u)).ToList()
            End SyncLock
        End Function

        Default Public ReadOnly Property Item(Index As Object) As UserProperty
            Get
                If TypeOf Index Is String Then Return Find(CStr(Index))
                Return At(Index)
            End Get
        End Property

        ''' <summary>Adds a user property (an existing one of that name is returned); a Yes/No one starts as False.</summary>
        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = Nothing, Optional DisplayFormat As Object = Nothing) As UserProperty
            SyncLock Mail.Profile.Sync
                Dim u = Mail.UserProperties.FirstOrDefault(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
                If u Is Nothing Then
                    u = New UserPropertyData With {.Name = Name, .Type = Type, .Value = If(Type = OlUserPropertyType.olYesNo, CObj(False), If(Type = OlUserPropertyType.olText, CObj(""), CObj(0)))}
                    Mail.UserProperties.Add(u)
                    Mail.Saved = False
                End If
                Return New UserProperty(Mail, u)
            End SyncLock
        End Function

        ''' <summary>The user property of that name, or Nothing.</summary>
        Public Function Find(Name As String, Optional Custom As Object = Nothing) As UserProperty
            Return Snapshot().FirstOrDefault(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Remove(Index As Integer)
            At(Index).Delete()
        End Sub
    End Class

    Public Class UserProperty
        ''' <summary>Stand-in: the stored user property.</summary>
        Public ReadOnly Property Data As UserPropertyData
        Private ReadOnly Item As ItemData

        Friend Sub New(item As ItemData, data As UserPropertyData)
            Me.Item = item
            Me.Data = data
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
            End Get
        End Property

        Public ReadOnly Property Type As OlUserPropertyType
            Get
                Return CType(Data.Type, OlUserPropertyType)
            End Get
        End Property

        Public Property Value As Object
            Get
                Return Data.Value
            End Get
            Set(value As Object)
                Data.Value = value
                Item.Saved = False
            End Set
        End Property

        Public Sub Delete()
            SyncLock Item.Profile.Sync
                Item.UserProperties.Remove(Data)
                Item.Saved = False
            End SyncLock
        End Sub
    End Class

    ''' <summary>Reads and writes MAPI properties by DASL name ("http://schemas.microsoft.com/mapi/proptag/0x...").</summary>
    Public Class PropertyAccessor
        Private ReadOnly P As Profile
        Private ReadOnly Reader As Func(Of Integer, Object)
        Private ReadOnly Writer As Action(Of Integer, Object)

        Friend Sub New(p As Profile, reader As Func(Of Integer, Object), writer As Action(Of Integer, Object))
            Me.P = p
            Me.Reader = reader
            Me.Writer = writer
        End Sub

        ''' <summary>Fails for a property that is not there, as Outlook does.</summary>
        Public Function GetProperty(SchemaName As String) As Object
            Dim v As Object
            SyncLock P.Sync
                v = Reader(TagOf(SchemaName))
            End SyncLock
            If v Is Nothing Then Throw New COMException("The property """ & SchemaName & """ is unknown or cannot be found.", &H8004010F)
            Return v
        End Function

        Public Sub SetProperty(SchemaName As String, Value As Object)
            SyncLock P.Sync
                Writer(TagOf(SchemaName), Value)
            End SyncLock
        End Sub

        Public Sub DeleteProperty(SchemaName As String)
            SetProperty(SchemaName, Nothing)
        End Sub
    End Class
End Namespace

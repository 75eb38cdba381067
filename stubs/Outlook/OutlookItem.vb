' Stand-in for Outlook's object model (Microsoft.Office.Interop.Outlook), not the real interop: MailItem and
' its recipients, address entries, attachments, user properties and PropertyAccessor, over the stored items
' of OutlookStandIn (Item.vb). Redemption's RDOMail shows the same stored item; what both show alike is in
' OutlookStandIn.ItemView (Views.vb).
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports OutlookStandIn

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>A mail item. There is one MailItem per stored item, so events hooked on it are raised by the host.</summary>
    Public Class MailItem
        Inherits ItemView
        Public Event BeforeAttachmentOpen(Attachment As Attachment, ByRef Cancel As Boolean)
        Private InspectorObject As Inspector

        Friend Sub New(data As ItemData)
            MyBase.New(data)
        End Sub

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

        ''' <summary>
        ''' Outlook gives olMail for every MailItem, because reports, appointments, contacts, tasks,
        ''' posts and notes come as other item objects; this stub gives every stored item a MailItem
        ''' and picks the class from the message class instead.
        ''' </summary>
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

        Public Property Sensitivity As OlSensitivity
            Get
                Return CType(Data.Sensitivity, OlSensitivity)
            End Get
            Set(value As OlSensitivity)
                Data.Sensitivity = value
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

        Public ReadOnly Property Saved As Boolean
            Get
                Return Data.Saved
            End Get
        End Property

        Public ReadOnly Property Size As Integer
            Get
                ' Outlook reports the item's stored size in bytes; this stub adds the character
                ' counts of Body and HTMLBody to the attachment byte lengths, so headers,
                ' recipients and other properties count for nothing.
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
                Dim f = Data.Location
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
            ' Modal is ignored in this stub, so the call never blocks; Outlook's Display(True)
            ' shows a modal inspector and returns only when it closes.
            GetInspector.Display()
        End Sub

        Public Sub Close(SaveMode As OlInspectorClose)
            GetInspector.Close(SaveMode)
        End Sub

        ''' <summary>Writes the item to a file in the stand-in's own .msg format (read back by RDOSession.GetMessageFromMsgFile
        ''' and Application.CreateItemFromTemplate), whatever the type.</summary>
        Public Sub SaveAs(Path As String, Optional Type As Object = Nothing)
            Data.WriteMsg(Path)
        End Sub

        ''' <summary>Outlook's Send: raises Application.ItemSend (Cancel stops it), needs resolvable recipients, closes the
        ''' inspector, then sends now (Sent Items, and copies into the profile's Inboxes that are among the recipients).</summary>
        Public Sub Send()
            If P.Application IsNot Nothing AndAlso P.Application.RaiseItemSend(Me) Then Return
            If Data.Deleted Then Return
            RequireRecipients(&H80004005, "There must be at least one name or contact group in the To, Cc, or Bcc box.",
                              Function(r) "Outlook does not recognize one or more names.")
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
                MoveInto(bin)
            End If
        End Sub

        ''' <summary>A saved duplicate in the same folder.</summary>
        Public Function Copy() As Object
            Return P.Change(Function()
                                Dim c = Data.Clone()
                                Dim f = Data.Location
                                f.Add(c)
                                c.Saved = True
                                P.Say("copied in " & f.Path & ": """ & c.Subject & """")
                                Return c.View
                            End Function)
        End Function

        ''' <summary>Moves the item and returns it (it has a new entry id there).</summary>
        Public Function Move(DestFldr As MAPIFolder) As Object
            Dim explorer = Data.Profile.Application?.ActiveExplorer()
            Dim inline As MailItem = If(explorer Is Nothing, Nothing, TryCast(explorer.ActiveInlineResponse, MailItem))
            If inline IsNot Nothing AndAlso inline.Data Is Data Then Throw New COMException("An item shown as an inline response cannot be moved.")
            If Data.Folder Is Nothing Then Data.Save()
            MoveInto(DestFldr.Data)
            ' This stub returns this same object, while Outlook returns a new item object for the
            ' moved item, so code that compares or keeps the old reference behaves differently.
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
                Dim st = If(d.Location IsNot Nothing, d.Location.Store, P.DefaultStore)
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
        Inherits RecipientList(Of Recipient)

        ''' <summary>Item by number or by name (a missing name fails).</summary>
        Friend Sub New(item As ItemData, list As List(Of RecipientData))
            MyBase.New(item, list, Function(r) New Recipient(item, list, r), Function(r) r.Name, "recipient")
        End Sub

        Public Function ResolveAll() As Boolean
            Return ResolveEach()
        End Function

        Friend Sub SetType(type As Integer, names As String)
            Mail.Edit(Sub()
                          List.RemoveAll(Function(r) r.Type = type)
                          For Each n In Profile.SplitNames(names)
                              List.Add(RecipientData.Make(Mail.Profile, n, type))
                          Next
                      End Sub)
        End Sub
    End Class

    Public Class Recipient
        Inherits RecipientView

        Friend Sub New(mail As ItemData, list As List(Of RecipientData), data As RecipientData)
            MyBase.New(mail, list, data)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Data.Name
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

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Dim d = Data
                Return New PropertyAccessor(Profile.Current, Function(t) d.GetProp(t), Sub(t, v) SetBag(d.Props, t, v))
            End Get
        End Property
    End Class

    Public Class AddressEntry
        Inherits DataView(Of AddressData)

        Friend Sub New(data As AddressData)
            MyBase.New(data)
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
        Inherits AttachmentList(Of Attachment)

        Friend Sub New(mail As MailItem)
            MyBase.New(mail.Data, Function(a) New Attachment(mail, a))
        End Sub

        ''' <summary>Attaches a file (path), bytes, or another item (as .msg).</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As Attachment
            ' Type and Position are ignored in this stub: a path is never attached by reference
            ' and no position is set, whereas Outlook uses both arguments.
            Return Attach(Source, DisplayName)
        End Function

        Public Sub Remove(Index As Integer)
            Item(Index).Delete()
        End Sub
    End Class

    Public Class Attachment
        Inherits AttachmentView
        Private ReadOnly Mail As MailItem

        Friend Sub New(mail As MailItem, data As AttachmentData)
            MyBase.New(data)
            Me.Mail = mail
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

        Public ReadOnly Property Type As OlAttachmentType
            Get
                Return CType(Data.Method, OlAttachmentType)
            End Get
        End Property

        Public Sub Delete()
            Mail.Data.Edit(Sub() Mail.Data.Attachments.Remove(Data))
        End Sub

        Public ReadOnly Property PropertyAccessor As PropertyAccessor
            Get
                Dim d = Data
                Return New PropertyAccessor(Mail.Data.Profile, Function(t) d.GetProp(t), Sub(t, v) d.SetProp(t, v))
            End Get
        End Property
    End Class

    Public Class UserProperties
        Inherits ViewList(Of UserProperty)
        Private ReadOnly Mail As ItemData

        ''' <summary>Item by number or by name (Nothing when there is none).</summary>
        Friend Sub New(item As ItemData)
            MyBase.New(item.Profile, Function() item.UserProperties.Select(Function(u) New UserProperty(item, u)), Function(u) u.Name)
            Mail = item
        End Sub

        ''' <summary>Adds a user property (an existing one of that name is returned); a Yes/No one starts as False.</summary>
        Public Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = Nothing, Optional DisplayFormat As Object = Nothing) As UserProperty
            ' AddToFolderFields and DisplayFormat are ignored in this stub, so no folder field is
            ' ever added and no format is kept, unlike Outlook.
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
            ' Custom is ignored in this stub; the search only matches names, ignoring case, among
            ' the item's user properties.
            Return Snapshot().FirstOrDefault(Function(x) String.Equals(x.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub Remove(Index As Integer)
            At(Index).Delete()
        End Sub
    End Class

    Public Class UserProperty
        Inherits DataView(Of UserPropertyData)
        Private ReadOnly Item As ItemData

        Friend Sub New(item As ItemData, data As UserPropertyData)
            MyBase.New(data)
            Me.Item = item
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
            Item.Edit(Sub() Item.UserProperties.Remove(Data))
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
    End Class
End Namespace

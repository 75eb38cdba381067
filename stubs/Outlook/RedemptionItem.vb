' Stand-in for Redemption (not the real library): RDOMail (a second view of the stored items Outlook's
' MailItem shows), its recipients and attachments, RDOEncryptedMessage, and the Safe* objects and MAPIUtils
' that work on Outlook's items.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports OutlookStandIn
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace Redemption

    ''' <summary>
    ''' Imitates Redemption's message-level objects over the stored ItemData that Outlook's MailItem
    ''' also shows. RDOMail, its recipients and its attachments read and write that data, mostly
    ''' through GetProp, SetProp and Edit, and by clearing Saved. SafeMailItem and MAPIUtils reach
    ''' the same ItemData through ItemOf, which accepts an Outlook item, an RDOMail or a
    ''' SafeMailItem. SafeCurrentUser reads Profile.Current rather than any session.
    ''' </summary>
    Public Interface IRDOMail
        Property Fields(PropTag As Object) As Object
    End Interface

    ''' <summary>A message; Data is the same stored item that Outlook's MailItem (Data.View) shows; what both show alike
    ''' is in OutlookStandIn.ItemView.</summary>
    Public Class RDOMail
        Inherits ItemView
        Implements IRDOMail

        Public Sub New(data As ItemData)
            MyBase.New(data)
        End Sub

        ''' <summary>A MAPI property by tag (or DASL name); Nothing when absent.</summary>
        Public Property Fields(PropTag As Object) As Object Implements IRDOMail.Fields
            Get
                Return Data.GetProp(PropTag)
            End Get
            Set(value As Object)
                Data.SetProp(PropTag, value)
            End Set
        End Property

        Public ReadOnly Property [To] As String
            Get
                Return CStr(Data.GetProp(PR_DISPLAY_TO))
            End Get
        End Property

        Public ReadOnly Property CC As String
            Get
                Return CStr(Data.GetProp(PR_DISPLAY_CC))
            End Get
        End Property

        Public ReadOnly Property BCC As String
            Get
                Return CStr(Data.GetProp(PR_DISPLAY_BCC))
            End Get
        End Property

        ''' <summary>Setting it copies the recipients of another message.</summary>
        Public Property Recipients As RDORecipients
            Get
                Return New RDORecipients(Data, Data.Recipients)
            End Get
            Set(value As RDORecipients)
                Call New RDORecipients(Data, Data.Recipients).CopyFrom(value)
            End Set
        End Property

        Public Property ReplyRecipients As RDORecipients
            Get
                Return New RDORecipients(Data, Data.ReplyRecipients)
            End Get
            Set(value As RDORecipients)
                Call New RDORecipients(Data, Data.ReplyRecipients).CopyFrom(value)
            End Set
        End Property

        Public ReadOnly Property Attachments As RDOAttachments
            Get
                Return New RDOAttachments(Me)
            End Get
        End Property

        ''' <summary>The account the message is sent with: the one set, else its store's.</summary>
        Public Property Account As RDOAccount
            Get
                Dim a = Data.AccountRef
                If a Is Nothing AndAlso Data.Location IsNot Nothing Then a = Data.Location.Store.Account
                Return If(a Is Nothing, Nothing, New RDOAccount(a))
            End Get
            Set(value As RDOAccount)
                Data.AccountRef = If(value Is Nothing, Nothing, value.Data)
                Data.Saved = False
            End Set
        End Property

        Public Property Sender As RDOAddressEntry
            Get
                Return If(Data.Sender Is Nothing, Nothing, New RDOAddressEntry(Data.Sender))
            End Get
            Set(value As RDOAddressEntry)
                Data.Sender = If(value Is Nothing, Nothing, value.Data)
                Data.Saved = False
            End Set
        End Property

        Public Property SentOnBehalfOfEmailAddress As String
            Get
                Return CStr(If(Data.GetProp(PR_SENT_REPRESENTING_EMAIL_ADDRESS), ""))
            End Get
            Set(value As String)
                Data.SetProp(PR_SENT_REPRESENTING_EMAIL_ADDRESS, value)
            End Set
        End Property

        ''' <summary>Where the message goes once sent (default: its account's Sent Items).</summary>
        Public Property SaveSentMessageFolder As RDOFolder
            Get
                Return If(Data.SaveSentFolder Is Nothing, Nothing, New RDOFolder(Data.SaveSentFolder))
            End Get
            Set(value As RDOFolder)
                Data.SaveSentFolder = If(value Is Nothing, Nothing, value.Data)
            End Set
        End Property

        Public Property ReceivedTime As Date
            Get
                Return Data.ReceivedTime
            End Get
            Set(value As Date)
                Data.ReceivedTime = value
            End Set
        End Property

        Public Property SentOn As Date
            Get
                Return Data.SentOn
            End Get
            Set(value As Date)
                Data.SentOn = value
            End Set
        End Property

        Public Property ConversationTopic As String
            Get
                Return CStr(Data.GetProp(PR_CONVERSATION_TOPIC))
            End Get
            Set(value As String)
                Data.SetProp(PR_CONVERSATION_TOPIC, value)
            End Set
        End Property

        ''' <summary>Hex text, as Redemption gives PR_CONVERSATION_INDEX.</summary>
        Public Property ConversationIndex As String
            Get
                Dim b = TryCast(Data.GetProp(PR_CONVERSATION_INDEX), Byte())
                Return If(b Is Nothing, "", BitConverter.ToString(b).Replace("-", ""))
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    Data.SetProp(PR_CONVERSATION_INDEX, Nothing)
                Else
                    Data.SetProp(PR_CONVERSATION_INDEX, Enumerable.Range(0, value.Length \ 2).Select(Function(i) Convert.ToByte(value.Substring(i * 2, 2), 16)).ToArray())
                End If
            End Set
        End Property

        Public Property Mileage As String
            Get
                Return Data.Mileage
            End Get
            Set(value As String)
                Data.Mileage = If(value, "")
            End Set
        End Property

        Public Property OriginatorDeliveryReportRequested As Boolean
            Get
                Return Equals(Data.GetProp(PR_ORIGINATOR_DELIVERY_REPORT_REQUESTED), True)
            End Get
            Set(value As Boolean)
                Data.SetProp(PR_ORIGINATOR_DELIVERY_REPORT_REQUESTED, value)
            End Set
        End Property

        Public Property ReadReceiptRequested As Boolean
            Get
                Return Equals(Data.GetProp(PR_READ_RECEIPT_REQUESTED), True)
            End Get
            Set(value As Boolean)
                Data.SetProp(PR_READ_RECEIPT_REQUESTED, value)
            End Set
        End Property

        Public Property Sensitivity As Integer
            Get
                Return Data.Sensitivity
            End Get
            Set(value As Integer)
                Data.Sensitivity = value
            End Set
        End Property

        Public ReadOnly Property Parent As RDOFolder
            Get
                Dim f = Data.Location
                Return If(f Is Nothing, Nothing, New RDOFolder(f))
            End Get
        End Property

        ''' <summary>Sends: from a POP3 or PST account the message waits in the Outbox until a send/receive (or Outlook's Send on
        ''' it); from any other account it goes now, as Outlook's Send does, without raising ItemSend.</summary>
        Public Sub Send()
            RequireRecipients(&H80040607, "The message has no recipients.", Function(r) "Unresolved recipient: " & r.Name)
            Dim acc = Data.SendingAccount()
            If acc IsNot Nothing AndAlso acc.QueuesInOutbox Then
                P.Change(Sub()
                             Data.Flags = Data.Flags Or ItemData.MSGFLAG_SUBMIT Or ItemData.MSGFLAG_UNSENT
                             Dim outbox = acc.Store.GetDefaultFolder(4)
                             If Data.Folder IsNot outbox Then Data.MoveTo(outbox)
                             Data.Saved = True
                             P.Say("queued in " & outbox.Path & ": """ & Data.Subject & """")
                         End Sub)
            Else
                P.Deliver(Data)
            End If
        End Sub

        ''' <summary>Deletes for good (Redemption does not move to Deleted Items).</summary>
        Public Sub Delete(Optional DeleteFlags As Object = Nothing)
            ' DeleteFlags is ignored, so every call removes the item for good, whereas
            ' Redemption's flags choose between soft deletion, hard deletion and a move to Deleted
            ' Items.
            Data.Remove()
        End Sub

        Public Function Move(DestFolder As RDOFolder) As RDOMail
            MoveInto(DestFolder.Data)
            Return Me
        End Function

        Public Sub MarkRead(SuppressReceipt As Boolean)
            ' SuppressReceipt is ignored and no read receipt is ever sent, whereas Redemption
            ' sends a requested read receipt unless it is suppressed.
            Data.UnRead = False
        End Sub

        ''' <summary>Shows the message in an Outlook inspector.</summary>
        Public Sub Display(Optional Modal As Object = Nothing, Optional ParentWnd As Object = Nothing)
            ' Modal and ParentWnd are ignored, so the inspector never opens modally or under the
            ' given window as Redemption's can.
            Data.View.Display()
        End Sub
    End Class

    ''' <summary>An S/MIME message read from a file: opaque (IPM.Note.SMIME) or clear-signed (IPM.Note.SMIME.MultipartSigned).</summary>
    Public Class RDOEncryptedMessage
        Inherits RDOMail

        Friend Sub New(data As ItemData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property EncryptionKind As rdoEncryptionKind
            Get
                If MessageClass.Equals("IPM.Note.SMIME.MultipartSigned", StringComparison.OrdinalIgnoreCase) Then Return rdoEncryptionKind.ecClearSigned
                Return rdoEncryptionKind.ecOpaqueSignedOrEncrypted
            End Get
        End Property

        ''' <summary>The content as a plain message (IPM.Note).</summary>
        Public Function GetDecryptedMessage() As RDOMail
            ' No cryptography takes place: the stored item is cloned and relabelled IPM.Note, so
            ' the body and attachments are whatever the file already held, while Redemption
            ' decrypts or verifies the message with the user's certificate.
            Dim it = Data.Clone()
            it.MessageClass = "IPM.Note"
            it.MsgFile = Data.MsgFile
            Return New RDOMail(it)
        End Function
    End Class

    Public Interface IRDORecipients
        Function ResolveAll(Optional ShowDialog As Object = Nothing, Optional ParentWndHandle As Object = Nothing) As Boolean
    End Interface

    Public Class RDORecipients
        Inherits RecipientList(Of RDORecipient)
        Implements IRDORecipients

        Friend Sub New(mail As ItemData, list As List(Of RecipientData))
            MyBase.New(mail, list, Function(r) New RDORecipient(mail, list, r))
        End Sub

        Public Sub Clear()
            Mail.Edit(Sub() List.Clear())
        End Sub

        Public Function ResolveAll(Optional ShowDialog As Object = Nothing, Optional ParentWndHandle As Object = Nothing) As Boolean Implements IRDORecipients.ResolveAll
            ' ShowDialog and ParentWndHandle are ignored, so no name-picking dialog is ever shown,
            ' unlike Redemption when ShowDialog is True.
            Return ResolveEach()
        End Function

        ''' <summary>Replaces the list with copies of another's (assigning a list to itself, as a ByRef copy-back does, changes nothing).</summary>
        Friend Sub CopyFrom(other As RDORecipients)
            If other.List Is List Then Return
            Mail.Edit(Sub()
                          Dim copies = other.List.Select(Function(r) r.Clone()).ToList()
                          List.Clear()
                          List.AddRange(copies)
                      End Sub)
        End Sub
    End Class

    Public Class RDORecipient
        Inherits RecipientView

        Friend Sub New(mail As ItemData, list As List(Of RecipientData), data As RecipientData)
            MyBase.New(mail, list, data)
        End Sub

        Public Property Name As String
            Get
                Return Data.Name
            End Get
            Set(value As String)
                Data.Name = value
                Data.Entry = Nothing
            End Set
        End Property

        ''' <summary>Nothing while unresolved.</summary>
        Public ReadOnly Property AddressEntry As RDOAddressEntry
            Get
                Return If(Data.Entry Is Nothing, Nothing, New RDOAddressEntry(Data.Entry))
            End Get
        End Property

        ''' <summary>PR_SMTP_ADDRESS, PR_ADDRTYPE, PR_EMAIL_ADDRESS, PR_DISPLAY_NAME, PR_RECIPIENT_TYPE or any set before.</summary>
        Public Property Fields(PropTag As Object) As Object
            Get
                Return Data.GetProp(TagOf(PropTag))
            End Get
            Set(value As Object)
                Data.Props(TagOf(PropTag)) = value
            End Set
        End Property

        Public Function Resolve(Optional ShowDialog As Object = Nothing, Optional ParentWndHandle As Object = Nothing) As Boolean
            ' ShowDialog is ignored, and names are resolved against Profile.Current rather than
            ' against the session the message was opened through, as Redemption does.
            Return Data.Resolve(Profile.Current)
        End Function
    End Class

    Public Interface IRDOAttachments
        Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As RDOAttachment
    End Interface

    Public Class RDOAttachments
        Inherits AttachmentList(Of RDOAttachment)
        Implements IRDOAttachments

        Friend Sub New(mail As RDOMail)
            MyBase.New(mail.Data, Function(a) New RDOAttachment(mail, a))
        End Sub

        ''' <summary>Attaches bytes (a Byte array), a file (path) or a message.</summary>
        Public Function Add(Source As Object, Optional Type As Object = Nothing, Optional Position As Object = Nothing, Optional DisplayName As Object = Nothing) As RDOAttachment Implements IRDOAttachments.Add
            ' Type, Position and the kind of attachment Redemption would build from them (by
            ' value, by reference, embedded) are ignored; only Source and DisplayName reach
            ' Attach.
            Return Attach(Source, DisplayName)
        End Function

        Public Sub Remove(Index As Integer)
            At(Index).Delete()
        End Sub
    End Class

    Public Interface IRDOAttachment
        Property Fields(PropTag As Object) As Object
    End Interface

    Public Class RDOAttachment
        Inherits AttachmentView
        Implements IRDOAttachment
        Private ReadOnly Mail As RDOMail

        Friend Sub New(mail As RDOMail, data As AttachmentData)
            MyBase.New(data)
            Me.Mail = mail
        End Sub

        Public ReadOnly Property Parent As RDOMail
            Get
                Return Mail
            End Get
        End Property

        Public Property FileName As String
            Get
                Return Data.FileName
            End Get
            Set(value As String)
                Data.FileName = value
                Mail.Data.Saved = False
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return Data.DisplayName
            End Get
            Set(value As String)
                Data.DisplayName = value
                Mail.Data.Saved = False
            End Set
        End Property

        ''' <summary>The attachment's bytes (a Byte array).</summary>
        Public ReadOnly Property AsArray As Object
            Get
                Return Data.Data.Clone()
            End Get
        End Property

        Public ReadOnly Property Type As Integer
            Get
                Return Data.Method
            End Get
        End Property

        Public Property Fields(PropTag As Object) As Object Implements IRDOAttachment.Fields
            Get
                SyncLock Mail.Data.Profile.Sync
                    Return Data.GetProp(TagOf(PropTag))
                End SyncLock
            End Get
            Set(value As Object)
                Mail.Data.Edit(Sub() Data.SetProp(TagOf(PropTag), value))
            End Set
        End Property

        Public Sub Delete()
            Mail.Data.Edit(Sub() Mail.Data.Attachments.Remove(Data))
        End Sub
    End Class

    Friend Module ItemLookup
        ''' <summary>The stored item behind an Outlook MailItem, an RDOMail or a SafeMailItem.</summary>
        Friend Function ItemOf(o As Object) As ItemData
            If TypeOf o Is ItemView Then Return CType(o, ItemView).Data
            If TypeOf o Is SafeMailItem Then Return ItemOf(CType(o, SafeMailItem).Item)
            Throw New COMException("Not a message: " & If(o Is Nothing, "Nothing", o.GetType().Name), &H80070057)
        End Function
    End Module

    ''' <summary>Redemption's safe wrapper of an Outlook item: set Item, then read it (attachments with bytes).</summary>
    Public Class SafeMailItem
        Public Property Item As Object

        Private ReadOnly Property Data As ItemData
            Get
                Return ItemOf(Item)
            End Get
        End Property

        Public ReadOnly Property Attachments As Attachments
            Get
                Return New Attachments(Data)
            End Get
        End Property

        Public ReadOnly Property Sensitivity As Integer
            Get
                Return Data.Sensitivity
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return Data.Subject
            End Get
        End Property

        Public ReadOnly Property Body As String
            Get
                Return Data.Body
            End Get
        End Property

        Public ReadOnly Property HTMLBody As String
            Get
                Return Data.HTMLBody
            End Get
        End Property

        Public ReadOnly Property SenderEmailAddress As String
            Get
                Return CStr(If(Data.GetProp(PR_SENDER_EMAIL_ADDRESS), ""))
            End Get
        End Property

        Public ReadOnly Property Fields(PropTag As Object) As Object
            Get
                Return Data.GetProp(PropTag)
            End Get
        End Property
    End Class

    Public Class Attachments
        Inherits AttachmentList(Of Attachment)

        Friend Sub New(mail As ItemData)
            MyBase.New(mail, Function(a) New Attachment(a))
        End Sub
    End Class

    Public Class Attachment
        Inherits AttachmentView

        Friend Sub New(data As AttachmentData)
            MyBase.New(data)
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return Data.FileName
            End Get
        End Property

        Public ReadOnly Property DisplayName As String
            Get
                Return Data.DisplayName
            End Get
        End Property

        ''' <summary>The attachment's bytes (a Byte array).</summary>
        Public ReadOnly Property AsArray As Object
            Get
                Return Data.Data.Clone()
            End Get
        End Property

        Public ReadOnly Property Fields(PropTag As Object) As Object
            Get
                Return Data.GetProp(TagOf(PropTag))
            End Get
        End Property
    End Class

    ''' <summary>The user of the current profile's default account (Profile.Current: there is no session argument).</summary>
    Public Class SafeCurrentUser
        Private ReadOnly Property User As AddressData
            Get
                Dim p = Profile.Current
                Dim a = If(p Is Nothing, Nothing, p.DefaultAccount)
                Return If(a Is Nothing, New AddressData With {.Name = "", .Address = "", .AddressType = "", .SmtpAddress = ""}, a.User)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return User.Name
            End Get
        End Property

        ''' <summary>The address (for Exchange: the X.500 one).</summary>
        Public ReadOnly Property Address As String
            Get
                Return User.Address
            End Get
        End Property

        Public ReadOnly Property SMTPAddress As String
            Get
                Return If(User.SmtpAddress, "")
            End Get
        End Property

        Public ReadOnly Property Type As String
            Get
                Return User.AddressType
            End Get
        End Property

        Public ReadOnly Property EntryID As String
            Get
                Return User.EntryID
            End Get
        End Property

        Public ReadOnly Property Fields(PropTag As Object) As Object
            Get
                Return User.GetProp(TagOf(PropTag))
            End Get
        End Property

        Public Sub Update()
        End Sub
    End Class

    ''' <summary>Redemption's wrapper of an Outlook Explorer (set Item).</summary>
    Public Class SafeExplorer
        Public Property Item As Object

        ''' <summary>Discards the inline response being written in the explorer.</summary>
        Public Sub ActiveInlineResponseDiscard()
            Dim e = CType(Item, Outlook.Explorer)
            e.ShowInlineResponse(Nothing)
        End Sub
    End Class

    ''' <summary>MAPI property access on Outlook items, RDOMail and SafeMailItem.</summary>
    Public Class MAPIUtils
        ''' <summary>Fails with MAPI_E_NOT_FOUND when the property is absent.</summary>
        Public Function HrGetOneProp(MAPIProp As Object, PropTag As Integer) As Object
            Dim v = ItemOf(MAPIProp).GetProp(PropTag)
            If v Is Nothing Then Throw Profile.NotFound("property 0x" & PropTag.ToString("X8"))
            Return v
        End Function

        ''' <summary>Writes a property (Nothing removes it); bSave saves the item.</summary>
        Public Sub HrSetOneProp(MAPIProp As Object, PropTag As Integer, Value As Object, Optional bSave As Boolean = True)
            Dim it = ItemOf(MAPIProp)
            it.SetProp(PropTag, Value)
            If bSave Then it.Save()
        End Sub

        ''' <summary>
        ''' Cleanup does nothing here, whereas Redemption's releases the MAPI session the utilities
        ''' object holds.
        ''' </summary>
        Public Sub Cleanup()
        End Sub
    End Class
End Namespace

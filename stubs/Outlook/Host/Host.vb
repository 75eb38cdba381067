' The Outlook stand-in host (not Outlook): it plays Outlook's part for the add-in. It loads bin/ralteRel.dll,
' creates ralteRel.Connect by its ProgId, connects it as Office does, loads its ribbons, and then does what an
' Outlook user does, one command at a time (Execute), printing what the add-in's calls change. Every method
' returns what it printed; tests use it in-process and read Profile directly.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Text
Imports Extensibility
Imports Microsoft.Office.Core
Imports OutlookStandIn
Imports Outlook = Microsoft.Office.Interop.Outlook

Namespace OutlookHost

    Public Class Host
        ''' <summary>The mail profile (accounts, stores, folders, items) the add-in works on.</summary>
        Public ReadOnly Property Profile As Profile
        Public ReadOnly Property Application As Outlook.Application
        ''' <summary>The COM add-in object given to OnConnection; the add-in sets its Object property to itself.</summary>
        Public ReadOnly Property AddIn As New COMAddIn With {.ProgId = "ralteRel.Connect", .Description = "selnemex Outlook AddIn"}
        ''' <summary>The ralteRel.Connect instance (Nothing before Start).</summary>
        Public ReadOnly Property Connect As Object
        ''' <summary>The ribbons by kind: "explorer", "read", "compose".</summary>
        Public ReadOnly Property Ribbons As New Dictionary(Of String, Ribbon)
        ''' <summary>Gets every line as it is printed (from any thread); the console sets it to write to standard output.</summary>
        Public Property Output As Action(Of String)
        Public ReadOnly Property Started As Boolean
        Public ReadOnly Property HasQuit As Boolean

        ''' <summary>
        ''' Only these three of Outlook's ribbon IDs are passed to GetCustomUI here, while Outlook
        ''' also asks for others, such as those of its appointment, contact and task inspectors, so
        ''' XML the add-in returns for any other ID is never requested or loaded.
        ''' </summary>
        Private Shared ReadOnly RibbonIDs As New Dictionary(Of String, String) From {
            {"explorer", "Microsoft.Outlook.Explorer"}, {"read", "Microsoft.Outlook.Mail.Read"}, {"compose", "Microsoft.Outlook.Mail.Compose"}}
        Private ReadOnly Gate As New Object
        Private Buffer As StringBuilder

        Public Sub New(Optional profile As Profile = Nothing)
            Me.Profile = If(profile, New Profile())
            Application = New Outlook.Application(Me.Profile)
            Me.Profile.Trace = Sub(line) Print("  ~ " & line)
            Application.InspectorShown = AddressOf InspectorShown
        End Sub

#Region "printing"
        Private Sub Print(line As String)
            SyncLock Gate
                If Buffer IsNot Nothing Then Buffer.AppendLine(line)
            End SyncLock
            Dim o = Output
            If o IsNot Nothing Then o(line)
        End Sub

        ''' <summary>Runs a command and returns what it printed; an exception is printed as "error: ...".</summary>
        Private Function Run(work As Action) As String
            Dim outer As Boolean
            SyncLock Gate
                outer = Buffer Is Nothing
                If outer Then Buffer = New StringBuilder
            End SyncLock
            Try
                work()
            Catch ex As Exception
                Dim e = If(TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                Print("error: " & e.Message)
            End Try
            If Not outer Then Return ""
            SyncLock Gate
                Dim text = Buffer.ToString()
                Buffer = Nothing
                Return text
            End SyncLock
        End Function
#End Region

#Region "profile set-up (before or after Start)"
        ''' <summary>Adds an account and its store. kind: exchange, delegate, archive, pop3, imap, pst or eas (or an AccountKind name).</summary>
        Public Function AddAccount(name As String, address As String, kind As String, Optional userName As String = Nothing) As String
            Return Run(Sub() Profile.AddAccount(name, address, ParseKind(kind), userName))
        End Function

        Public Shared Function ParseKind(kind As String) As AccountKind
            Select Case kind.ToLowerInvariant()
                Case "exchange", "primary" : Return AccountKind.ExchangePrimary
                Case "delegate" : Return AccountKind.ExchangeDelegate
                Case "archive" : Return AccountKind.ExchangeArchive
                Case "pop3", "pop" : Return AccountKind.POP3
                Case "imap" : Return AccountKind.IMAP
                Case "pst" : Return AccountKind.PST
                Case "eas", "activesync" : Return AccountKind.ActiveSync
            End Select
            Return CType([Enum].Parse(GetType(AccountKind), kind, True), AccountKind)
        End Function

        Public Function AddContact(name As String, address As String) As String
            Return Run(Sub()
                           Profile.AddContact(name, address)
                           Print("contact " & name & " <" & address & ">")
                       End Sub)
        End Function

        ''' <summary>A distribution list; members are addresses, "name &lt;address&gt;" or known names. Without an address
        ''' the group has no SMTP address of its own (a contact group), so the add-in must expand it.</summary>
        Public Function AddGroup(name As String, members As IEnumerable(Of String), Optional address As String = "") As String
            Return Run(Sub()
                           Dim g = Profile.AddGroup(name, members, address)
                           Print("group " & name & ": " & String.Join(", ", g.Members.Select(Function(m) m.Name & " <" & m.SmtpAddress & ">")))
                       End Sub)
        End Function

        ''' <summary>The account with this name or address.</summary>
        Public Function Account(key As String) As AccountData
            Dim s = Profile.FindStore(key)
            If s Is Nothing OrElse s.Account Is Nothing Then Throw New ArgumentException("No account " & key)
            Return s.Account
        End Function

        ''' <summary>A folder: "account/Inbox", "account/Sent Items/Sub", an account alone (its Inbox), or "." (the explorer's folder).</summary>
        Public Function Folder(spec As String) As FolderData
            If spec = "." OrElse spec = "" Then Return Application.ActiveExplorer().CurrentFolder.Data
            Dim f = Profile.FindFolder(spec)
            If f Is Nothing Then Throw New ArgumentException("No folder " & spec)
            Return f
        End Function

        ''' <summary>The item the user works on: the active window's (an inspector's item, or the explorer's inline response),
        ''' else the latest inspector's, else Nothing.</summary>
        Public ReadOnly Property ActiveItem As Outlook.MailItem
            Get
                Dim w = Application.ActiveWindow()
                Dim inline = TryCast(Application.ActiveExplorer().ActiveInlineResponse, Outlook.MailItem)
                If TypeOf w Is Outlook.Inspector Then Return CType(CType(w, Outlook.Inspector).CurrentItem, Outlook.MailItem)
                If inline IsNot Nothing Then Return inline
                Dim i = Application.ActiveInspector()
                Return If(i Is Nothing, Nothing, CType(i.CurrentItem, Outlook.MailItem))
            End Get
        End Property

        Private Function OpenItem() As Outlook.MailItem
            Dim m = ActiveItem
            If m Is Nothing Then Throw New InvalidOperationException("No item is open")
            Return m
        End Function
#End Region

#Region "start and quit"
        ''' <summary>Loads the add-in (bin/ralteRel.dll beside this program unless a path is given), creates ralteRel.Connect,
        ''' OnConnection, GetCustomUI for the three ribbons, the Explorer ribbon's onLoad, OnStartupComplete. The read and
        ''' compose ribbons get their onLoad when the first inspector of their kind opens, as in Outlook.</summary>
        Public Function Start(Optional addInPath As String = Nothing) As String
            Return Run(Sub()
                           If Started Then
                               Print("already started")
                               Return
                           End If
                           DialogAnswerer.Log = Sub(line) Print("  ! " & line)
                           DialogAnswerer.Start()
                           Dim asm = LoadAddIn(addInPath)
                           Print("loaded " & asm.GetName().Name & " " & asm.GetName().Version.ToString())
                           _Connect = CreateConnect(asm)
                           Dim custom As Array = New Object() {}
                           CType(Connect, IDTExtensibility2).OnConnection(Application, ext_ConnectMode.ext_cm_Startup, AddIn, custom)
                           Print("OnConnection done; add-in object " & If(AddIn.Object Is Nothing, "not set", "is " & AddIn.Object.GetType().FullName))
                           For Each kv In RibbonIDs
                               Dim xml = CType(Connect, IRibbonExtensibility).GetCustomUI(kv.Value)
                               Ribbons(kv.Key) = New Ribbon(kv.Key, kv.Value, xml, Connect)
                               Print("GetCustomUI(" & kv.Value & "): " & Ribbons(kv.Key).Controls().Count & " controls")
                           Next
                           _Started = True
                           LoadRibbon("explorer")
                           CType(Connect, IDTExtensibility2).OnStartupComplete(custom)
                           Print("OnStartupComplete done")
                       End Sub)
        End Function

        Private Shared Function LoadAddIn(path As String) As Assembly
            If path Is Nothing Then
                Dim loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = "ralteRel")
                If loaded IsNot Nothing Then Return loaded
                path = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(Host).Assembly.Location), "ralteRel.dll")
            End If
            Return Assembly.LoadFrom(path)
        End Function

        ''' <summary>CreateObject by ProgId; if the runtime cannot, the class carrying that ProgId in the loaded assembly.</summary>
        Private Shared Function CreateConnect(asm As Assembly) As Object
            Try
                Return CreateObject("ralteRel.Connect")
            Catch ex As Exception
                Dim t = asm.GetTypes().First(Function(x) x.GetCustomAttributes(GetType(Runtime.InteropServices.ProgIdAttribute), False).
                                                 Cast(Of Runtime.InteropServices.ProgIdAttribute)().Any(Function(p) p.Value = "ralteRel.Connect"))
                Return Activator.CreateInstance(t)
            End Try
        End Function

        Private Sub LoadRibbon(kind As String)
            Dim r As Ribbon = Nothing
            If Not Started OrElse Not Ribbons.TryGetValue(kind, r) OrElse r.Loaded Then Return
            Print(kind & " ribbon: " & r.Load())
        End Sub

        Private Sub InspectorShown(i As Outlook.Inspector)
            LoadRibbon(If(i.IsCompose, "compose", "read"))
        End Sub

        ''' <summary>Outlook closes: Application.Quit, OnBeginShutdown, OnDisconnection.</summary>
        Public Function Quit() As String
            Return Run(Sub()
                           If Not Started OrElse HasQuit Then
                               Print("not running")
                               Return
                           End If
                           _HasQuit = True
                           ' Quit always calls OnBeginShutdown and then OnDisconnection with
                           ' ext_dm_HostShutdown. With its default fast shutdown, Outlook skips
                           ' both when it exits, so code the add-in keeps in them runs here but
                           ' may not run under Outlook.
                           Application.RaiseQuit()
                           Dim custom As Array = New Object() {}
                           CType(Connect, IDTExtensibility2).OnBeginShutdown(custom)
                           CType(Connect, IDTExtensibility2).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom)
                           Print("Quit, OnBeginShutdown, OnDisconnection done")
                       End Sub)
        End Function
#End Region

#Region "what a user does"
        ''' <summary>Without a folder: every store and folder with its item count. With one: its items.</summary>
        Public Function List(Optional spec As String = Nothing) As String
            Return Run(Sub()
                           If String.IsNullOrEmpty(spec) Then
                               For Each s In Profile.Stores.ToList()
                                   Print(s.Name & " (" & s.Kind.ToString() & If(s.Account Is Nothing, "", ", " & s.Account.SmtpAddress) & ")")
                                   For Each f In s.AllFolders().Where(Function(x) x.Parent IsNot Nothing AndAlso x.Parent.Parent IsNot Nothing)
                                       Print("  " & f.Path.Substring(s.Name.Length + 1) & " (" & f.Items.Count & ")")
                                   Next
                               Next
                               Return
                           End If
                           Dim folder = Me.Folder(spec)
                           Dim items = folder.Snapshot()
                           Print(folder.Path & ": " & items.Count & " item(s)")
                           For i = 0 To items.Count - 1
                               Print(Describe(i + 1, items(i)))
                           Next
                       End Sub)
        End Function

        ''' <summary>One item as list prints it.</summary>
        Public Shared Function Describe(n As Integer, it As ItemData) As String
            Dim sb As New StringBuilder
            SyncLock it.Profile.Sync
                Dim who = Function(t As Integer) String.Join("; ", it.Recipients.Where(Function(r) r.Type = t).Select(Function(r) Recipient(r)))
                sb.Append("  " & n & ". """ & it.Subject & """")
                If it.Sender IsNot Nothing Then sb.Append(" from " & it.Sender.Name & If(String.IsNullOrEmpty(it.Sender.SmtpAddress) OrElse it.Sender.SmtpAddress = it.Sender.Name, "", " <" & it.Sender.SmtpAddress & ">"))
                sb.Append(" to " & who(1))
                If who(2) <> "" Then sb.Append(" cc " & who(2))
                If who(3) <> "" Then sb.Append(" bcc " & who(3))
                Dim flags As New List(Of String) From {it.MessageClass, If(it.Sent, If(it.UnRead, "unread", "read"), "draft")}
                If it.Sensitivity <> 0 Then flags.Add(CType(it.Sensitivity, Outlook.OlSensitivity).ToString().Substring(2).ToLowerInvariant())
                If it.Categories <> "" Then flags.Add("categories: " & it.Categories)
                If (it.Flags And ItemData.MSGFLAG_SUBMIT) <> 0 Then flags.Add("queued")
                For Each u In it.UserProperties
                    flags.Add(u.Name & "=" & CStr(u.Value))
                Next
                sb.Append(" [" & String.Join(", ", flags) & "]")
                sb.AppendLine()
                sb.Append("     body: " & Shorten(If(it.HTMLBody <> "", "(html) " & ItemData.HtmlToText(it.HTMLBody), it.Body)))
                For Each a In it.Attachments
                    sb.AppendLine()
                    sb.Append("     attachment: " & a.FileName & " (" & a.Data.Length & " bytes)")
                Next
            End SyncLock
            Return sb.ToString()
        End Function

        Private Shared Function Recipient(r As RecipientData) As String
            If r.Entry Is Nothing Then Return r.Name & " (unresolved)"
            If r.Entry.IsGroup Then Return r.Name & " (group: " & String.Join(", ", r.Entry.Members.Select(Function(m) m.SmtpAddress)) & ")"
            Return r.Name & If(r.Name = r.SmtpAddress OrElse r.SmtpAddress Is Nothing, "", " <" & r.SmtpAddress & ">")
        End Function

        Private Shared Function Shorten(s As String) As String
            s = If(s, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            Return If(s.Length > 100, s.Substring(0, 100) & "...", s)
        End Function

        ''' <summary>Shows a folder in the explorer with items n (1-based) selected; SelectionChange is raised.</summary>
        Public Function SelectItems(spec As String, ParamArray indexes() As Integer) As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim folder = Me.Folder(spec)
                           Dim items = folder.Snapshot()
                           Dim chosen = indexes.Select(Function(i) CObj(items(i - 1).View)).ToList()
                           Print("select " & folder.Path & ": " & String.Join(", ", indexes.Select(Function(i) i & " """ & items(i - 1).Subject & """")))
                           Application.ActiveExplorer().SelectItems(New Outlook.Folder(folder), chosen)
                       End Sub)
        End Function

        ''' <summary>Opens item n of a folder in an inspector (compose for a draft, read otherwise).</summary>
        Public Function Open(spec As String, index As Integer) As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim items = Me.Folder(spec).Snapshot()
                           items(index - 1).View.Display()
                       End Sub)
        End Function

        ''' <summary>Opens the first selected item.</summary>
        Public Function OpenSelected() As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim sel = Application.ActiveExplorer().Selection
                           If sel.Count = 0 Then Throw New InvalidOperationException("Nothing is selected")
                           CType(sel(1), Outlook.MailItem).Display()
                       End Sub)
        End Function

        ''' <summary>A new plain mail in a compose inspector (Outlook's New Email).</summary>
        Public Function NewMail() As String
            Return Run(Sub()
                           EnsureStarted()
                           CType(Application.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem).Display()
                       End Sub)
        End Function

        ''' <summary>Sets a field of the open item: to, cc, bcc, subject, body, html, account (name or address),
        ''' sensitivity (normal, personal, private, confidential) or categories.</summary>
        Public Function SetField(field As String, value As String) As String
            Return Run(Sub()
                           Dim m = OpenItem()
                           Select Case field.ToLowerInvariant()
                               Case "to" : m.To = value
                               Case "cc" : m.CC = value
                               Case "bcc" : m.BCC = value
                               Case "subject" : m.Subject = value
                               Case "body" : m.Body = value.Replace("\n", vbCrLf)
                               Case "html" : m.HTMLBody = value
                               Case "account"
                                   Dim a = Application.Session.Accounts.Cast(Of Outlook.Account)().First(Function(x) x.DisplayName = value OrElse x.SmtpAddress = value)
                                   m.SendUsingAccount = a
                                   m.Sender = a.CurrentUser.AddressEntry
                               Case "sensitivity" : m.Sensitivity = ParseSensitivity(value)
                               Case "categories", "category" : m.Categories = value
                               Case Else : Throw New ArgumentException("Unknown field " & field)
                           End Select
                           Print("set " & field.ToLowerInvariant() & " of """ & m.Subject & """")
                       End Sub)
        End Function

        Private Shared Function ParseSensitivity(value As String) As Outlook.OlSensitivity
            Dim n As Integer
            If Integer.TryParse(value, n) Then Return CType(n, Outlook.OlSensitivity)
            Return CType([Enum].Parse(GetType(Outlook.OlSensitivity), "ol" & value, True), Outlook.OlSensitivity)
        End Function

        Public Function Attach(path As String) As String
            Return Run(Sub()
                           Dim m = OpenItem()
                           Dim a = m.Attachments.Add(path)
                           Print("attached " & a.FileName & " (" & a.Size & " bytes) to """ & m.Subject & """")
                       End Sub)
        End Function

        Public Function Save() As String
            Return Run(Sub() OpenItem().Save())
        End Function

        ''' <summary>Closes the open item's inspector: mode "save" or "discard" (default).</summary>
        Public Function Close(Optional mode As String = "discard") As String
            Return Run(Sub()
                           Dim i = TryCast(Application.ActiveWindow(), Outlook.Inspector)
                           If i Is Nothing Then i = Application.ActiveInspector()
                           If i Is Nothing Then Throw New InvalidOperationException("No inspector is open")
                           i.Close(If(mode.ToLowerInvariant() = "save", Outlook.OlInspectorClose.olSave, Outlook.OlInspectorClose.olDiscard))
                       End Sub)
        End Function

        ''' <summary>Outlook's own Send on the open item (ItemSend is raised first).</summary>
        Public Function Send() As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim m = OpenItem()
                           Dim subject = m.Subject
                           m.Send()
                           Dim d = m.Data
                           Dim state = If(d.Deleted, "deleted", If(d.Folder Is Nothing, "not saved", "in " & d.Folder.Path))
                           Print("send """ & subject & """: " & If(d.Sent, "sent", "not sent") & ", " & state)
                       End Sub)
        End Function

        ''' <summary>Starts an inline response (reply, replyall or forward) to the selected item in the reading pane.</summary>
        Public Function InlineResponse(kind As String) As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim e = Application.ActiveExplorer()
                           If e.Selection.Count = 0 Then Throw New InvalidOperationException("Nothing is selected")
                           Dim m = CType(e.Selection(1), Outlook.MailItem)
                           Select Case kind.ToLowerInvariant()
                               Case "reply" : e.ShowInlineResponse(m.Reply())
                               Case "replyall" : e.ShowInlineResponse(m.ReplyAll())
                               Case "forward" : e.ShowInlineResponse(m.Forward())
                               Case Else : Throw New ArgumentException("inline reply|replyall|forward")
                           End Select
                       End Sub)
        End Function

        ''' <summary>A mail from someone else arrives in an account's Inbox; attachments are files (e.g. an .rgf).</summary>
        Public Function Receive(account As String, Optional from As String = "sender@example.com", Optional subject As String = "",
                                Optional body As String = "", Optional html As String = "", Optional [to] As String = Nothing,
                                Optional cc As String = Nothing, Optional attachments As IEnumerable(Of String) = Nothing,
                                Optional messageClass As String = "IPM.Note", Optional sensitivity As String = "normal",
                                Optional hidden As Boolean = False) As String
            Return Run(Sub()
                           Dim files = If(attachments, New String() {}).Select(Function(p) New KeyValuePair(Of String, Byte())(Path.GetFileName(p), File.ReadAllBytes(p))).ToList()
                           Profile.Receive(Me.Account(account), from, subject, body.Replace("\n", vbCrLf), html, [to], cc, files, messageClass,
                                           CInt(ParseSensitivity(sensitivity)), If(hidden, ItemData.MSGFLAG_ASSOCIATED, 0))
                       End Sub)
        End Function

        ''' <summary>Shows a ribbon (explorer, read or compose): each control's label, enabled, pressed, visible, tooltip,
        ''' supertip and image size through the add-in's callbacks. The control context is the explorer, or the
        ''' latest inspector of that kind.</summary>
        Public Function Ribbon(kind As String) As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim r = RibbonOf(kind)
                           LoadRibbon(r.Kind)
                           Print(r.Kind & " ribbon (" & r.RibbonID & "):")
                           Print(r.Describe(ContextOf(r.Kind)))
                       End Sub)
        End Function

        ''' <summary>Clicks a control: "id" (looked up in the open inspector's ribbon, then the explorer's) or "kind:id";
        ''' pressed for a toggle button or check box (default: the opposite of its state).</summary>
        Public Function Click(id As String, Optional pressed As Boolean? = Nothing) As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim kinds As New List(Of String)
                           If id.Contains(":") Then
                               kinds.Add(id.Substring(0, id.IndexOf(":"c)))
                               id = id.Substring(id.IndexOf(":"c) + 1)
                           Else
                               Dim i = Application.ActiveInspector()
                               If i IsNot Nothing Then kinds.Add(If(i.IsCompose, "compose", "read"))
                               kinds.AddRange({"explorer", "read", "compose"})
                           End If
                           Dim r = kinds.Select(Function(k) RibbonOf(k)).FirstOrDefault(Function(x) x.Find(id) IsNot Nothing)
                           If r Is Nothing Then Throw New ArgumentException("No control " & id)
                           LoadRibbon(r.Kind)
                           Print("click " & r.Kind & ":" & id)
                           Print(r.Click(id, ContextOf(r.Kind), pressed))
                       End Sub)
        End Function

        Private Function RibbonOf(kind As String) As Ribbon
            Dim r As Ribbon = Nothing
            If Not Ribbons.TryGetValue(kind.ToLowerInvariant(), r) Then Throw New ArgumentException("ribbon explorer|read|compose")
            Return r
        End Function

        Private Function ContextOf(kind As String) As Object
            If kind = "explorer" Then Return Application.ActiveExplorer()
            Dim all = Application.Inspectors.Cast(Of Outlook.Inspector)().ToList()
            Return all.LastOrDefault(Function(i) i.IsCompose = (kind = "compose"))
        End Function

        ''' <summary>Opens attachment n of the open item: BeforeAttachmentOpen is raised on it.</summary>
        Public Function OpenAttachment(index As Integer) As String
            Return Run(Sub()
                           Dim m = OpenItem()
                           Dim name = m.Attachments(index).FileName
                           Print("open attachment " & index & " (" & name & ") of """ & m.Subject & """")
                           Print(If(m.OpenAttachment(index), "attachment opened", "opening cancelled by the add-in"))
                       End Sub)
        End Function

        ''' <summary>Waits, pumping window messages, so the add-in's timers and dialogs run.</summary>
        Public Function Wait(seconds As Double) As String
            Return Run(Sub()
                           EnsureStarted()
                           Dim until = DateTime.Now.AddSeconds(seconds)
                           Do While DateTime.Now < until
                               System.Windows.Forms.Application.DoEvents()
                               Threading.Thread.Sleep(20)
                           Loop
                           Print("waited " & seconds & " s")
                       End Sub)
        End Function

        ''' <summary>Another program calls CreateSelnemexReply through the add-in object (late bound).</summary>
        Public Function Reply(subject As String, body As String, recipients As String) As String
            Return Run(Sub()
                           EnsureStarted()
                           If AddIn.Object Is Nothing Then Throw New InvalidOperationException("The add-in did not set its Object")
                           CallByName(AddIn.Object, "CreateSelnemexReply", CallType.Method, subject, body, recipients)
                           Print("CreateSelnemexReply done")
                       End Sub)
        End Function

        ''' <summary>Queues the answer for the next dialog (see DialogAnswerer.Enqueue).</summary>
        Public Function Answer(text As String) As String
            Return Run(Sub()
                           DialogAnswerer.Enqueue(text)
                           Print("answer queued: " & text)
                       End Sub)
        End Function

        Private Sub EnsureStarted()
            If Not Started Then Start()
        End Sub
#End Region

#Region "commands"
        ''' <summary>Runs one command line (see the console's usage) and returns what it printed, the command echoed first.</summary>
        Public Function Execute(line As String) As String
            Dim text = If(line, "").Trim()
            If text = "" OrElse text.StartsWith("#") Then Return ""
            Return Run(Sub()
                           Print("> " & text)
                           Dim words = Tokens(text)
                           Dim command = words(0).ToLowerInvariant()
                           Dim rest = If(text.Length > words(0).Length, text.Substring(words(0).Length).Trim(), "")
                           Dim args = words.Skip(1).ToList()
                           Select Case command
                               Case "account" : Need(args, 3) : AddAccount(args(0), args(1), args(2), If(args.Count > 3, String.Join(" ", args.Skip(3)), Nothing))
                               Case "contact" : Need(args, 2) : AddContact(args(0), args(1))
                               Case "group" : Need(args, 2) : AddGroup(args(0), OutlookStandIn.Profile.SplitNames(args(1)), If(args.Count > 2, args(2), ""))
                               Case "offline" : Profile.Offline = OnOff(args) : Print("offline " & Profile.Offline)
                               Case "hold" : Profile.HoldOutbox = OnOff(args) : Print("hold outbox " & Profile.HoldOutbox)
                               Case "start" : Start(If(args.Count > 0, args(0), Nothing))
                               Case "list" : List(Unquote(rest))
                               Case "select"
                                   Dim split = SplitIndexes(args)
                                   SelectItems(split.Item1, split.Item2)
                               Case "open"
                                   If rest.ToLowerInvariant() = "selected" Then
                                       OpenSelected()
                                   Else
                                       Dim split = SplitIndexes(args)
                                       If split.Item2.Length <> 1 Then Throw New ArgumentException("open <folder> <n>")
                                       Open(split.Item1, split.Item2(0))
                                   End If
                               Case "new" : NewMail()
                               Case "set" : Need(args, 1) : SetField(args(0), Unquote(rest.Substring(words(1).Length).Trim()))
                               Case "attach" : Attach(Unquote(rest))
                               Case "save" : Save()
                               Case "close" : Close(If(args.Count > 0, args(0), "discard"))
                               Case "send" : Send()
                               Case "inline" : Need(args, 1) : InlineResponse(args(0))
                               Case "receive" : ReceiveCommand(args)
                               Case "ribbon" : Ribbon(If(args.Count > 0, args(0), "explorer"))
                               Case "click" : Need(args, 1) : Click(args(0), If(args.Count > 1, CType(Boolean.Parse(args(1)), Boolean?), Nothing))
                               Case "openatt" : Need(args, 1) : OpenAttachment(CInt(args(0)))
                               Case "wait" : Wait(If(args.Count > 0, Double.Parse(args(0), Globalization.CultureInfo.InvariantCulture), 1))
                               Case "reply" : Need(args, 3) : Reply(args(0), args(1).Replace("\n", vbCrLf), args(2))
                               Case "answer" : Answer(Unquote(rest))
                               Case "quit" : Quit()
                               Case Else : Throw New ArgumentException("Unknown command " & words(0))
                           End Select
                       End Sub)
        End Function

        Private Sub ReceiveCommand(args As List(Of String))
            Need(args, 1)
            Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim files As New List(Of String)
            For Each a In args.Skip(1)
                Dim k = a.IndexOf("="c)
                If k < 1 Then Throw New ArgumentException("receive <account> key=value ...: " & a)
                If a.Substring(0, k).ToLowerInvariant() = "attach" Then files.Add(a.Substring(k + 1)) Else fields(a.Substring(0, k)) = a.Substring(k + 1)
            Next
            Dim f = Function(key As String, fallback As String) If(fields.ContainsKey(key), fields(key), fallback)
            Receive(args(0), f("from", "sender@example.com"), f("subject", ""), f("body", ""), f("html", ""), f("to", Nothing), f("cc", Nothing),
                    files, f("class", "IPM.Note"), f("sensitivity", "normal"), f("hidden", "0") <> "0")
        End Sub

        ''' <summary>Words of a command line; double quotes group words with spaces.</summary>
        Public Shared Function Tokens(line As String) As List(Of String)
            Dim result As New List(Of String), current As New StringBuilder, quoted = False, has = False
            For Each c In line
                If c = """"c Then
                    quoted = Not quoted
                    has = True
                ElseIf Char.IsWhiteSpace(c) AndAlso Not quoted Then
                    If has Then result.Add(current.ToString())
                    current.Clear()
                    has = False
                Else
                    current.Append(c)
                    has = True
                End If
            Next
            If has Then result.Add(current.ToString())
            Return result
        End Function

        Private Shared Function Unquote(s As String) As String
            s = s.Trim()
            If s.Length >= 2 AndAlso s.StartsWith("""") AndAlso s.EndsWith("""") Then Return s.Substring(1, s.Length - 2)
            Return s
        End Function

        ''' <summary>"folder words... n m" -> the folder and the trailing numbers (a lone number: the explorer's folder).</summary>
        Private Shared Function SplitIndexes(args As List(Of String)) As Tuple(Of String, Integer())
            Dim n = args.Count
            Dim dummy As Integer
            Do While n > 0 AndAlso Integer.TryParse(args(n - 1), dummy)
                n -= 1
            Loop
            Dim spec = If(n = 0, ".", String.Join(" ", args.Take(n)))
            Return Tuple.Create(spec, args.Skip(n).Select(Function(x) Integer.Parse(x)).ToArray())
        End Function

        Private Shared Sub Need(args As List(Of String), count As Integer)
            If args.Count < count Then Throw New ArgumentException("Missing arguments; see the usage")
        End Sub

        Private Shared Function OnOff(args As List(Of String)) As Boolean
            Return args.Count = 0 OrElse args(0).ToLowerInvariant() = "on" OrElse args(0) = "1" OrElse args(0).ToLowerInvariant() = "true"
        End Function
#End Region
    End Class
End Namespace

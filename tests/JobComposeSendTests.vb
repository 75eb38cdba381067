Imports System.Linq
Imports OutlookHost
Imports OutlookStandIn
Imports Xunit

''' <summary>
''' Each test starts the add-in in the simulated Outlook host through StartAs, drives ribbon buttons
''' and fields through Host, and then checks the resulting folders, dialogs and the shared queues on
''' ralteRel.Connect.
''' </summary>
Public Class JobComposeSendTests
    Inherits AddInTest

    <Fact>
    Public Sub LoadConnectsRibbonsAndStartsInboxObservers()
        ' Written before StartAs because the Inbox observers read AutoReconvert at startup; with
        ' it on, a protected arrival is queued for conversion.
        SaveSetting(APP, "Settings", "AutoReconvert", "1")
        StartAs("alice")

        ' The add-in's exposed object must be the very Connect instance the host loaded, so ribbon
        ' callbacks reach the same state.
        Assert.Same(Host.Connect, Host.AddIn.Object)
        Assert.NotNull(Host.Ribbons("explorer").Find("SelnemexMain"))
        Assert.NotNull(Host.Ribbons("read").Find("ConvertSelnemexInspector"))
        Assert.NotNull(Host.Ribbons("compose").Find("SendSelnemex"))
        ' MyRibbon holds the explorer ribbon's UI object, the same one the host registered for the
        ' explorer.
        Assert.Same(Host.Ribbons("explorer").UI, ralteRel.Connect.MyRibbon)

        ' The startup observes every store's Inbox: a protected mail arriving at Bob's is queued.
        Host.Receive("Bob", subject:="Protected", attachments:={TempFile("in.rgf", {1, 2, 3})})
        ' The queue is a 1-based collection holding entry IDs as Object, hence index 1 and CStr;
        ' the entry is the mail in Bob's Inbox, so a store other than the default one is observed
        ' too.
        Assert.Equal(Items("Bob/Inbox").Single().EntryID, CStr(ralteRel.Connect.selnemexToReconvert(1)))
    End Sub

    <Fact>
    Public Sub RibbonShowsGermanTextsAndFallsBackToEnglish()
        StartAs("alice")
        Try
            ' Host.Ribbon renders each control with the values returned by the add-in's get
            ' callbacks, so these strings reflect the loaded language table.
            ralteRel.modLanguage.LoadLanguage("DE")
            Dim german = Host.Ribbon("explorer")
            Assert.Contains("button NewMessage: label=""Neue geschützte Nachricht"" enabled=True visible=True tooltip=""Neue geschützte Nachricht"" image=", german)
            Assert.Contains("supertip=""Eine neue Nachricht schreiben, die geschützt gesendet wird."" image=32x32", german)
            Assert.Contains("button ConvertSelnemexMain: label=""Entschlüsseln"" enabled=False", german)
            ' With no ReminderDays stored, Reminder3 is the pressed toggle and Reminder1 is not.
            Assert.Contains("toggleButton Reminder3: label=""3 Tage"" enabled=True pressed=True", german)
            Assert.Contains("toggleButton Reminder1: label=""1 Tag"" enabled=True pressed=False", german)

            ' An unknown code such as XX yields the English texts.
            ralteRel.modLanguage.LoadLanguage("XX")
            Assert.Contains("button NewMessage: label=""New protected message""", Host.Ribbon("explorer"))
        Finally
            ' Restores the system language even when an assertion fails, so later tests see the
            ' usual texts.
            ralteRel.modLanguage.LoadLanguage(ralteRel.modCommon.GetOSLanguage())
        End Try
    End Sub

    <Fact>
    Public Sub NewMessageSendsFromTheAccountOfTheCurrentFolder()
        StartAs("alice")
        ' Only the folder is selected, no item; the new draft takes its account from that folder's
        ' store, not from the default Alice profile.
        Host.SelectItems("Bob/Inbox")
        Host.Click("NewMessage")

        Dim draft = Host.ActiveItem
        ' The SendAsSelnemex user property is the mark that makes a draft go out protected.
        Assert.True(CBool(draft.UserProperties.Find("SendAsSelnemex").Value))
        Assert.Equal("bob@b.example", draft.SendUsingAccount.SmtpAddress)
        Assert.Equal("Bob Builder", draft.Sender.Name)

        Host.SetField("to", "alice@a.example")
        Host.SetField("subject", "From Bob")
        Host.Click("compose:SendSelnemex")
        Assert.Equal("From Bob", Items("Bob/Sent Items").Single().Subject)
        Assert.Equal("bob@b.example", Items("Alice/Inbox").Single().Sender.SmtpAddress)
        Assert.Empty(Items("Alice/Sent Items"))
    End Sub

    <Fact>
    Public Sub SendProtectedKeepsOriginalInExtraSentFolder()
        ' KeepOriginal on: besides the protected carrier, a clear copy of the message is kept.
        SaveSetting(APP, "Settings", "KeepOriginal", "1")
        StartAs("alice")
        ComposeProtected("bob@b.example", "Plan", "Secret body")

        Assert.EndsWith(".rgf", Items("Bob/Inbox").Single().Attachments.Single().FileName)
        Assert.Equal("Plan", Items("Alice/Sent Items").Single().Subject)
        ' The clear original lives in a "selnemex sent" subfolder of Sent Items with " (original)"
        ' appended to its subject; the carrier in Sent Items keeps the plain subject.
        Dim original = Items("Alice/Sent Items/selnemex sent").Single()
        Assert.Equal("Plan (original)", original.Subject)
        Assert.Equal("Secret body", original.Body)
        ' After a protected send the draft is removed and its compose window closed.
        Assert.Empty(Items("Alice/Drafts"))
        Assert.Null(Host.ActiveItem)
    End Sub

    <Fact>
    Public Sub DenyKeepOriginalPolicyDeletesTheOriginalDespiteTheSetting()
        ' The policy is set alongside an enabled KeepOriginal setting to show that the policy
        ' wins.
        Policy("DenyKeepOriginal", "1")
        SaveSetting(APP, "Settings", "KeepOriginal", "1")
        StartAs("alice")
        ComposeProtected("bob@b.example", "Plan", "Secret body")

        Assert.Single(Items("Bob/Inbox"))
        Assert.Empty(Items("Alice/Drafts"))
        ' No subfolder exists under Sent Items, so the original was neither kept nor given a
        ' folder.
        Assert.Null(Host.Folder("Alice/Sent Items").Folders.FirstOrDefault())
    End Sub

    <Fact>
    Public Sub SendProtectedRefusesBccNoRecipientsBlankSubjectAndRgf()
        StartAs("alice")
        ' Each of the four sends below fixes the previous refusal and introduces the next one, so
        ' each check is reached once, in order.
        Host.Click("SelnemexMain")
        Host.SetField("to", "bob@b.example")
        Host.SetField("bcc", "carol@c.example")
        Host.SetField("subject", "Plan")
        Host.Click("compose:SendSelnemex")
        Host.SetField("bcc", "")
        ' A subject made of blanks only counts as empty.
        Host.SetField("subject", "   ")
        Host.Click("compose:SendSelnemex")
        Host.SetField("to", "")
        Host.SetField("subject", "Plan")
        Host.Click("compose:SendSelnemex")
        Host.SetField("to", "bob@b.example")
        ' The attachment is refused by its .rgf name; its content is arbitrary bytes.
        Host.Attach(TempFile("old.rgf", {1, 2, 3}))
        Host.Click("compose:SendSelnemex")

        ' An empty recipient list is refused by LoadMail (LG 51) before CheckPrerequisites' LG 33.

        Assert.Equal({"selnemex Outlook AddIn|Protected messages can not be sent to BCC recipients. Please remove the BCC recipients.",
                      "selnemex Outlook AddIn|Please enter a subject.",
                      "selnemex error|No valid recipient address was found.",
                      "selnemex Outlook AddIn|The file old.rgf is already protected and can not be sent within a protected message."},
                     DialogAnswerer.Shown)
        ' None of the refused attempts sent anything; the draft stays saved with its last subject.
        Assert.Empty(Items("Bob/Inbox"))
        Assert.Empty(Items("Alice/Sent Items"))
        Assert.Equal("Plan", Items("Alice/Drafts").Single().Subject)
    End Sub

    <Fact>
    Public Sub OutlookSendConvertsMarkedMailOnly()
        StartAs("alice")
        Host.Click("SelnemexMain")
        Host.SetField("to", "bob@b.example")
        Host.SetField("subject", "Marked")
        Host.SetField("body", "Secret")
        ' Host.Send is Outlook's own send, not the add-in's button; the add-in converts a draft
        ' sent this way only when it carries the mark.
        Host.Send()
        ' A new mail without the mark, sent the same way, must pass unchanged.
        Host.NewMail()
        Host.SetField("to", "bob@b.example")
        Host.SetField("subject", "Plain")
        Host.SetField("body", "Hello")
        Host.Send()

        Dim inbox = Items("Bob/Inbox")
        Assert.EndsWith(".rgf", inbox.Single(Function(i) i.Subject = "Marked").Attachments.Single().FileName)
        Dim plain = inbox.Single(Function(i) i.Subject = "Plain")
        Assert.Equal("Hello", plain.Body)
        Assert.Empty(plain.Attachments)
        ' Neither the converted draft nor anything else is left in Drafts or Deleted Items.
        Assert.Empty(Items("Alice/Drafts"))
        Assert.Empty(Items("Alice/Deleted Items"))
    End Sub

    <Fact>
    Public Sub InlineResponseIsSentProtected()
        StartAs("alice")
        Host.Receive("Alice", from:="bob@b.example", subject:="Question", body:="?")
        Host.SelectItems("Alice/Inbox", 1)
        ' Opens a reply inside the reading pane instead of a separate window.
        Host.InlineResponse("reply")
        Host.SetField("body", "Answer")
        Host.Click("ResponseSendSelnemex")

        Assert.EndsWith(".rgf", Items("Bob/Inbox").Single(Function(i) i.Subject = "RE: Question").Attachments.Single().FileName)
        ' The inline response is closed once the protected reply is sent.
        Assert.Null(Host.Application.ActiveExplorer().ActiveInlineResponse)
        Assert.Empty(Items("Alice/Drafts"))
    End Sub

    <Fact>
    Public Sub ReplyReplyAllForwardMakeMarkedDraftsAndEmptyOnesAreCleanedUp()
        StartAs("alice")
        Host.Receive("Alice", from:="bob@b.example", subject:="Q", body:="?", cc:="carol@c.example")
        Host.SelectItems("Alice/Inbox", 1)
        ' Each tuple holds the explorer button, the expected subject and the expected To and CC
        ' joined by "|"; the forward has neither, giving "|".
        For Each c In {("ReplySelnemex", "RE: Q", "Bob Builder|"), ("ReplyAllSelnemex", "RE: Q", "Bob Builder|carol@c.example"), ("ForwardSelnemex", "FW: Q", "|")}
            Host.Click("explorer:" & c.Item1)
            Dim draft = Host.ActiveItem
            Assert.Equal(c.Item2, draft.Subject)
            ' Reply addresses the sender by display name; Reply All adds the original CC address.
            Assert.Equal(c.Item3, draft.To & "|" & draft.CC)
            Assert.True(CBool(draft.UserProperties.Find("SendAsSelnemex").Value))
            ' Each draft is saved at once, so it already has an entry ID in Drafts.
            Assert.Contains(draft.EntryID, Items("Alice/Drafts").Select(Function(i) i.EntryID))
            ' The newest draft is the last entry of the 1-based cleanup queue, at index Count.
            Assert.Equal(draft.EntryID, CStr(ralteRel.Connect.selnemexToCleanup(ralteRel.Connect.selnemexToCleanup.Count)))
        Next

        ' The user empties the forward and closes it; the timer removes it.
        Host.SetField("subject", "")
        Host.Close("save")
        ' Two seconds let the cleanup timer tick and delete the empty, closed draft, leaving the
        ' two replies.
        Host.Wait(2)
        Assert.Equal({"RE: Q", "RE: Q"}, Items("Alice/Drafts").Select(Function(i) i.Subject))
    End Sub

    <Fact>
    Public Sub RecipientsResolveGroupsToMembersAndRefuseUnknownNames()
        ' The group exists before the add-in starts, so the recipient check can expand it.
        Host.AddGroup("Team", {"bob@b.example", "carol@c.example"})
        StartAs("alice")
        ComposeProtected("Team", "For the team", "Hi")
        ' The container's clear header lists the group's members in the group's order,
        ' comma-separated.
        Assert.Equal("bob@b.example,carol@c.example", Header(Items("Bob/Inbox").Single(), "recipients"))

        ' An unresolvable name stops the send with an error dialog.
        ComposeProtected("Nobody Known", "Lost", "Hi")
        Assert.Equal("selnemex error|The recipient Nobody Known could not be resolved to an e-mail address.", Shown())
        ' Only the earlier team mail is in Sent Items; the refused one stays in Drafts.
        Assert.Single(Items("Alice/Sent Items"))
        Assert.Equal("Lost", Items("Alice/Drafts").Single().Subject)
    End Sub

    <Fact>
    Public Sub RecipientListsCompareWithoutOrder()
        ' Lists match as sets of addresses: order does not matter, but a different member or an
        ' extra address makes them differ.
        Assert.True(ralteRel.modCommon.recipientsTheSame("a@x.example,b@y.example", "b@y.example,a@x.example"))
        Assert.False(ralteRel.modCommon.recipientsTheSame("a@x.example,b@y.example", "a@x.example,c@z.example"))
        Assert.False(ralteRel.modCommon.recipientsTheSame("a@x.example", "a@x.example,b@y.example"))
    End Sub

    <Fact>
    Public Sub StoreChoiceSkipsIgnoredAndArchiveStoresAndFallsBackToDefault()
        ' Carol's only account is of the archive type.
        Host.AddAccount("Carol Archive", "carol@c.example", "archive", "Carol Cole")
        StartAs("alice")
        Assert.Equal("Bob", StoreFor("Bob Builder", "bob@b.example"))
        ' Carol's only store is an archive: never chosen, the default store is.
        Assert.Equal("Alice", StoreFor("Carol Cole", "carol@c.example"))
        ' The ignore setting holds the store name in capitals and still excludes the store named
        ' Bob.
        SaveSetting(APP, "Settings", "IgnoreStore", "BOB")
        Assert.Equal("Alice", StoreFor("Bob Builder", "bob@b.example"))
    End Sub

    <Fact>
    Public Sub SenderAddressPrefersSentOnBehalfThenAccountUser()
        StartAs("alice")
        Host.Click("SelnemexMain")
        Host.ActiveItem.PropertyAccessor.SetProperty("http://schemas.microsoft.com/mapi/proptag/0x0065001F", "boss@corp.example")
        Host.SetField("to", "carol@c.example")
        Host.SetField("subject", "On behalf")
        Host.Click("compose:SendSelnemex")
        Host.Click("SelnemexMain")
        ' Bob's account with Alice as the Sender: the account's user wins.
        Host.SetField("account", "Bob")
        ' The Sender points at Alice's address entry while the account is Bob's.
        Host.ActiveItem.Sender = Host.Application.Session.GetAddressEntryFromID(Host.Account("Alice").User.EntryID)
        Host.SetField("to", "carol@c.example")
        Host.SetField("subject", "Account")
        Host.Click("compose:SendSelnemex")

        ' The first mail went out through the default account, so its carrier is in Alice's Sent
        ' Items; the second went through Bob's.
        Assert.Equal("boss@corp.example", Header(Items("Alice/Sent Items").Single(), "sender"))
        Assert.Equal("bob@b.example", Header(Items("Bob/Sent Items").Single(), "sender"))
    End Sub

    <Fact>
    Public Sub CleanupKeepsDraftsStillOpenOrNotEmpty()
        StartAs("alice")
        Host.Receive("Alice", from:="bob@b.example", subject:="Q", body:="?")
        Host.SelectItems("Alice/Inbox", 1)
        Host.Click("ReplySelnemex")
        ' The reply is closed without saving, but its draft was saved at creation and, not being
        ' empty, must survive the cleanup.
        Host.Close("discard")
        ' The emptied forward stays open.
        Host.Click("ForwardSelnemex")
        Host.SetField("subject", "")
        ' Saving keeps the forward's window open; an open draft is not removed even when empty.
        Host.Save()
        Host.Wait(2)

        Assert.Equal({"RE: Q", ""}, Items("Alice/Drafts").Select(Function(i) i.Subject))
        ' The queue is non-generic, hence Cast; it holds only the still-open forward, the closed
        ' reply having been taken out.
        Assert.Equal(Host.ActiveItem.EntryID, CStr(ralteRel.Connect.selnemexToCleanup.Cast(Of Object)().Single()))
    End Sub

    ''' <summary>A line of the clear header of the carrier's .rgf container.</summary>
    Private Shared Function Header(carrier As ItemData, name As String) As String
        ' The whole single attachment is read as UTF-8 text and split at line feeds.
        Dim content = System.Text.Encoding.UTF8.GetString(carrier.Attachments.Single().Data)
        Return content.Split(ChrW(10)).First(Function(l) l.StartsWith(name & ": ")).Substring(name.Length + 2)
    End Function

    ''' <summary>
    ''' Asks the add-in's store choice directly, without sending, for a given original sender.
    ''' </summary>
    Private Shared Function StoreFor(senderName As String, senderAddress As String) As String
        Dim rdo As New ralteRel.classRDOFunctions
        ' The sender name and address are set on a logged-on instance before getRDOStore picks the
        ' store.
        rdo.Logon()
        rdo.OriginalSenderName = senderName
        rdo.OriginalSenderAddress = senderAddress
        Return rdo.getRDOStore().Name
    End Function
End Class

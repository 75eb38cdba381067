Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports OutlookStandIn
Imports OutlookHost
Imports Xunit

''' <summary>
''' Covers decrypting carriers by selection, read window, container opening and timer, the ribbon
''' state that follows the selection, settings and policies, the POP3 send queue and temp-file
''' removal.
''' </summary>
Public Class JobDecryptSettingsTests
    Inherits AddInTest

    ''' <summary>
    ''' Expected texts come from the add-in's own language table, so assertions hold for whichever
    ''' language is loaded.
    ''' </summary>
    Private Shared Function LG(id As Integer) As String
        Return ralteRel.modLanguage.LG(id)
    End Function

    ''' <summary>Alice sends protected mails to Bob; then the add-in is configured for Bob.</summary>
    Private Sub CarriersForBob(ParamArray subjects() As String)
        ' The carriers are created while the add-in runs as Alice; only afterwards is it
        ' configured for Bob, who can decrypt them.
        StartAs("alice")
        For Each s In subjects
            SendAliceToBob(s)
        Next
        Configure("bob")
    End Sub

    ''' <summary>The .rgf of a carrier written to a file, to be received again.</summary>
    Private Function ContainerFile(carrier As ItemData) As String
        ' Copies the carrier's only attachment to a temp file named copy.rgf so it can be attached
        ' to further mails.
        Return TempFile("copy.rgf", carrier.Attachments.Single().Data)
    End Function

    ''' <summary>The clear header of a carrier's .rgf container.</summary>
    Private Shared Function Header(carrier As ItemData) As String
        ' Only the attachment ending in .rgf is read; any other attachment on the carrier is
        ' ignored.
        Dim text = Encoding.UTF8.GetString(carrier.Attachments.Single(Function(a) a.FileName.EndsWith(".rgf")).Data)
        ' The clear header is the text before the first empty line; for "a: 1\nb: 2\n\nrest" it
        ' returns "a: 1\nb: 2".
        Return text.Substring(0, text.IndexOf(vbLf & vbLf))
    End Function

    ''' <summary>"id=True/False" for each explorer control, read through the add-in's get callbacks.</summary>
    Private Function Ribbon(what As String, ParamArray ids() As String) As String
        Dim text = Host.Ribbon("explorer")
        ' Per id, finds the line containing " id: " and takes the word after the first "what=" on
        ' it; with what "enabled", a line "button ReplySelnemex: label=... enabled=True" yields
        ' "ReplySelnemex=True". A missing control or attribute gives an empty value.
        Return String.Join(" ", ids.Select(Function(id) id & "=" &
            Regex.Match(text, "^.* " & id & ": .*?\b" & what & "=(\w+)", RegexOptions.Multiline).Groups(1).Value))
    End Function

    Private Function Buttons() As String
        ' The three controls whose enabled state follows the explorer selection.
        Return Ribbon("enabled", "ConvertSelnemexMain", "ReplySelnemex", "ForwardSelnemex")
    End Function

    Private Sub WaitUntil(condition As Func(Of Boolean), seconds As Double)
        ' Polls every 0.2 s until the condition holds or the time is up; a timeout just returns
        ' and the next assertion reports it.
        Dim until = Date.Now.AddSeconds(seconds)
        Do While Not condition() AndAlso Date.Now < until
            Host.Wait(0.2)
        Loop
    End Sub

    <Fact>
    Public Sub DecryptSelectedMailMakesPrivateCopyAndReopensIt()
        CarriersForBob("Plan")
        Dim carrier = Items("Bob/Inbox").Single()
        Host.SelectItems("Bob/Inbox", 1)
        ' Decrypts the selected carrier into a new mail beside it in the Inbox.
        Host.Click("ConvertSelnemexMain")

        Dim copy = Items("Bob/Inbox").Single(Function(i) i.Subject = "Plan " & LG(46))
        Assert.Equal(SecretBody, copy.Body)
        Assert.Equal(New Byte() {0, 1, 2, 250, 13, 10, 0, 42}, copy.Attachments.Single().Data)
        ' The copy is categorised and marked private, and keeps the carrier's received time, the
        ' value findDecryptedCopy compares.
        Assert.Equal("regimail", copy.Categories)
        Assert.Equal(CInt(Microsoft.Office.Interop.Outlook.OlSensitivity.olPrivate), copy.Sensitivity)
        Assert.Equal(carrier.ReceivedTime, copy.ReceivedTime)
        Host.Close()

        ' Clicking again opens the copy instead of decrypting once more.
        Host.SelectItems("Bob/Inbox", 1)
        Host.Click("ConvertSelnemexMain")
        ' Still two items: the existing copy was opened, not a second one made.
        Assert.Equal(2, Items("Bob/Inbox").Count)
        Assert.Equal(copy.Subject, Host.ActiveItem.Subject)
    End Sub

    <Fact>
    Public Sub DecryptSelectedMailRefusals()
        CarriersForBob("Plan")
        Dim rgf = ContainerFile(Items("Bob/Inbox").Single())
        ' The same container arrives in a mail marked private in Bob's store and in a mail to Bob
        ' in an eas account.
        Host.Receive("Bob", "alice@a.example", "Private", attachments:={rgf}, sensitivity:="private")
        Host.AddAccount("Phone", "bob@mobile.example", "eas")
        Host.Receive("Phone", "alice@a.example", "Synced", [to]:="bob@b.example", attachments:={rgf})

        ' Attempts in order: the private mail, the eas mail, no item selected, then as carol by
        ' selection, read window and container opening.
        Host.SelectItems("Bob/Inbox", 2)
        Host.Click("ConvertSelnemexMain")
        Host.SelectItems("Phone/Inbox", 1)
        Host.Click("ConvertSelnemexMain")
        Host.SelectItems("Bob/Inbox")
        Host.Click("ConvertSelnemexMain")
        ' From here the add-in runs as carol, so each attempt ends at the recipient check.
        Configure("carol")
        Host.SelectItems("Bob/Inbox", 1)
        Host.Click("ConvertSelnemexMain")
        ' The read window and the opened container end with the toolkit's text alone; the mail stays open.
        Host.Open("Bob/Inbox", 1)
        Host.Click("read:ConvertSelnemexInspector")
        ' Answers the LG(76) question shown when the container opens; Yes lets decryption go on to
        ' the recipient refusal.
        DialogAnswerer.Enqueue("Yes")
        ' OpenAttachment returns the container's output text, which ends with the cancellation
        ' line.
        Assert.EndsWith("opening cancelled by the add-in" & vbLf, Host.OpenAttachment(1))
        Assert.Equal("Plan", Host.ActiveItem.Subject)

        Dim texts = DialogAnswerer.Shown
        ' The first three refusals are the add-in's own messages, one per attempt, in the order
        ' 69, 72, 74.
        Assert.Equal({LG(69), LG(72), LG(74)}, texts.Take(3).Select(Function(t) t.Split("|"c)(1)))
        ' Message and description of error 25 are joined with a literal "\n\n", turned into CRLF
        ' and given Bob's address; only the part before the <provider> placeholder is compared.
        Dim notRecipient = (ralteRel.ErrorMessages_en.ErrorMessageMap(25) & "\n\n" & ralteRel.ErrorMessages_en.ErrorDescMap(25)).
            Replace("\n", vbCrLf).Replace("<emails>", "bob@b.example")
        For Each i In {3, 4, 6}
            ' Dialogs 3, 4 and 6 carry caption LG(8) and the not-a-recipient text; dialog 5 is the
            ' opening question.
            Assert.StartsWith(LG(8) & "|" & notRecipient.Substring(0, notRecipient.IndexOf("<provider>")), texts(i))
        Next
        Assert.Equal("selnemex Outlook AddIn|" & LG(76), texts(5))
        Assert.Equal(7, texts.Count)
        ' No attempt produced a decrypted copy in either Inbox.
        Assert.DoesNotContain(Items("Bob/Inbox").Concat(Items("Phone/Inbox")), Function(i) i.Subject.EndsWith(LG(46)))
        ' A refused decryption turns the check of arriving mail back on.
        Assert.False(ralteRel.Connect.selnemexDoNotCheckIncomming)
    End Sub

    <Fact>
    Public Sub DecryptOpenMailAndOnOpeningItsContainer()
        CarriersForBob("Plan", "Memo")
        Host.Open("Bob/Inbox", 1)
        Host.Click("read:ConvertSelnemexInspector")
        ' The read window's button decrypts the open carrier just as the explorer button does.
        Assert.Equal(SecretBody, Items("Bob/Inbox").Single(Function(i) i.Subject = "Plan " & LG(46)).Body)

        Host.Open("Bob/Inbox", 2)
        ' Answering No leaves the container undecrypted: still three items, the two carriers and
        ' Plan's copy.
        DialogAnswerer.Enqueue("No")
        Host.OpenAttachment(1)
        Assert.Equal("selnemex Outlook AddIn|" & LG(76), Shown())
        Assert.Equal(3, Items("Bob/Inbox").Count)

        DialogAnswerer.Enqueue("Yes")
        Host.OpenAttachment(1)
        ' With Yes the copy is made and becomes the active item; exactly one Memo copy exists.
        Assert.Equal("Memo " & LG(46), Host.ActiveItem.Subject)
        Assert.Single(Items("Bob/Inbox"), Function(i) i.Subject = "Memo " & LG(46))
    End Sub

    <Fact>
    Public Sub AutoDecryptRunsFiveSecondsAfterTheLastArrival()
        StartAs("alice")
        ' Set after starting as Alice but before Configure, so Bob's startup observers queue the
        ' arriving carrier.
        SaveSetting(APP, "Settings", "AutoReconvert", "1")
        SendAliceToBob("Auto")
        Configure("bob")
        Assert.Equal(Items("Bob/Inbox").Single().EntryID, ralteRel.Connect.selnemexToReconvert(1))

        ' At three seconds nothing is converted yet; the copy appears within the next five seconds
        ' and the queue is then empty.
        Host.Wait(3)
        Assert.Single(Items("Bob/Inbox"))
        WaitUntil(Function() Items("Bob/Inbox").Count = 2, 5)
        Assert.Equal(SecretBody, Items("Bob/Inbox").Single(Function(i) i.Subject = "Auto " & LG(46)).Body)
        Assert.Equal(0, ralteRel.Connect.selnemexToReconvert.Count)
    End Sub

    <Fact>
    Public Sub SelectingProtectedMailEnablesDecrypt()
        CarriersForBob("Plan")
        Host.Receive("Bob", "alice@a.example", "Plain")
        Host.SelectItems("Bob/Inbox", 1)
        ' A carrier enables all three buttons; a plain mail enables only Reply and Forward.
        Assert.Equal("ConvertSelnemexMain=True ReplySelnemex=True ForwardSelnemex=True", Buttons())
        Host.SelectItems("Bob/Inbox", 2)
        Assert.Equal("ConvertSelnemexMain=False ReplySelnemex=True ForwardSelnemex=True", Buttons())
        ' Selecting the protected mail again after two mails restores its state.
        Host.SelectItems("Bob/Inbox", 1)
        ' A two-item selection in between must not leave the buttons stuck; selecting the carrier
        ' alone restores them.
        Host.SelectItems("Bob/Inbox", 1, 2)
        Host.SelectItems("Bob/Inbox", 1)
        Assert.Equal("ConvertSelnemexMain=True ReplySelnemex=True ForwardSelnemex=True", Buttons())
    End Sub

    ' The same kind of mail (with an .rgf) where the buttons must stay off: several, S/MIME, Outbox, Drafts, non-mail folder.
    <Fact>
    Public Sub ButtonsStayOffOutsideTheInboxForSmimeAndForSeveralItems()
        StartAs("bob")
        ' Every mail below carries an .rgf attachment, so only the case itself turns the buttons
        ' off.
        Dim rgf = TempFile("x.rgf", Encoding.ASCII.GetBytes("RGF-STANDIN 1" & vbLf))
        For Each s In {"One", "Two", "Outbox", "Drafts", "Calendar"}
            Host.Receive("Bob", "alice@a.example", s, attachments:={rgf})
        Next
        Host.Receive("Bob", "alice@a.example", "Signed", attachments:={rgf}, messageClass:="IPM.Note.SMIME")
        ' After the moves the Inbox holds One, Two and Signed, so index 3 is the S/MIME mail.
        For Each f In {"Outbox", "Drafts", "Calendar"}
            Items("Bob/Inbox").Single(Function(i) i.Subject = f).MoveTo(Host.Folder("Bob/" & f))
        Next
        Const Off = "ConvertSelnemexMain=False ReplySelnemex=False ForwardSelnemex=False"

        Host.SelectItems("Bob/Inbox", 1, 2)
        Assert.Equal(Off, Buttons())
        Host.SelectItems("Bob/Inbox", 3)
        Assert.Equal(Off, Buttons())
        For Each f In {"Outbox", "Drafts", "Calendar"}
            Host.SelectItems("Bob/" & f, 1)
            Assert.Equal(Off, Buttons())
        Next
    End Sub

    <Fact>
    Public Sub SettingsTogglesAreStoredAndHandedToTheToolkit()
        StartAs("alice")
        ' Each reminder toggle stores its day count at once: Reminder4 means 5, Reminder6 10 and
        ' Reminder5 7; the last click leaves 7.
        For Each r In {("Reminder1", 1), ("Reminder2", 2), ("Reminder3", 3), ("Reminder4", 5), ("Reminder6", 10), ("Reminder5", 7)}
            Host.Click(r.Item1)
            Assert.Equal(CStr(r.Item2), GetSetting(APP, "Settings", "ReminderDays"))
        Next
        ' The queued OK answers the LG(62) message checked below.
        DialogAnswerer.Enqueue("OK")
        Host.Click("AutoReconvert")
        Host.Click("KeepOriginal")
        Host.Click("UseSenderInfo")

        Assert.Equal("selnemex Outlook AddIn|" & LG(62), Shown())
        ' UseSenderInfo ends at "0" after one click, so it was on before; AutoReconvert and
        ' KeepOriginal went to "1".
        Assert.Equal({"1", "1", "0"}, {"AutoReconvert", "KeepOriginal", "UseSenderInfo"}.Select(Function(n) GetSetting(APP, "Settings", n)))
        Assert.Equal("Reminder4=False Reminder5=True AutoReconvert=True KeepOriginal=True UseSenderInfo=False",
                     Ribbon("pressed", "Reminder4", "Reminder5", "AutoReconvert", "KeepOriginal", "UseSenderInfo"))

        SendAliceToBob("Days")
        Dim head = Header(Items("Bob/Inbox").Single())
        ' The last reminder choice, 7 days, reaches the container header.
        Assert.Contains(vbLf & "days: 7" & vbLf, head)
        ' With UseSenderInfo off the header has no sendername line.
        Assert.DoesNotContain("sendername:", head)
    End Sub

    <Fact>
    Public Sub AdminPoliciesOverrideTheUsersSettings()
        SaveSetting(APP, "Settings", "KeepOriginal", "1")
        SaveSetting(APP, "Settings", "ReminderDays", "10")
        Policy("DenyKeepOriginal", "1")
        Policy("DenyChangeAutoConvert", "1")
        Policy("SetAutoConvert", "1")
        Policy("DenyReminderSelection", "1")
        Policy("SetReminderDays", "4")
        Policy("DenyInvitations", "1")
        StartAs("alice")

        ' The refused click writes nothing, so the stored AutoReconvert stays empty while the
        ' ribbon shows the policy's forced value.
        Host.Click("AutoReconvert", False)
        Assert.StartsWith("selnemex Outlook AddIn|You are not allowed to change this setting", Shown())
        Assert.Equal("", GetSetting(APP, "Settings", "AutoReconvert"))
        ' KeepOriginal shows off despite the stored 1, and Reminder4 is pressed instead of the
        ' stored 10 days.
        Assert.Equal("Reminder4=True Reminder6=False AutoReconvert=True KeepOriginal=False",
                     Ribbon("pressed", "Reminder4", "Reminder6", "AutoReconvert", "KeepOriginal"))
        ' The denied controls are disabled, but AutoReconvert stays enabled; its change is refused
        ' by the message above instead.
        Assert.Equal("Reminder4=False KeepOriginal=False InviteUser=False AutoReconvert=True",
                     Ribbon("enabled", "Reminder4", "KeepOriginal", "InviteUser", "AutoReconvert"))

        SendAliceToBob("Forced")
        ' SetReminderDays 4 selected Reminder4, which stands for 5 days, so the header carries
        ' days: 5 rather than the user's 10.
        Assert.Contains(vbLf & "days: 5" & vbLf, Header(Items("Bob/Inbox").Single()))
    End Sub

    <Fact>
    Public Sub Pop3CarrierWaitsInOutboxUntilTheTimerSendsIt()
        Host.AddAccount("pop3", "pop@p.example", "pop3")
        StartAs("alice")
        Host.Execute("hold on")
        Host.Wait(1.5) ' a tick with an empty queue, so the next one sends
        ' Selecting the POP3 folder makes the protected mail go out through that account.
        Host.SelectItems("pop3/Inbox")
        ComposeProtected("bob@b.example", "Via POP", "Body")

        ' The carrier waits in the POP3 Outbox, its entry ID first in the 1-based send queue, and
        ' nothing is delivered yet.
        Dim waiting = Items("pop3/Outbox").Single()
        Assert.Equal(waiting.EntryID, ralteRel.Connect.selnemexToTriggerSend(1))
        Assert.Empty(Items("Bob/Inbox"))
        ' The timer sends it within three seconds, filing it in Sent Items and delivering the .rgf
        ' to Bob.
        WaitUntil(Function() Items("pop3/Outbox").Count = 0, 3)
        Assert.Equal("Via POP", Items("pop3/Sent Items").Single().Subject)
        Assert.EndsWith(".rgf", Items("Bob/Inbox").Single().Attachments.Single().FileName)
    End Sub

    <Fact>
    Public Sub QuitRemovesTemporaryFiles()
        StartAs("alice")
        Dim dir = Path.Combine(Path.GetTempPath(), "selnemex")
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        ' Files with these lower-case extensions, including one in a subfolder, must be deleted on
        ' quit.
        Dim gone = {"a.rgf", "b.msg", "c.exe", "d.msi", "sub/e.rgp"}.Select(Function(n) Path.Combine(dir, n)).ToList()
        ' An upper-case .RGF file and a .txt file stay, so upper-case extensions are not matched.
        Dim kept = {"f.RGF", "g.txt"}.Select(Function(n) Path.Combine(dir, n)).ToList()
        For Each f In gone.Concat(kept)
            File.WriteAllText(f, "x")
        Next

        Host.Quit()
        Assert.All(gone, Sub(f) Assert.False(File.Exists(f), f))
        Assert.All(kept, Sub(f) Assert.True(File.Exists(f), f))
        ' Removes the kept files so they do not affect later tests.
        kept.ForEach(Sub(f) File.Delete(f))
    End Sub

    ' findDecryptedCopy: a copy counts only within 3 s of the original and as "<subject> (...".
    <Fact>
    Public Sub DecryptedCopyIsFoundOnlyNearInTimeAndBySubject()
        StartAs("bob")
        Host.Receive("Bob", "alice@a.example", "Report")
        Host.Receive("Bob", "alice@a.example", "Report " & LG(46))
        Dim original = Items("Bob/Inbox")(0), copy = Items("Bob/Inbox")(1)
        Dim found = Function(seconds As Integer, subject As String)
                        ' Shifts the copy's received time from the original's by the given seconds
                        ' and sets its subject, then asks whether the original has a decrypted
                        ' copy.
                        copy.ReceivedTime = original.ReceivedTime.AddSeconds(seconds)
                        copy.Subject = subject
                        Return ralteRel.modSelnemexFunctions.findDecryptedCopy(original.View, False)
                    End Function

        ' Two seconds either way count, and the subject "Report (anything)" matches as well.
        Assert.True(found(2, "Report " & LG(46)))
        Assert.True(found(-2, "Report (anything)"))
        ' Ten seconds either way is rejected even with the right subject.
        Assert.False(found(10, "Report " & LG(46)))
        Assert.False(found(-10, "Report " & LG(46)))
        ' A different word before the parenthesis, or no parenthesis at all, is not a copy.
        Assert.False(found(0, "Reports " & LG(46)))
        Assert.False(found(0, "Report decrypted"))
        ' None of these lookups showed a dialog.
        Assert.Empty(DialogAnswerer.Shown)
    End Sub
End Class

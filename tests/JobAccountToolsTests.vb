Imports System.IO
Imports System.Net
Imports System.Text
Imports Microsoft.Win32
Imports OutlookHost
Imports ralteRel
Imports Xunit

''' <summary>
''' Each test drives the host through ribbon clicks and queued dialog answers, then checks the files
''' left in the add-in folder, the ribbon callbacks and the dialogs shown; the rules section calls
''' the add-in's helper modules directly.
''' </summary>
Public Class JobAccountToolsTests
    Inherits AddInTest

    ''' <summary>
    ''' The older client's settings file that the migration reads at start; WithMachineKey deletes
    ''' it after every use, so no test leaves one behind for the next.
    ''' </summary>
    Private Shared ReadOnly OldIni As String = Path.Combine(AppData, "selnemex", "selnemex_client.ini")
    ''' <summary>
    ''' Registry key under HKLM whose "regifykey" value WithMachineKey sets before the work and
    ''' removes after it.
    ''' </summary>
    Private Const Licensing As String = "SOFTWARE\Microsoft\MSLicensing\Parameters"
    ''' <summary>A DER certificate for "CN=Other Vendor Ltd, O=Other" (openssl req -x509, EC P-256).</summary>
    Private Const ForeignCertificate As String =
        "MIIBrTCCAVOgAwIBAgIUddHe5s1xMnqhVyLNf7fz4q4v1ZowCgYIKoZIzj0EAwIwKzEZMBcGA1UEAwwQT3RoZXIgVmVuZG9yIEx0ZDEOMAwGA1UECgwFT3RoZXIw" &
        "IBcNMjYxMjE2MDE1NzUzWhgPMjEyNjExMjIwMTU3NTNaMCsxGTAXBgNVBAMMEE90aGVyIFZlbmRvciBMdGQxDjAMBgNVBAoMBU90aGVyMFkwEwYHKoZIzj0CAQYI" &
        "KoZIzj0DAQcDQgAEz9l6Tc7DsjhO12APVeI89f1yXF3q+Ed0JDSCw+MAcfH+vGAlei96d8QRs+jDBqicViq/RToXMWpAf5n+XcfOk6NTMFEwHQYDVR0OBBYEFAN7" &
        "WDQBeHuHYT4GRAXtPMOdDhYcMB8GA1UdIwQYMBaAFAN7WDQBeHuHYT4GRAXtPMOdDhYcMA8GA1UdEwEB/wQFMAMBAf8wCgYIKoZIzj0EAwIDSAAwRQIhAJyN5SPV" &
        "FbhCbdqWpZqJdWS2K2ZV6FCUJz8DyoQFQLkhAiBhUQnu7QTNpkjA19wjjssGy1rL+ydbTg3f3wnbv5EodA=="
    ''' <summary>A DER certificate for "CN=selnemex GmbH, O=selnemex" that signs itself, so no trusted root vouches for it.</summary>
    Private Const SelfSignedVendorCertificate As String =
        "MIIBrjCCAVOgAwIBAgIUFJkf7zgXe5fZZ1pUXBH3MOX7vEUwCgYIKoZIzj0EAwIwKzERMA8GA1UECgwIc2VsbmVtZXgxFjAUBgNVBAMMDXNlbG5lbWV4IEdtYkgwIB" &
        "cNMjYxMjE2MDU0MjE2WhgPMjEyNjExMjIwNTQyMTZaMCsxETAPBgNVBAoMCHNlbG5lbWV4MRYwFAYDVQQDDA1zZWxuZW1leCBHbWJIMFkwEwYHKoZIzj0CAQYIKoZI" &
        "zj0DAQcDQgAEW8cy0D78a0W6z3goPcdBJZc+p/V6cJMLgJXoaZ1widdSwZ4yG2IwfVlTO9hNctqIHoXGKjIGBFzlPc/+OmO0taNTMFEwHQYDVR0OBBYEFCstIusIc5" &
        "0aDNLS+HAM3cJbKfAuMB8GA1UdIwQYMBaAFCstIusIc50aDNLS+HAM3cJbKfAuMA8GA1UdEwEB/wQFMAMBAf8wCgYIKoZIzj0EAwIDSQAwRgIhAM2CVvlRUZU+sFtF" &
        "1lmsu84bn6czZVkZ+h4bheocbrhrAiEAq9BIWBQYsEKu0VV/hKOC7EjrpbUeoZUHo9Fzny/kFZs="

    ''' <summary>A setting file of the add-in folder, Nothing when absent.</summary>
    Private Shared Function Stored(key As String) As String
        ' The key is a bare file name in AddinFolder, the same folder Directory.GetFiles checks
        ' after a reset.
        Dim file = Path.Combine(AddinFolder, key)
        ' Returning Nothing for an absent file lets Assert.Null tell a removed setting apart from
        ' one stored as an empty file (the migration test expects "" for a missing password).
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), Nothing)
    End Function

    ''' <summary>What the explorer ribbon's callback (GetLabel, GetEnabled, GetPressed) gives for a control.</summary>
    Private Function Ribbon(callback As String, id As String) As Object
        ' A new RibbonControl for the active explorer is built on every call, so each check asks
        ' the callback afresh.
        Return Host.Ribbons("explorer").Invoke(callback, New RibbonControl(id, Host.Application.ActiveExplorer()))
    End Function

    ''' <summary>
    ''' The file holds a header line, then provider, login and password as key=value lines joined by
    ''' vbLf and encoded as UTF-8; the returned path is what the "file:" dialog answer hands to the
    ''' add-in.
    ''' </summary>
    Private Shared Function Identity(name As String, login As String, password As String) As String
        Return TempFile(name, Encoding.UTF8.GetBytes("RGF-STANDIN-IDENTITY 1" & vbLf & "provider=" & Provider & vbLf &
                                                     "login=" & login & vbLf & "password=" & password & vbLf))
    End Function

    ''' <summary>
    ''' Both the offer's url and the installer request start with this prefix, which the update test
    ''' registers with WebRequest.
    ''' </summary>
    Private Const UpdateServer As String = "https://pkgs.updates.example/"

    ''' <summary>Answers the update server's addresses with the files of the test folder, so no test reaches the network.</summary>
    Private Class UpdateServerOnThisMachine
        Implements IWebRequestCreate

        ''' <summary>
        ''' Maps the request path onto Root: a request for the prefix plus "setup.cer" reads
        ''' Root/setup.cer, written by TempFile.
        ''' </summary>
        Public Function Create(uri As Uri) As WebRequest Implements IWebRequestCreate.Create
            ' The leading "/" is trimmed because Path.Combine would otherwise treat the path as
            ' rooted and drop Root.
            Return WebRequest.Create(New Uri(Path.Combine(Root, uri.AbsolutePath.TrimStart("/"c))))
        End Function
    End Class

    ''' <summary>Runs work with the registry value that lets getMachineCode skip the volume query (kernel32, absent on Mono).</summary>
    Private Shared Sub WithMachineKey(work As Action)
        ' CreateSubKey opens the key or creates it when missing, so the value can be set on a
        ' fresh registry.
        Registry.LocalMachine.CreateSubKey(Licensing).SetValue("regifykey", "test-machine")
        Try
            work()
        Finally
            ' Runs even when work throws; DeleteValue with False does not fail when the value is
            ' already gone.
            Registry.LocalMachine.CreateSubKey(Licensing).DeleteValue("regifykey", False)
            File.Delete(OldIni)
        End Try
    End Sub

    ' ---- jobs ----

    <Fact>
    Public Sub UseIdentityInstallsAndAfterConfirmationRemovesTheIdentityFile()
        StartHost()
        ' "file:" plus a path answers the open-file dialog that the click shows.
        DialogAnswerer.Enqueue("file:" & Identity("carol.id", "carol", "pw-carol"))
        Host.Click("UseIdentity")
        ' The add-in keeps the chosen file's content as its "identity" setting; the header line
        ' shows it is the file written above.
        Assert.StartsWith("RGF-STANDIN-IDENTITY 1", Stored("identity"))
        ' The display name and mail address are not in the identity file, so the labels show the
        ' account the login returned.
        Assert.Equal("Carol Cole", Ribbon("GetLabel", "InfoName"))
        Assert.Equal("carol@c.example", Ribbon("GetLabel", "InfoMail"))
        Assert.True(CBool(Ribbon("GetPressed", "UseIdentity")))

        ' A second click on the pressed toggle asks for confirmation; "Yes" removes the identity,
        ' clears the labels and releases the toggle.
        DialogAnswerer.Enqueue("Yes")
        Host.Click("UseIdentity")
        Assert.Contains("selnemex Outlook AddIn|" & LG(63), Shown())
        Assert.Null(Stored("identity"))
        Assert.Equal("", Ribbon("GetLabel", "InfoName"))
        Assert.False(CBool(Ribbon("GetPressed", "UseIdentity")))
    End Sub

    <Fact>
    Public Sub RefusedIdentityFileShowsTheToolkitTextAndIsNotKept()
        ' The user configured at start must keep its stored login after the identity fails.
        StartAs("alice")
        ' A well-formed file whose login fails was already kept by the toolkit: the add-in removes it again.
        DialogAnswerer.Enqueue("file:" & Identity("wrong.id", "carol", "nope"))
        Host.Click("UseIdentity")
        ' The toolkit's own text follows the error caption LG(8) and ends in a CRLF.
        Assert.Contains(LG(8) & "|Invalid login or password." & vbCrLf, Shown())
        Assert.Null(Stored("identity"))
        Assert.Equal("alice", Stored("selnemexUser"))
    End Sub

    <Fact>
    Public Sub ResetConfigurationClearsTheAddinFolderOnlyWhenConfirmed()
        StartAs("alice")
        ' "No" leaves every file in place, and the completion message LG(78) never appears.
        DialogAnswerer.Enqueue("No")
        Host.Click("ResetSelnemex")
        Assert.Equal("alice", Stored("selnemexUser"))
        Assert.DoesNotContain(LG(78), Shown())

        DialogAnswerer.Enqueue("Yes")
        Host.Click("ResetSelnemex")
        ' Shown accumulates over both clicks: one confirmation prompt per click, then a single
        ' completion message after the confirmed one.
        Assert.Equal({"selnemex Outlook AddIn|" & LG(77), "selnemex Outlook AddIn|" & LG(77), "selnemex Outlook AddIn|" & LG(78)}, DialogAnswerer.Shown)
        ' Empty means every file goes, including those the configured start wrote.
        Assert.Empty(Directory.GetFiles(AddinFolder))
    End Sub

    <Fact>
    Public Sub ProxySettingsAreKeptAndShownAgain()
        StartAs("alice")
        ' A "form:" answer fills the named text boxes with the given values, separated by ";", and
        ' ends by pressing OK.
        DialogAnswerer.Enqueue("form:txtProxy=proxy.example:8080;txtPacUrl=http://pac.example/proxy.pac;OK")
        Host.Click("SetProxy")
        Assert.Contains("form:" & LG(50), Shown())
        ' Each field is kept as a file of its own.
        Assert.Equal("proxy.example:8080", Stored("proxy"))
        Assert.Equal("http://pac.example/proxy.pac", Stored("pacUrl"))

        ' SetProxy builds a new context from the store; its dialog shows the values again, so OK alone keeps them.
        DialogAnswerer.Enqueue("form:OK")
        Host.Click("SetProxy")
        Assert.Equal("proxy.example:8080", Stored("proxy"))
        Assert.Equal("http://pac.example/proxy.pac", Stored("pacUrl"))
    End Sub

    <Fact>
    Public Sub InviteUserLogsInAndTriesToOpenTheInvitePage()
        StartAs("alice")
        ' No answer is queued: the click logs in with the configured account.
        Host.Click("InviteUser")
        ' The login succeeded (the toolkit cached the user) and the add-in went on to Process.Start(invite URL), which
        ' Mono 6.8 cannot do for a URL: its error is the last step that can be seen here.
        Assert.Contains("alice@a.example", Stored("userData"))
        Assert.Contains(LG(8) & "|Cannot find the specified file", Shown())
    End Sub

    <Fact>
    Public Sub InviteUserIsDeniedByPolicyAndNeedsAConfiguration()
        StartHost()
        ' Enabled by default; setting the policy value to "1" turns the button off on the next
        ' GetEnabled.
        Assert.True(CBool(Ribbon("GetEnabled", "InviteUser")))
        Policy("DenyInvitations", "1")
        Assert.False(CBool(Ribbon("GetEnabled", "InviteUser")))

        ' Without a configuration the toolkit's login error (code 2) is shown and nothing is opened.
        Host.Click("InviteUser")
        ' StartsWith, since the toolkit's text may go on after its first line.
        Assert.StartsWith(LG(8) & "|Missing parameters." & vbCrLf, Shown())
        ' Without a login the open step is never reached, so its error is absent.
        Assert.DoesNotContain("Cannot find the specified file", Shown())
    End Sub

    <Fact>
    Public Sub VersionInfoSwitchesDebugLoggingOnAndOff()
        StartHost()
        ' "Yes" answers the debugging prompt, which stores level 5 in the add-in's settings.
        DialogAnswerer.Enqueue("Yes")
        Host.Click("VersionInfo")
        Assert.Contains("Debugging|Do you want to turn on verbose selnemex AddIn debugging now?", Shown())
        Assert.Equal("5", GetSetting(APP, "Settings", "DebugLevel"))
        ' At level 5 every ribbon event is written to the log file.
        Host.Click("ResetSelnemex")
        Assert.Contains("Ribbon-Event: ResetSelnemex", File.ReadAllText(LogFile))

        ' With no answer queued, the second click sets the level back to 0.
        Host.Click("VersionInfo")
        Assert.Equal("0", GetSetting(APP, "Settings", "DebugLevel"))
        Dim logged = File.ReadAllText(LogFile)
        ' At level 0 a click must add nothing, so the log text stays equal to the copy read before
        ' it.
        Host.Click("ResetSelnemex")
        Assert.Equal(logged, File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub InfoMenuShowsTheAccountOfTheLastLogin()
        StartAs("alice")
        ' Starting the host does not log in, so the label is empty until sending a mail logs in.
        Assert.Equal("", Ribbon("GetLabel", "InfoName"))
        SendAliceToBob("Plan")
        Assert.Equal("Alice Example", Ribbon("GetLabel", "InfoName"))
        Assert.Equal("alice@a.example", Ribbon("GetLabel", "InfoMail"))
    End Sub

    <Fact>
    Public Sub CreateSelnemexReplyThroughTheAddinObjectDisplaysAProtectedMail()
        StartHost()
        ' Subject, body and a ";"-separated address list; the reply is opened in an inspector, not
        ' sent.
        Host.Reply("S", "B", "bob@b.example;carol@c.example")
        Dim shown = Host.Application.ActiveInspector()
        Assert.NotNull(shown)
        ' Data reaches the stored item behind the Outlook view, so the checks read the stored
        ' fields directly.
        Dim mail = CType(shown.CurrentItem, Microsoft.Office.Interop.Outlook.MailItem).Data
        Assert.Equal("S", mail.Subject)
        Assert.Equal("B", mail.Body)
        ' Each address in the list becomes one recipient, in the order given.
        Assert.Equal({"bob@b.example", "carol@c.example"}, mail.Recipients.Select(Function(r) r.SmtpAddress).ToArray())
        Assert.True(CBool(mail.UserProperties.Single(Function(p) p.Name = "SendAsSelnemex").Value))
    End Sub

    <Fact>
    Public Sub UpdateCheckOffersOnlyAHigherVersionAndRefusesAForeignSignature()
        StartHost()
        ' Every request under the prefix is now answered from Root, so the update check reads the
        ' update.json written below.
        WebRequest.RegisterPrefix(UpdateServer, New UpdateServerOnThisMachine)
        Dim json = Path.Combine(Root, "update.json")
        ' With no update.json there is no offer, and the check gives an empty string.
        File.Delete(json)
        Assert.Equal("", modCommon.NewAddInVersionAvailable())
        Dim offer = Function(version As String)
                        Dim entry = "[{""version"":""" & version & """,""url"":""" & UpdateServer & "setup.cer""}]"
                        ' The same entry goes under both the 32 and the 64 key, so the check finds
                        ' it whichever bitness the host reports.
                        File.WriteAllText(json, "{""OLClassicAddIn"":{""windows"":{""32"":" & entry & ",""64"":" & entry & "}}}")
                        Return modCommon.NewAddInVersionAvailable()
                    End Function
        ' An offer comes back as "version|url".
        Assert.Equal("99.0.0-0|" & UpdateServer & "setup.cer", offer("99.0.0-0"))
        ' An equal version gives no offer, so only a strictly higher one is offered.
        Assert.Equal("", offer(modCommon.getMyVersion()))

        ' The served installer now carries another vendor's certificate.
        TempFile("setup.cer", Convert.FromBase64String(ForeignCertificate))
        modCommon.InstallUpdate(UpdateServer & "setup.cer")
        ' The install is refused with the error dialog, and nothing else is shown.
        Assert.Equal({LG(8) & "|" & LG(84)}, DialogAnswerer.Shown)
        ' The vendor's name alone is not enough: the signer's chain must end at a trusted root.
        TempFile("setup.cer", Convert.FromBase64String(SelfSignedVendorCertificate))
        ' A certificate in the vendor's own name but signed by itself is refused the same way,
        ' adding a second identical dialog.
        modCommon.InstallUpdate(UpdateServer & "setup.cer")
        Assert.Equal({LG(8) & "|" & LG(84), LG(8) & "|" & LG(84)}, DialogAnswerer.Shown)
    End Sub

    <Fact>
    Public Sub OlderClientSettingsAreMigratedAtStart()
        File.WriteAllText(OldIni, "[selnemex]" & vbCrLf & "selnemexUsername=carol" & vbCrLf & "selnemexPassword=pw-carol" & vbCrLf &
                                  "selnemexServer=" & Provider & vbCrLf)
        ' StartHost runs inside WithMachineKey so that the migration at start can work out the
        ' machine code.
        WithMachineKey(AddressOf StartHost)
        Assert.Equal("carol", Stored("selnemexUser"))
        Assert.Equal("pw-carol", Stored("selnemexPass"))
        Assert.Equal(Provider, Stored("providerUrl"))
        ' keyTest is stored as exactly 64 uppercase hexadecimal digits.
        Assert.Matches("^[0-9A-F]{64}$", Stored("keyTest"))
        ' The migrated settings alone are enough for the toolkit to build a context and log in.
        Assert.True(SelnemexTkHelper.createSelnemexContext(True, True))
        Assert.Equal("Carol Cole", Ribbon("GetLabel", "InfoName"))
    End Sub

    <Fact>
    Public Sub ToolkitErrorsAreShownInTheUsersLanguage()
        ' Configure writes the settings without starting a host here; the wrong password makes the
        ' child's login fail.
        Configure("alice")
        File.WriteAllText(Path.Combine(AddinFolder, "selnemexPass"), "wrong")
        ' GetOSLanguage keeps its first answer for the process, so a German user is a host process of its own.
        Dim script = TempFile("german.txt", Encoding.UTF8.GetBytes("account Alice alice@a.example exchange" & vbLf & "start" & vbLf &
                                                                   "click InviteUser" & vbLf & "quit" & vbLf))
        ' The host executable beside the test assembly runs under mono, with the script path as
        ' its argument.
        Dim exe = Path.Combine(Path.GetDirectoryName(GetType(Host).Assembly.Location), "OutlookHost.exe")
        Dim start As New ProcessStartInfo("mono", """" & exe & """ """ & script & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
        ' LC_ALL would override LANG, so it is removed for the German locale to take effect.
        start.EnvironmentVariables.Remove("LC_ALL")
        start.EnvironmentVariables("LANG") = "de_DE.UTF-8"
        ' The child gets the test's APPDATA, so it reads the configuration written above.
        start.EnvironmentVariables("APPDATA") = AppData
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim output As String
        Using p = Process.Start(start)
            ' Reading starts before the wait, so the child cannot block on a full output pipe.
            Dim reading = p.StandardOutput.ReadToEndAsync()
            ' After 60 seconds the child is killed, and the next assert fails with its message.
            If Not p.WaitForExit(60000) Then p.Kill()
            Assert.True(p.HasExited AndAlso reading.Wait(5000), "the German host did not quit")
            output = reading.Result
        End Using
        ' Without an installed de_DE locale Mono writes non-ASCII characters to the console as "?".
        Assert.Matches("Dialog selnemex Fehler\|Ung[ü?]ltiger Login oder falsches Kennwort\.", output)
    End Sub

    ' ---- rules ----

    <Fact>
    Public Sub LanguageTextsReplacePlaceholdersThenCodes()
        ' Replacement pairs apply in order (%v to 2.0, Version to Release, add-in to tool\nkit);
        ' after that, codes in the whole text turn into CRLF, including the \n brought in by a
        ' replacement.
        modLanguage.LoadLanguage("EN")
        Assert.Equal("Release 2.0 of the tool" & vbCrLf & "kit is available. Do you want to install it now?",
                     LG(83, "%v", "2.0", "Version", "Release", "add-in", "tool\nkit"))
        ' "/c" is also a line-break code: "a/cb" becomes "a", CRLF, "b".
        Assert.Equal("The recipient a" & vbCrLf & "b could not be resolved to an e-mail address.", LG(52, "%s", "a/cb"))
        ' An unknown text number gives an empty string.
        Assert.Equal("", LG(100000))
    End Sub

    <Fact>
    Public Sub MailAddressRules()
        StartHost()
        Assert.Equal("bob@b.example", modCommon.CleanMail("Bob Builder [bob@b.example]"))
        Assert.Equal("bob@b.example", modCommon.CleanMail("Bob Builder <bob@b.example>"))
        Assert.Equal("bob@b.example", modCommon.CleanMail("Bob Builder (bob@b.example)"))
        Assert.Equal("bob@b.example", modCommon.CleanMail("Bob Builder (Sales) <bob@b.example>"))
        ' An unclosed parenthesis still yields the address, and no dialog is shown for it.
        Assert.Equal("bob@b.example", modCommon.CleanMail("Bob Builder (Sales <bob@b.example>"))
        Assert.Empty(DialogAnswerer.Shown)
        Assert.Equal("bob@b.example", modCommon.CleanMail("  bob@b.example "))

        ' Surrounding spaces and mixed case are accepted; a domain without a dot, a space inside,
        ' or Nothing are refused.
        Assert.True(modCommon.IsValidMailaddress(" Bob.Builder@B.Example "))
        Assert.False(modCommon.IsValidMailaddress("bob@b"))
        Assert.False(modCommon.IsValidMailaddress("bob builder@b.example"))
        Assert.False(modCommon.IsValidMailaddress(Nothing))

        ' A path ending in an address gives that address; one ending in a plain name gives an
        ' empty string.
        Assert.Equal("bob@b.example", modCommon.getCNEntry("/o=Org/ou=Exchange/cn=Recipients/CN=bob@b.example"))
        Assert.Equal("", modCommon.getCNEntry("/o=Org/ou=Exchange/cn=Recipients/cn=bob"))
    End Sub

    <Fact>
    Public Sub HtmlAndVersionRules()
        ' The "@..." suffix after a cid name is cut, the case of "cid:" is kept, and a link
        ' without a suffix is unchanged.
        Assert.Equal("<img src=""cid:image001.png""><img src=""CID:logo.gif""><img src=""cid:plain.png"">",
                     modCommon.FixImageLink("<img src=""cid:image001.png@01D9A1B2.C3D4E5F0""><img src=""CID:logo.gif@x""><img src=""cid:plain.png"">"))

        ' Parts compare as numbers, so 10 beats 9; "-" and "." separate alike, so "2.0-1" equals
        ' "2.0.1", and 10 beats 9 in the second part before the later parts count.
        Assert.Equal(1, modCommon.CompareVersions("1.2.3-10", "1.2.3-9"))
        Assert.Equal(0, modCommon.CompareVersions("2.0-1", "2.0.1"))
        Assert.Equal(-1, modCommon.CompareVersions("1.9.9-9", "1.10.0-0"))

        Dim ascii = New String("a"c, 60)
        ' The 60 ASCII characters pass unchanged; others become decimal entities, such as ü as
        ' &#252;.
        Assert.Equal(ascii & "Gr&#252;&#223;e caf&#233;", modCommon.HTMLEntityEncode(ascii & "Grüße café"))
        ' An entity is the character's Unicode number whatever the system's code page: a Russian name stays Russian, a character beyond U+FFFF is one entity.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' A Russian culture is set, then restored in Finally, so the other tests keep theirs.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("ru-RU")
        Try
            Assert.Equal("&#1046;&#1072;&#1085;&#1085;&#1072; M&#252;ller", modCommon.HTMLEntityEncode("Жанна Müller"))
            ' The emoji is a surrogate pair in .NET strings, yet it comes out as the single entity
            ' 128512.
            Assert.Equal("&#20013;&#25991; &#128512;", modCommon.HTMLEntityEncode("中文 😀"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub OldIniParsingHandlesATextBomCrlfAndAMissingKey()
        ' With no old ini file, the import gives False.
        Assert.False(modMigration.importOldSettings())
        ' The BOM bytes stored as text, CRLF line ends, spaces around the value, no selnemexPassword.
        File.WriteAllText(OldIni, "ï»¿selnemexUsername=bob" & vbCrLf & "selnemexServer = " & Provider & "  " & vbCrLf, New UTF8Encoding(False))
        WithMachineKey(Sub() Assert.True(modMigration.importOldSettings()))
        Assert.Equal("bob", Stored("selnemexUser"))
        Assert.Equal(Provider, Stored("providerUrl"))
        ' A missing key is stored as an empty file rather than left absent.
        Assert.Equal("", Stored("selnemexPass"))
    End Sub
End Class

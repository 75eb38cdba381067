' Shared set-up of the tests: one APPDATA and one provider directory for the run, and for each
' test a fresh Outlook stand-in profile with the add-in loaded through the host, as Outlook does.
Imports System.IO
Imports Microsoft.Win32
Imports OutlookHost
Imports OutlookStandIn
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class AddInTest
    Implements IDisposable

    Public Const APP As String = "selnemex Outlook AddIn"
    Public Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ralteRel-tests")
    Public Shared ReadOnly Provider As String = Path.Combine(Root, "provider")
    Public Shared ReadOnly AppData As String = Path.Combine(Root, "appdata")
    Public Shared ReadOnly AddinFolder As String = Path.Combine(AppData, "selnemex", "outlook_addin.ini")
    Public Shared ReadOnly LogFile As String = Path.Combine(Path.GetTempPath(), "selnemex", "ralteRel.log")

    Protected ReadOnly Host As New Host()

    Shared Sub New()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        Directory.CreateDirectory(Provider)
        Directory.CreateDirectory(AddinFolder)
        File.WriteAllText(Path.Combine(Provider, "accounts"),
            "alice" & vbTab & "pw-alice" & vbTab & "alice@a.example" & vbTab & "Alice Example" & vbLf &
            "bob" & vbTab & "pw-bob" & vbTab & "bob@b.example" & vbTab & "Bob Builder" & vbLf &
            "carol" & vbTab & "pw-carol" & vbTab & "carol@c.example" & vbTab & "Carol Cole" & vbLf)
        Environment.SetEnvironmentVariable("APPDATA", AppData)
        ' The weekly update check is not due, so no test reaches the network.
        SaveSetting(APP, "Update", "lastUpdateCheck", Date.Now.ToShortDateString)
    End Sub

    Protected Sub New()
        For Each stale In Directory.GetFiles(AddinFolder)
            File.Delete(stale)
        Next
        Try
            DeleteSetting(APP, "Settings")
        Catch
        End Try
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\selnemex", False)
        If File.Exists(LogFile) Then File.Delete(LogFile)
        DialogAnswerer.Reset()
        If ralteRel.Connect.selnemexTimer IsNot Nothing Then ralteRel.Connect.selnemexTimer.Stop()
        ralteRel.Connect.selnemexToReconvert.Clear()
        ralteRel.Connect.selnemexToCleanup.Clear()
        ralteRel.Connect.selnemexToTriggerSend.Clear()
        Host.AddAccount("Alice", "alice@a.example", "exchange", "Alice Example")
        Host.AddAccount("Bob", "bob@b.example", "exchange", "Bob Builder")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Host.Started AndAlso Not Host.HasQuit Then Host.Quit()
        If ralteRel.Connect.selnemexTimer IsNot Nothing Then ralteRel.Connect.selnemexTimer.Stop()
    End Sub

    ''' <summary>The account configuration that the migration writes: provider, login, password.</summary>
    Protected Shared Sub Configure(login As String, Optional providerUrl As String = Nothing)
        File.WriteAllText(Path.Combine(AddinFolder, "providerUrl"), If(providerUrl, Provider))
        File.WriteAllText(Path.Combine(AddinFolder, "selnemexUser"), login)
        File.WriteAllText(Path.Combine(AddinFolder, "selnemexPass"), "pw-" & login)
    End Sub

    Protected Sub StartAs(login As String)
        Configure(login)
        StartHost()
    End Sub

    ''' <summary>
    ''' Starts outside xunit's synchronization context, which would otherwise wait for the
    ''' add-in's update check (an Async Sub that sleeps a minute) before the test ends.
    ''' </summary>
    Protected Sub StartHost()
        Dim context = Threading.SynchronizationContext.Current
        Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        Try
            Host.Start()
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(context)
        End Try
    End Sub

    Protected Shared Sub Policy(name As String, value As String)
        Registry.LocalMachine.CreateSubKey("SOFTWARE\selnemex\Settings").SetValue(name, value)
    End Sub

    Protected Function Items(spec As String) As List(Of ItemData)
        Return Host.Folder(spec).Snapshot()
    End Function

    ''' <summary>Every dialog the add-in showed, one a line.</summary>
    Protected Shared Function Shown() As String
        Return String.Join(vbLf, DialogAnswerer.Shown)
    End Function

    Protected Shared Function TempFile(name As String, data As Byte()) As String
        Dim file = Path.Combine(Root, name)
        IO.File.WriteAllBytes(file, data)
        Return file
    End Function

    ''' <summary>A new protected message (SelnemexMain), filled and sent with SendSelnemex.</summary>
    Protected Function ComposeProtected(recipients As String, subject As String, body As String, ParamArray attachments() As String) As String
        Host.Click("SelnemexMain")
        If recipients <> "" Then Host.SetField("to", recipients)
        Host.SetField("subject", subject)
        Host.SetField("body", body)
        For Each file In attachments
            Host.Attach(file)
        Next
        Return Host.Click("compose:SendSelnemex")
    End Function

    ''' <summary>The body of SendAliceToBob's mail: plain text with a CRLF, which the decrypted copy keeps exactly.</summary>
    Protected Const SecretBody As String = "Secret" & vbCrLf & "body"

    ''' <summary>Alice sends a protected mail with one attachment to Bob; Bob's Inbox holds the carrier.</summary>
    Protected Function SendAliceToBob(subject As String) As Byte()
        Dim data As Byte() = {0, 1, 2, 250, 13, 10, 0, 42}
        ComposeProtected("bob@b.example", subject, SecretBody, TempFile("plan.bin", data))
        Return data
    End Function
End Class

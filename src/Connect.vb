' Connects an add-in to Outlook, supplies its ribbon from embedded XML, and routes mail through a
' selnemex conversion step. OnConnection only stores the host objects. Ribbon_Load stores the
' ribbon and calls RunAddInStartup for the rest of startup. Ribbon callbacks (GetLabel,
' GetEnabled, GetPressed, selnemexHandler and the others) read the shared enabled_ flags, which
' MyExplorer_SelectionChange recomputes for each selection, and registry settings written through
' SaveSetting. Work is queued by EntryID in the shared collections selnemexToReconvert,
' selnemexToCleanup and selnemexToTriggerSend. SentinelTimer drains them by calling the three
' Something* methods in turn, each doing a limited amount per call.
Option Strict Off
Option Explicit On

Imports Extensibility
Imports Microsoft.Office.Interop.Outlook
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Web.Script.Serialization
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports System.Threading

<GuidAttribute("939858D1-FFBC-4CE7-81F3-621318AEF6D0"), ProgIdAttribute("ralteRel.Connect"), ComVisible(True)>
Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2
    Implements Microsoft.Office.Core.IRibbonExtensibility

    ''' <summary>
    ''' Shared Redemption session that SomethingToCleanup uses to reopen a draft by EntryID and
    ''' delete it. Because it is Shared, every Connect instance uses this one session.
    ''' </summary>
    Public Shared RDOSession As New Redemption.RDOSession
    ''' <summary>
    ''' Set in OnConnection from the host object, and WithEvents wires MyApplication_Quit. Every
    ''' method that needs the MAPI session reads it from here, so it must be set before any queue
    ''' processing or ribbon callback uses it.
    ''' </summary>
    Public Shared WithEvents MyApplication As Outlook.Application
    ''' <summary>
    ''' WithEvents lets MyExplorer_SelectionChange handle selection changes in this explorer, whose
    ''' Selection and CurrentFolder that handler reads.
    ''' </summary>
    Public Shared WithEvents MyExplorer As Outlook.Explorer
    ''' <summary>
    ''' Read by SomethingToCleanup to collect the EntryIDs of items still open in inspector windows,
    ''' so those drafts are not deleted.
    ''' </summary>
    Public Shared WithEvents MyInspectors As Outlook.Inspectors
    Public Shared selnemexTimer As System.Timers.Timer
    Public Shared cleanupTimer As System.Timers.Timer
    Public Shared reconvertTimer As System.Timers.Timer
    ''' <summary>
    ''' Holds the EntryIDs of the Reply, ReplyAll and Forward drafts that selnemexHandler creates.
    ''' SomethingToCleanup removes at most one entry per call and deletes that draft only if it was
    ''' left empty.
    ''' </summary>
    Public Shared selnemexToCleanup As New Collection
    ''' <summary>
    ''' Nothing until Ribbon_Load runs. Calling InvalidateControl on it makes Office call the Get*
    ''' callbacks again for the named control.
    ''' </summary>
    Public Shared MyRibbon As IRibbonUI
    ''' <summary>
    ''' These three flags are what GetEnabled returns for the convert, reply/reply-all and forward
    ''' buttons. MyExplorer_SelectionChange recomputes them and then invalidates those controls so
    ''' the ribbon picks up the new values.
    ''' </summary>
    Public Shared enabled_ReconvertPossible As Boolean
    Public Shared enabled_ReplyPossible As Boolean
    Public Shared enabled_ForwardPossible As Boolean
    ''' <summary>
    ''' EntryID strings waiting for reconversion. SomethingToReconvert takes them from the highest
    ''' index down and removes each one before opening it.
    ''' </summary>
    Public Shared selnemexToReconvert As New Collection
    ''' <summary>
    ''' EntryIDs whose send SomethingToSend keeps triggering. An entry leaves only when the item
    ''' reports Sent or can no longer be opened.
    ''' </summary>
    Public Shared selnemexToTriggerSend As New Collection
    ''' <summary>
    ''' Reference time for the 5-second hold in SomethingToReconvert: a value within the last 5
    ''' seconds postpones all reconversion. The default Date value lies far in the past, so an unset
    ''' value holds nothing back.
    ''' </summary>
    Public Shared selnemexLastIngoingTime As Date
    Public Shared WithEvents ObservedFolderItems As New List(Of Redemption.RDOItems)
    Public Shared WithEvents ObservedStores As New List(Of Redemption.RDOStore)
    Public Shared foo As String
    Public Shared selnemexDoNotCheckIncomming As Boolean = False

    ''' <summary>
    ''' These empty IDTExtensibility2 members exist because the interface requires them. Shutdown
    ''' work happens in MyApplication_Quit instead.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub
    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub
    Public Sub OnDisconnection(ByVal removeMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
    End Sub

    ''' <summary>
    ''' Runs when Outlook loads the add-in. It logs, publishes this instance as the add-in object
    ''' and stores the Application. The heavier startup runs later from Ribbon_Load through
    ''' RunAddInStartup.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        ' lastPos names the last step reached and is shown in the error dialog, so each step sets
        ' it before doing work that can fail.
        Dim lastPos As String = ""

        On Error GoTo Err
        lastPos = "Pre startup"

        DoLog(3, "--------------------------------------------------------------------------------")
        DoLog(3, "                       AddIn Startup (start)")
        DoLog(3, "--------------------------------------------------------------------------------")
        lastPos = "Binding stuff..."
        ' Setting the COM add-in's Object property to this instance exposes public members,
        ' such as CreateSelnemexReply, to other code through the add-in object.
        addInInst.[GetType]().InvokeMember("Object", BindingFlags.SetProperty, Nothing, addInInst, New Object() {Me})

        DoLog(4, "Initialize global objects")
        ' The add-in object is kept in the instance field addInInstance. The cast below fails if
        ' application is not an Outlook Application; that failure reaches the handler with lastPos
        ' "Get MyApplication".
        addInInstance = addInInst

        lastPos = "Get MyApplication"
        MyApplication = CType(application, Outlook.Application)

        lastPos = "Finished"
        DoLog(4, "AddIn loading done (basic connection, more init comes later)")
        Exit Sub

' Retry re-runs the failing statement and Ignore continues with the statement after it. Abort, or
' any other answer, falls out of the Select and ends OnConnection with setup incomplete. The If
' for the MAPI error has an empty body, so that error gets the same prompt as the others.
Err:        If Err.Number = -2147221233 Then        ' MAPI is not initiated (no full user profile available)
        End If
        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number _
                             & vbCr & "LastPos: " & lastPos, MessageBoxButtons.AbortRetryIgnore)
            Case Windows.Forms.DialogResult.Retry
                Resume
            Case Windows.Forms.DialogResult.Ignore
                Resume Next
        End Select
    End Sub

    ''' <summary>
    ''' Deletes leftover files ending in .rgf, .msg, .exe, .msi or .rgp from the folder returned by
    ''' GetTempDirectory and all its subfolders. Names are collected in a first pass and deleted in
    ''' a second. FileInfo.Extension includes the dot and is compared case-sensitively, so a file
    ''' named "A.MSG" stays. Resume Next lets a file that cannot be deleted be skipped while the
    ''' remaining files are still tried.
    ''' </summary>
    Private Shared Sub CleanupTempFiles()
        'cleanup temporary files:
        On Error Resume Next
        DoLog(4, "Check for old temporary files (.msg, .rgf, .exe) ...")
        Dim TempFiles As New List(Of String)
        Dim di As New IO.DirectoryInfo(GetTempDirectory())
        For Each aFileInfo As IO.FileInfo In di.GetFiles("*.*",
                         SearchOption.AllDirectories)
            If aFileInfo.Extension = ".rgf" Or aFileInfo.Extension = ".msg" Or aFileInfo.Extension = ".exe" Or aFileInfo.Extension = ".msi" Or aFileInfo.Extension = ".rgp" Then
                TempFiles.Add(aFileInfo.FullName)
            End If
        Next

        Dim myFile As String
        For Each myFile In TempFiles
            DoLog(4, "Delete [" & myFile & "]")
            IO.File.Delete(myFile)
        Next


    End Sub

    ''' <summary>
    ''' Elapsed handler that runs one pass over the three queues: reconvert, then cleanup, then
    ''' send. Goon1 is Static, so it keeps its value across ticks. A tick that arrives while a pass
    ''' is still running returns at once instead of starting a second pass over the same shared
    ''' collections.
    ''' </summary>
    Private Shared Sub SentinelTimer(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Static Goon1 As Boolean = False
        On Error GoTo Err

        If Goon1 Then
            Exit Sub
        Else
            Goon1 = True
        End If

        SomethingToReconvert()
        SomethingToCleanup()
        SomethingToSend()

        Goon1 = False
        Exit Sub


' Retry re-runs the call that failed. Cancel leaves the handler without reaching the line that
' resets Goon1.
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
    End Sub


    ''' <summary>
    ''' Drains selnemexToReconvert one EntryID per loop turn, last entry first. Each entry is
    ''' removed before its item is opened, so an item that cannot be opened, or that has no
    ''' .rgf/.rgp attachment, is dropped rather than retried. Example: with three queued IDs and no
    ''' new mail in the last 5 seconds, one call handles entries 3, 2 and 1 in that order. If
    ''' selnemexLastIngoingTime moves during the loop, the remaining entries wait for a later tick.
    ''' </summary>
    Private Shared Sub SomethingToReconvert()
        Dim AMCount As Integer
        Dim lastPos As String = "0"

        On Error GoTo Err
        lastPos = "1"
        ' A Nothing or empty collection returns before the session is touched, so idle ticks do no
        ' Outlook work.
        If IsNothing(selnemexToReconvert) Then
            Exit Sub
        End If
        lastPos = "2"
        If selnemexToReconvert.Count < 1 Then
            Exit Sub
        End If

        lastPos = "3"
        ' Nothing is reconverted until at least 5 seconds have passed since
        ' selnemexLastIngoingTime, so items are not opened while new mail is still arriving.
        If DateDiff(DateInterval.Second, selnemexLastIngoingTime, Now) < 5 Then
            'AddIn recently started or last new mail was not long ago. Wait for some seconds in this case...
            DoLog(4, "Wait for some time after new message to reconvert...")
            Exit Sub
        End If

        DoLog(4, "--> Some data in selnemexToReconvert collection (" & selnemexToReconvert.Count & ").")

        lastPos = "4"
        ' One NameSpace serves every item in this pass and is passed to CleanupObject after the
        ' loop.
        Dim mySession As Outlook.NameSpace = MyApplication.Session
        Do
            lastPos = "5"
            ' Rechecked on each turn, so mail arriving during a long pass stops further
            ' reconversion. The remaining IDs stay queued for a later tick.
            If DateDiff(DateInterval.Second, selnemexLastIngoingTime, Now) < 5 Then
                'AddIn recently started or last new mail was not long ago. Wait for some seconds in this case...
                Exit Do
            End If
            AMCount = selnemexToReconvert.Count
            lastPos = "6 (" & AMCount & ")"
            Dim aMail As MailItem
            ' Item(AMCount) is the last entry, because Collection indices run from 1 to Count.
            Dim tempID As String = selnemexToReconvert.Item(AMCount)

            selnemexToReconvert.Remove(AMCount)

            'We need to take what we got, so I assume a SelectionChange event was handeled in the MAPI folder retreival
            On Error Resume Next
            lastPos = "7"
            ' Under Resume Next, a failed lookup, or an item that is not a MailItem and so fails
            ' the DirectCast, leaves Err.Number set. The else branch then logs it.
            aMail = DirectCast(mySession.GetItemFromID(tempID), MailItem)
            If Err.Number = 0 Then
                lastPos = "8"
                '...search for the rgf
                Dim attachment As Outlook.Attachment = Nothing
                Dim AttCol As Outlook.Attachments = aMail.Attachments
                Dim FoundRgf As Boolean = False
                Dim rgfName As String
                Dim ai As Integer = 0
                Dim AttCount As Integer

                AttCount = AttCol.Count
                ' Attachments are 1-based. The loop stops at the first .rgf or .rgp name and
                ' leaves that attachment in the variable attachment for the cleanup after the
                ' loop.
                For ai = 1 To AttCount
                    attachment = AttCol.Item(ai)
                    rgfName = attachment.FileName

                    ' An attachment whose file name cannot be read is released and skipped; its
                    ' error is cleared so the next attachments are still read.
                    If Err.Number <> 0 Then
                        'We are only interested in emails with at least one baby.rgf
                        CleanupObject(attachment, Nothing, Nothing)
                        Err.Clear()
                        Continue For
                    End If

                    lastPos = "9 " & rgfName
                    ' The test uses the lower-cased last four characters, so a name such as
                    ' "DATA.RGF" also matches.
                    If Right(LCase(rgfName), 4) = ".rgf" Or Right(LCase(rgfName), 4) = ".rgp" Then  'only one rgf ever found in a selnemex mail!
                        DoLog(4, "--> Found rgf/rgp attachment [" & rgfName & "] in email with subject [" & aMail.Subject & "]")
                        FoundRgf = True
                        Exit For
                    End If
                    ' Attachments that did not match are passed to CleanupObject one at a time.
                    ' The matching one is passed after the loop together with AttCol.
                    CleanupObject(attachment, Nothing, Nothing)
                Next

                Err.Clear()
                ' Normal error handling is restored before the reconversion itself, so a failure
                ' there shows the dialog with lastPos instead of being ignored.
                On Error GoTo Err
                CleanupObject(attachment, AttCol, Nothing)

                lastPos = "10"
                If FoundRgf Then
                    DoLog(4, "--> Now re-converting message...")
                    ' The return value is not used on this path. Only the call itself matters
                    ' here.
                    selnemex_ReconvertRegimail(aMail)
                Else
                    DoLog(4, "--> Message to re-convert does not contain .rgf file. Skip.")
                End If
                CleanupObject(aMail, Nothing, Nothing)
            Else
                ' The ID was already removed from the queue, so this item is not tried again.
                DoLog(1, "--> I was not able to access an item to reconvert [" & Err.Description & "]")
            End If

            On Error GoTo Err

            lastPos = "11"
        Loop Until selnemexToReconvert.Count < 1

        lastPos = "12"
        CleanupObject(mySession, Nothing, Nothing)

        Exit Sub


' Retry re-runs the statement that failed. Cancel leaves with any remaining IDs still queued for
' the next tick.
Err:        Select Case SayError(Err.Description & vbCr _
                 & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                 & vbCr & vbCr & "Error-Number: " & Err.Number _
                 & vbCr & "LastPos: " & lastPos, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select

    End Sub

    ''' <summary>
    ''' Examines the queued draft EntryIDs and acts on at most one per call: the first one not open
    ''' in any inspector. A draft that can no longer be opened is simply dropped from the queue. A
    ''' draft with no subject, no recipients and no attachments is deleted through RDOSession. Any
    ''' other draft is kept in Outlook, but its entry still leaves the queue. Example: with entries
    ''' A, B and C and A still open, one call skips A, handles and removes B, and leaves C for a
    ''' later tick.
    ''' </summary>
    Private Shared Sub SomethingToCleanup()
        Dim lastPos As String
        Dim selnemexID As String
        Dim regMail As MailItem = Nothing

        On Error GoTo Err
        lastPos = "0"
        If IsNothing(selnemexToCleanup) Then
            Exit Sub
        End If
        lastPos = "1"
        If selnemexToCleanup.Count < 1 Then
            Exit Sub
        End If

        lastPos = "2"
        DoLog(4, "-> Some data in selnemexToCleanup collection (" & selnemexToCleanup.Count & ").")
        Dim i As Integer = 0
        lastPos = "3"
        lastPos = "4"
        Dim mySession As Outlook.NameSpace = MyApplication.Session

        'get list of all currently opened inspectors so that we don't delete any still open regimail...
        Dim ignoreID As String
        ' EntryIDs of open items are joined with ";" into one string. Membership is tested later
        ' with InStr, which is a substring search on that string.
        Dim ignoreIDList As String = ""
        Dim inspector As Object
        Dim iInspector As Integer
        ' Resume Next stays in force from here to the end of the method, so an inspector whose
        ' item cannot be read does not stop the scan.
        On Error Resume Next
        lastPos = "5"
        If MyInspectors.Count > 0 Then
            For iInspector = 1 To MyInspectors.Count
                lastPos = "6"
                inspector = MyInspectors.Item(iInspector).CurrentItem
                ignoreID = (inspector.EntryID)
                lastPos = "7"
                CleanupObject(inspector, Nothing, Nothing)
                ignoreIDList = ignoreIDList & ";" & ignoreID
            Next
        End If

        lastPos = "8"
        ' Max is read once. Every Remove is followed by Exit For, so the loop never goes on over a
        ' collection whose indices have just shifted.
        Dim Max As Integer = selnemexToCleanup.Count
        Dim myRecipients As Outlook.Recipients
        Dim myAttachments As Outlook.Attachments
        Dim ignoreMail As Redemption.RDOMail
        For i = 1 To Max

            selnemexID = ""
            lastPos = "9 (" & i & ")"
            selnemexID = selnemexToCleanup.Item(i)
            ' InStr returns 0 when the ID does not occur in the list, so a result below 1 means
            ' the draft is open in no inspector.
            If InStr(ignoreIDList, selnemexID) < 1 Then
                lastPos = "10"
                ' Err.Number is checked right after this line because Resume Next is active. A
                ' failed lookup or cast counts as the draft being gone.
                regMail = DirectCast(mySession.GetItemFromID(selnemexID), MailItem)
                If Err.Number <> 0 Then
                    'Mail seem to have been sent as it is no longer available... I can safely remove from the list
                    Err.Clear()
                    DoLog(4, "-> Removed cleanup-collection entry " & selnemexID & " (Can not access mail object. Maybe already sent?)")
                    selnemexToCleanup.Remove(i)
                    Exit For
                End If

                lastPos = "11"
                myRecipients = regMail.Recipients
                lastPos = "11b"
                myAttachments = regMail.Attachments
                ' A draft that was opened and left untouched has all three empty. A draft with any
                ' subject, recipient or attachment is kept in Outlook, though its entry still
                ' leaves the queue below.
                If regMail.Subject = "" And myRecipients.Count = 0 And myAttachments.Count = 0 Then
                    lastPos = "12"
                    DoLog(4, "-> Delete empty selnemex mailitem no longer visible in some inspector")
                    CleanupObject(regMail, Nothing, Nothing)
                    lastPos = "13"
                    ' After the Outlook object is handed to CleanupObject, the same EntryID is
                    ' opened again through the Redemption session, and Delete is called on that
                    ' RDO message.
                    ignoreMail = RDOSession.GetMessageFromID(selnemexID)
                    lastPos = "14"
                    ignoreMail.Delete()
                    CleanupObject(ignoreMail, Nothing, Nothing)
                Else
                    CleanupObject(regMail, Nothing, Nothing)
                End If

                lastPos = "15"
                CleanupObject(myRecipients, myAttachments, Nothing)
                lastPos = "16"
                selnemexToCleanup.Remove(i)
                Exit For                            'new method gets only one mail a time
            Else
                lastPos = "17"
                ' A skipped entry keeps its place in the queue and is checked again on later
                ' ticks.
                DoLog(4, "-> Skipping deletion of " & selnemexID & " because it is still opened in some inspector")
            End If


        Next

        lastPos = "18"
        ' regMail may still refer to the last item handled, or be Nothing when every entry was
        ' skipped.
        CleanupObject(regMail, mySession, Nothing)
        Exit Sub


Err:        Select Case SayError(Err.Description & vbCr _
                 & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                 & vbCr & vbCr & "Error-Number: " & Err.Number _
                 & vbCr & "LastPos: " & lastPos, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
    End Sub


    ''' <summary>
    ''' Triggers the send of the first queued item and keeps retrying through later calls. nextRun
    ''' counts calls while the queue is non-empty and wraps to 0 on reaching 10, and work happens
    ''' only when it equals 1. Starting from 0, calls 1, 11, 21 and so on act, and the other nine
    ''' calls in each ten return. An empty queue resets the counter, so the first call after new
    ''' work arrives acts at once.
    ''' </summary>
    Private Shared Sub SomethingToSend()
        Static nextRun As Integer = 0
        Dim selnemexID As String
        Dim regMail As MailItem
        ' Resume Next covers the whole method and there is no error label here. Each step checks
        ' Err.Number instead of jumping to a handler.
        On Error Resume Next

        'See if we need to do something:
        If IsNothing(selnemexToTriggerSend) Then
            nextRun = 0
            Exit Sub
        End If
        If selnemexToTriggerSend.Count < 1 Then
            nextRun = 0
            Exit Sub
        End If

        'wait for some seconds to send the message (user might take some time to look back if he really wanted to send this mail)

        nextRun += 1
        If nextRun >= 10 Then
            nextRun = 0
        End If
        ' Only Item(1) is handled per acting call. Later entries wait behind it until it leaves
        ' the queue.
        If nextRun = 1 Then

            'we need to send only one at a specific time as the message send trigger is done by a Timer thingie and this might has stopped then...
            selnemexID = selnemexToTriggerSend.Item(1)
            Dim mySession As Outlook.NameSpace

            mySession = MyApplication.GetNamespace("MAPI")
            If Err.Number <> 0 Then
                DoLog(2, "Error occured getting Namespace in SomethingToSend for [" & selnemexID & "]")
            Else
                'Let's send one pending selnemex mail
                regMail = DirectCast(mySession.GetItemFromID(selnemexID), MailItem)
                ' A failure to get the namespace item, or to cast it to MailItem, leads to the
                ' else branch, which treats the entry as done and removes it.
                If regMail IsNot Nothing And Err.Number = 0 Then
                    DoLog(4, "Trigger sending for Outlook message [" & selnemexID & "]")

                    'ensure that we don't send this twice.. ;-) (might happen in most cases..)

                    If regMail.Sent = False Then
                        ' After Send the entry stays queued. A later acting call finds Sent =
                        ' True, or finds the item gone, and only then removes it.
                        regMail.Send()
                    Else
                        DoLog(4, "Outlook says that [" & selnemexID & "] is already sent...")
                        DoLog(4, "Removing [" & selnemexID & "] because it seems already sent.")
                        selnemexToTriggerSend.Remove(1)
                    End If

                    CleanupObject(regMail, mySession, Nothing)
                Else
                    'the mail seems to be sent... :-)
                    DoLog(4, "Removing [" & selnemexID & "] because it seems already sent (at least not found) :-)")
                    selnemexToTriggerSend.Remove(1)
                End If
            End If

        End If
    End Sub


    ''' <summary>
    ''' Recomputes the three enabled_ flags for the single selected mail and then invalidates the
    ''' ribbon buttons that read them. The flags start with reconvert off and reply and forward on.
    ''' Each early exit turns some of them off: no or multiple selection, offline mode, the Outbox,
    ''' a non-mail folder, the Drafts folder, S/MIME items and non-mail items. Reconvert is switched
    ''' on for a mail with an .rgf or .rgp attachment, and for any selection in a non-cached
    ''' Exchange folder. currentEntryID and lastRgfStatus are Static, so selecting the same mail
    ''' again reuses the stored result without rescanning attachments.
    ''' </summary>
    Private Shared Sub MyExplorer_SelectionChange() Handles MyExplorer.SelectionChange
        Static currentEntryID As String = ""
        Static lastRgfStatus As Boolean = False
        Dim TempMails As Object = Nothing
        Dim myAttachments As Outlook.Attachments = Nothing
        Dim lastPos As String = ""
        Dim fname As String

        On Error GoTo Err
        enabled_ReconvertPossible = False
        enabled_ForwardPossible = True
        enabled_ReplyPossible = True

        Dim isRGF As Boolean = False

        DoLog(4, "Got SelectionChange event. Start item investigation...")

        ' A nonzero registry value NoSelectionChange skips the inspection entirely and leaves
        ' reconvert enabled for any selection, so the convert buttons stay clickable.
        If Val(GetSetting("selnemex Outlook AddIn", "Settings", "NoSelectionChange", "0")) <> 0 Then
            DoLog(4, "- Not using SelectionChange event. Disabled by Registry()")
            enabled_ReconvertPossible = True
            MyRibbon.InvalidateControl("ConvertSelnemexMain")
            MyRibbon.InvalidateControl("ConvertSelnemexInspector")
            Exit Sub
        End If

        On Error Resume Next

        lastPos = "Get Selection"
        DoLog(4, "- Get explorer selection...")
        ' If this read fails under Resume Next, mySelection stays Nothing and the next check
        ' returns early. That exit comes before the ribbon refresh, so the buttons keep their
        ' previous look even though the flags were reset above.
        Dim mySelection As Outlook.Selection = MyExplorer.Selection

        If mySelection Is Nothing Then
            Err.Clear()
            DoLog(4, "- Exit SelectionChange as no object is available")
            Exit Sub
        End If

        On Error GoTo Err
        lastPos = "Get Namespace"
        DoLog(4, "- Get MAPI namespace...")
        Dim mySession As Outlook.NameSpace = MyApplication.GetNamespace("MAPI")
        ' Count <> 1 covers both an empty selection and a multi-selection. Reconvert is already
        ' off from the reset at the top.
        If mySelection.Count <> 1 Then
            'getting several items (more than one selection/mail) should disable our ressources as we handle single mail convert only
            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            DoLog(4, "- Exit SelectionChange as no selection or multiple selection was done (Count<>1)")
            GoTo myFinish
        End If
        ' isOLOnline reads CurrentUser under Resume Next. If that read fails, all three buttons
        ' are turned off.
        If isOLOnline() = False Then          'Simple RDO commands freeze if we are offline (or do not have any full account set up!)
            DoLog(4, "- Leaving because of offline mode...")
            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            enabled_ReconvertPossible = False
            GoTo myFinish
        End If

        lastPos = "Get CurrentFolder"
        DoLog(4, "- Get current folder...")
        Dim myFolder As Outlook.MAPIFolder = MyExplorer.CurrentFolder
        If selnemex_IsUncachedAccount(myFolder) Then              ' I thought the previous online try to get full account info would have been sufficent, but if you are not online to your exchange account but WITH internet access, the script here still fails
            DoLog(4, "- Skip item attachment inspection on Non-Cached Exchange accounts.")
            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            enabled_ReconvertPossible = True            'reconvert will still be possible as it will look for the item in the next possible local folder, in worst case the local inbox!
            CleanupObject(myFolder, Nothing, Nothing)
            GoTo myFinish
        End If

        'Is it the outbox? Then leave too!
        lastPos = "Get DefaultFolder Outbox"
        DoLog(4, "- Get default 'outbox' folder...")
        Dim oLook As Outlook.Folder = mySession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderOutbox)
        DoLog(4, "- SelectionChange folder name: [" & myFolder.Name & "]")
        ' Folders are compared by display name only, so any folder whose name equals that of the
        ' default Outbox is treated as the Outbox.
        If myFolder.Name = oLook.Name Then            ' we will not care about selnemex mails in the OutBox
            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            DoLog(4, "- Exit SelectionChange as we are in the OutBox folder!")
            GoTo myFinish
        End If

        lastPos = "Cleanup 1"
        CleanupObject(oLook, Nothing, Nothing)

        ' DefaultItemType 0 is olMailItem. Folders whose default item is a contact, appointment,
        ' task or other non-mail type exit here.
        If CInt(myFolder.DefaultItemType) <> 0 Then

            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            DoLog(4, "- Exit SelectionChange as folder is not an email enabled folder!")
            GoTo myFinish
        End If

        'Is it the draft folder? Then leave too!
        lastPos = "Get DefaultFolder Drafts"
        DoLog(4, "- Get default 'drafts' folder...")
        oLook = mySession.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderDrafts)
        ' Uses the same name-only comparison as the Outbox check.
        If myFolder.Name = oLook.Name Then            ' we will not care about selnemex mails in the Draft folder
            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            DoLog(4, "- Exit SelectionChange as we are in the drafts folder!")
            GoTo myFinish
        End If

        lastPos = "Cleanup 2"
        CleanupObject(oLook, myFolder, Nothing)
        lastPos = "Get selected item"
        DoLog(4, "- Get first selected item...")
        ' Indexing the Selection takes only the first item. TempMails is typed Object, so Class,
        ' MessageClass and EntryID below are resolved late-bound at run time, which Option Strict
        ' Off allows.
        TempMails = mySelection(1)        'get the first one only as it is only possible to handle ONE item a time

        If TempMails.Class = Outlook.OlObjectClass.olMail Then

            ' Only these two exact message classes are matched here.
            If TempMails.MessageClass = "IPM.Note.SMIME" Or TempMails.MessageClass = "IPM.Note.SMIME.MultipartSigned" Then
                enabled_ReconvertPossible = False
                enabled_ForwardPossible = False
                enabled_ReplyPossible = False
                DoLog(4, "- Exit SelectionChange as mailitem is of class SMIME!")
                GoTo myFinish
            End If

            ' On a repeat selection the cached lastRgfStatus restores reconvert. Reply and forward
            ' keep their reset value of True.
            If TempMails.EntryID = currentEntryID Then
                'same mail as before... then don't bother...
                enabled_ReconvertPossible = lastRgfStatus
                GoTo myFinish
            End If

            ' The EntryID is stored before the attachment scan, so myFinish caches the outcome of
            ' this scan under this ID.
            currentEntryID = TempMails.EntryID

            'so we need to do something here... but what? Is there a .rgf as attachment? Then enable re-convert for it!

            lastPos = "Get Attachment list"
            DoLog(4, "- Get list of attachments from item...")
            myAttachments = TempMails.Attachments

            Dim ia As Integer
            Dim maxAtt As Integer = myAttachments.Count

            For ia = 1 To maxAtt
                lastPos = "Get Attachment " & ia
                DoLog(4, "- Get attachment item " & ia & "...")
                Dim oneAttachment As Outlook.Attachment = myAttachments.Item(ia)

                On Error Resume Next
                lastPos = "Determine Attachment filename"
                fname = LCase(oneAttachment.FileName)
                DoLog(4, "- SelectionChange: Attachment [" & ia & "] filename: [" & fname & "]")
                Err.Clear()
                On Error GoTo Err
                CleanupObject(oneAttachment, Nothing, Nothing)

                ' A lower-cased name ending in .rgf or .rgp marks the mail as converted, and the
                ' scan stops at the first such attachment.
                If Right(fname, 4) = ".rgf" Or Right(fname, 4) = ".rgp" Then
                    'so this seems to be an converted regimail, so we want to allow a reconvert!
                    DoLog(4, "- RGF/RGP detected...")
                    enabled_ReconvertPossible = True

                    lastPos = "Determine sender address entry"
                    Dim myEntry As AddressEntry = TempMails.Sender

                    lastPos = "Get current Session object"
                    Dim mySession1 As Outlook.NameSpace = MyApplication.Session

                    lastPos = "Determine current user object"
                    Dim myUser As Object = mySession1.CurrentUser

                    lastPos = "Compare sendername and current user to find out if this was sent by myself"
                    ' isRGF becomes True when the sender's display name equals the current user's
                    ' name.
                    isRGF = (myEntry.Name = myUser.Name)

                    lastPos = "Cleanup 3"
                    CleanupObject(myUser, mySession1, myEntry)

                    GoTo myFinish                            'we can leave here now as we found an converted item
                End If

            Next

        Else
            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            isRGF = False
            DoLog(4, "- SelectionChange: no mailitem, skip processing")
        End If

myFinish:
        ' Only paths that reach myFinish with the mail currentEntryID names update the cached
        ' status. Other selections and the error path (to myLoopEnd) keep the previous value.
        If TempMails IsNot Nothing AndAlso TempMails.EntryID = currentEntryID Then lastRgfStatus = enabled_ReconvertPossible     ' we need to store it for any next pass.

        lastPos = "Finished loop"
' The skip branch of the error handler jumps here, so the ribbon is refreshed even after an
' ignored error.
myLoopEnd:
        'Update the Ribbon to take care of what we did
        DoLog(4, "- SelectionChange: Do menu ribbon bar refresh...")
        ' Invalidating these five controls makes Office call GetEnabled for them again, and
        ' GetEnabled then reads the flags set above.
        If Not MyRibbon Is Nothing Then
            lastPos = "Update ribbon status"
            MyRibbon.InvalidateControl("ConvertSelnemexMain")
            MyRibbon.InvalidateControl("ConvertSelnemexInspector")
            MyRibbon.InvalidateControl("ReplySelnemex")
            MyRibbon.InvalidateControl("ReplyAllSelnemex")
            MyRibbon.InvalidateControl("ForwardSelnemex")
        End If

        lastPos = "Cleanup 4"
        ' Reached both by normal exits and by jumps to myFinish or myLoopEnd, so the attachments,
        ' the selected item and the selection are passed to CleanupObject on all of those paths.
        CleanupObject(myAttachments, TempMails, mySelection)
        CleanupObject(mySession, Nothing, Nothing)

        DoLog(4, "- SelectionChange: exit function")
        Exit Sub

Err:
        ' Errors in this list count as an unreadable item. All three buttons are turned off and
        ' the method jumps to the ribbon refresh without showing a dialog.
        If Err.Number = -1040969983 Or
            Err.Number = 91 Or                                              'Object not set when accessing Tempmails in empty folder
            Err.Number = -2147217663 Or                                     'Interface not registered issues (emails sent using Windows Phone)
            Err.Number = -2147221241 Or                                     'Interface not registered (mail is not available anymore)
            Err.Number = -2147221233 Or                                     '-2147221233 = Hex 80040111 =  Class not registered (disappeared object - can not be found by the GetItemFromID() function!
            Err.Number = -2147221228 Or                                     '-2147221228 = Hex 80040114 =  Class not registered (Tempmails variable missing)
            Err.Number = -867155963 Or                                      'Cannot read items from message store - Deleted items folder ist not active (disabled by admin?)
            Err.Number = -175095803 Or                                      'Can not display SMIME signed mails (SMIME/outlook problem), so ignore them ;-)
            Err.Number = -590331899 Or                                      'Can Not display   "   "  -"-        "  /misconfigured outlook)
            Err.Number = -1040171003 Or                                     'Description: "The item has been altered, the operation was cancelled."
            Err.Number = -2146893792 Or                                     'Can not display X509 encrypted mails 
            Err.Number = -763346939 Or                                      'The command could not be performed because of another process or error.
            Err.Number = -763100907 Or                                      'The command failed the first time with -763100907.
            Err.Number = -901512939 Then
            enabled_ReconvertPossible = False
            enabled_ForwardPossible = False
            enabled_ReplyPossible = False
            isRGF = False
            DoLog(2, "Skipped error " & Err.Number & " in MyExplorer_SelectionChange()")
            GoTo myLoopEnd
        End If

        ' Any other error asks the user. Retry re-runs the failing statement, Ignore goes on after
        ' it, and Abort ends the handler without a ribbon refresh.
        Select Case SayError(Err.Description & vbCr _
                   & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                   & vbCr & vbCr & "Error-Number: " & Err.Number _
                   & vbCr & "LastPos: " & lastPos, MessageBoxButtons.AbortRetryIgnore)
            Case Windows.Forms.DialogResult.Retry
                Resume
            Case Windows.Forms.DialogResult.Ignore
                Resume Next
        End Select
    End Sub

    ''' <summary>
    ''' Returns whether the session can supply CurrentUser. The result starts as True and is lowered
    ''' only when that read raises an error.
    ''' </summary>
    Private Shared Function isOLOnline() As Boolean
        ' I am quite sure that my first check with cached accounts does not work for POP3 accounts

        Dim mySession As Outlook.NameSpace = MyApplication.Session
        Dim TestItem As Object

        isOLOnline = True

        On Error Resume Next
        TestItem = mySession.CurrentUser
        If Err.Number <> 0 Then
            ' If we land here, than we are offline without any full profile setup (POP3 or regular offline status)
            DoLog(3, "I found that we are offline (at least for Exchange connection of this user)")
            isOLOnline = False
        End If
        CleanupObject(TestItem, mySession, Nothing)
    End Function
    ''' <summary>
    ''' Intercepts sends of mail items carrying the user property SendAsSelnemex = True. The
    ''' normal send is cancelled, and the item is converted and sent by the add-in instead.
    ''' Items without the property go out unchanged.
    ''' </summary>
    Private Shared Sub Application_ItemSend(ByVal Item As Object, ByRef Cancel As Boolean)
        On Error GoTo Err
        Dim lastpos As String = "Application_ItemSend"
        DoLog(3, "Application_ItemSend was called")
        ' Anything other than a mail item leaves Cancel untouched and is sent normally.
        If Item.Class <> OlObjectClass.olMail Then Exit Sub
        lastpos = "Check SendAsSelnemex property"
        Dim MyProps As Outlook.UserProperties = Item.UserProperties
        ' Find returns Nothing when the item has no property by that name, and the next check
        ' relies on that.
        Dim mySendAsSelnemex As Outlook.UserProperty = MyProps.Find("SendAsSelnemex")
        If mySendAsSelnemex Is Nothing Then
            'no property set, so do nothing (we do not need to convert this item when it is beeing sent)
            CleanupObject(MyProps, Nothing, Nothing)
            Exit Sub
        End If

        If mySendAsSelnemex.Value = True Then
            ' Cancel is set before conversion, so Outlook's own send is stopped even when
            ' selnemex_ConvertAndSend returns False. In that case the item is not sent at all by
            ' this call.
            Cancel = True
            lastpos = "Before Conversion"
            If selnemex_ConvertAndSend(Item) Then
                On Error Resume Next
                lastpos = "Before closing inspector"
                ' The inspector is closed with olDiscard under Resume Next, so an item that has no
                ' inspector, or one that fails to close, does not raise a dialog.
                Dim myInspector As Outlook.Inspector = Item.GetInspector
                myInspector.Close(Outlook.OlInspectorClose.olDiscard)
                CleanupObject(myInspector, Nothing, Nothing)
                On Error GoTo Err
                Dim keepOriginal As Integer = CInt(Val(GetSetting("selnemex Outlook AddIn", "Settings", "KeepOriginal", "0")))
                ' A registry value DenyKeepOriginal = 1 overrides the user's KeepOriginal choice
                ' and forces keepOriginal to 0.
                If Val(readRegistrySetting("DenyKeepOriginal", "")) = 1 Then
                    keepOriginal = 0
                End If
                ' Saved is True when the item has no unsaved changes. Together with keepOriginal
                ' 0, this is the only case in which the original is deleted.
                If Item.Saved = True And keepOriginal = 0 Then
                    'delete it if it has been saved (as draft or whatever)
                    DoLog(3, "Original mailitem seems saved (draft?), so I delete it...")
                    lastpos = "Before Calling DeleteMail()"
                    selnemex_DeleteMail(Item)
                End If
            End If
        End If
        lastpos = "Cleanup"
        CleanupObject(mySendAsSelnemex, MyProps, Nothing)
        Exit Sub
Err:        Select Case SayError(Err.Description & vbCr _
                 & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                 & vbCr & vbCr & "Error-Number: " & Err.Number _
                 & vbCr & "LastPos: " & lastpos, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
    End Sub

    ''' <summary>
    ''' Handles an attempt to open an .rgf or .rgp attachment. If findDecryptedCopy returns True,
    ''' the protected mail is closed and nothing else happens. Otherwise the user is asked whether
    ''' to reconvert. Cancel is set True on every path for these two extensions, so Outlook never
    ''' opens the attachment file itself. The extension test here is case-sensitive, unlike the
    ''' lower-cased tests elsewhere in this class.
    ''' </summary>
    Private Shared Sub MailItem_BeforeAttachmentOpen(ByVal Attachment As Outlook.Attachment, ByRef Cancel As Boolean)
        If Right(Attachment.FileName, 4) = ".rgf" Or Right(Attachment.FileName, 4) = ".rgp" Then

            'opening the Reconvert routine before this is done by default should prevent that the attached .rgf file
            'is opened before this, while otherwise it won'T be seen as selnemex mail and our AddIn won't be started then!

            Dim myCurrentMail As MailItem
            ' Parent is assigned to a MailItem variable through the implicit conversion that
            ' Option Strict Off allows. The conversion throws if the parent is another item type.
            myCurrentMail = Attachment.Parent
            If findDecryptedCopy(myCurrentMail, True) Then
                myCurrentMail.Close(Outlook.OlInspectorClose.olDiscard)
                CleanupObject(myCurrentMail, Nothing, Nothing)
                Cancel = True
                Exit Sub
            End If
            Dim myUserAns As DialogResult
            myUserAns = MessageBox.Show(LG(76, "", "", "", "", "", ""), "selnemex Outlook AddIn", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            ' On Yes the mail is reconverted and, when a copy came back, the protected mail is
            ' closed and the copy shown. On No nothing else happens.
            If myUserAns = Windows.Forms.DialogResult.Yes Then
                Dim tempMail As MailItem = selnemex_ReconvertRegimail(myCurrentMail)
                If Not tempMail Is Nothing Then
                    myCurrentMail.Close(Outlook.OlInspectorClose.olDiscard)
                    tempMail.Display()
                End If
                CleanupObject(tempMail, Nothing, Nothing)
            End If
            CleanupObject(myCurrentMail, Nothing, Nothing)
            Cancel = True
        End If
    End Sub

    'Procedures for starting selnemex to create a regimail (New)
    Public Sub CreateSelnemexReply(Optional ByVal Subject As String = "", Optional ByVal Body As String = "", Optional ByVal Recipients As String = "")
        DoLog(3, "CreateSelnemexReply function was called.")
        ' Passes all three optional strings through unchanged; a caller that omits them sends
        ' empty strings.
        selnemex_CreateReply(Subject, Body, Recipients)
    End Sub

    ''' <summary>
    ''' Runs when Outlook quits. Temporary files are deleted before the shutdown lines are logged.
    ''' </summary>
    Private Shared Sub MyApplication_Quit() Handles MyApplication.Quit
        CleanupTempFiles()
        DoLog(3, "--------------------------------------------------------------------------------")
        DoLog(3, "                          AddIn shut down")
        DoLog(3, "--------------------------------------------------------------------------------")
    End Sub

    ''' <summary>
    ''' The add-in object passed to OnConnection, kept per instance. It is the same object whose
    ''' Object property OnConnection set to this instance.
    ''' </summary>
    Private addInInstance As Object

    Public InspectorCloseHandlerSet As Boolean


    ''' <summary>
    ''' The constructor only resets InspectorCloseHandlerSet. All other state is Shared and is set
    ''' up from OnConnection and Ribbon_Load.
    ''' </summary>
    Public Sub New()
        InspectorCloseHandlerSet = False
    End Sub
#Region "Ribbon Stuff"

    'IRibbonExtensibility
    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        ' Maps each Outlook ribbon ID to one of three embedded XML resources. Any other ribbon ID
        ' gets an empty string, meaning no custom UI for that ribbon. If a resource is not
        ' embedded, GetResourceText returns Nothing and that is passed on.
        Select Case ribbonID
            Case "Microsoft.Outlook.Mail.Compose"
                Return GetResourceText("ralteRel.selnemex_ribbon_compose.xml")
            Case "Microsoft.Outlook.Mail.Read"
                Return GetResourceText("ralteRel.selnemex_ribbon_read.xml")
            Case "Microsoft.Outlook.Explorer"
                Return GetResourceText("ralteRel.selnemex_ribbon_main.xml")
        End Select

        Return ""
    End Function


    'IRibbonUI
    Dim ribbon As IRibbonUI

    ''' <summary>
    ''' MyRibbon is stored before RunAddInStartup runs, so it is already set during that startup
    ''' work.
    ''' </summary>
    Public Sub Ribbon_Load(ByVal ribbonUI As IRibbonUI)
        DoLog(4, "Loaded and assigned IRibbonUI interface")
        MyRibbon = ribbonUI
        'Do some other stuff here because the application is ready now...
        RunAddInStartup()
    End Sub

    ''' <summary>
    ''' Returns the caption for a ribbon control ID. createSelnemexContext and getConfig run on
    ''' every call, although only InfoName and InfoMail use their result. An unknown ID returns
    ''' "&lt;id&gt; not defined", so a missing case shows up on the button itself.
    ''' </summary>
    Public Function GetLabel(ByVal control As IRibbonControl) As String
        On Error GoTo Err
        createSelnemexContext(False, False)
        Dim myAccountConfig As New accountConfig
        Dim localAccountConfig As selnemexAccountConfig = myAccountConfig.getConfig(False, False)
        Select Case control.Id
            Case "SendSelnemex", "ResponseSendSelnemex"
                GetLabel = LG(16, "", "", "", "", "", "")
            Case "ConvertSelnemexMain", "ConvertSelnemexInspector"
                GetLabel = LG(47, "", "", "", "", "", "")
            Case "ReplySelnemex"
                GetLabel = LG(14, "", "", "", "", "", "")
            Case "ReplyAllSelnemex"
                GetLabel = LG(15, "", "", "", "", "", "")
            Case "ForwardSelnemex"
                GetLabel = LG(13, "", "", "", "", "", "")
            Case "ResetSelnemex"
                GetLabel = LG(18, "", "", "", "", "", "")
            Case "UseIdentity"
                GetLabel = LG(19, "", "", "", "", "", "")
            Case "SelnemexMain"
                GetLabel = LG(20, "", "", "", "", "", "")
            Case "NewMessage"
                GetLabel = LG(12, "", "", "", "", "", "")
            Case "SubConfigSelnemex"
                GetLabel = LG(7, "", "", "", "", "", "")
            Case "InviteUser"
                GetLabel = LG(48, "", "", "", "", "", "")
            Case "ReminderDuration"
                GetLabel = LG(31, "", "", "", "", "", "")
            Case "Reminder1"
                GetLabel = LG(34, "", "", "", "", "", "")
            Case "Reminder2"
                GetLabel = LG(35, "", "", "", "", "", "")
            Case "Reminder3"
                GetLabel = LG(36, "", "", "", "", "", "")
            Case "Reminder4"
                GetLabel = LG(37, "", "", "", "", "", "")
            Case "Reminder5"
                GetLabel = LG(38, "", "", "", "", "", "")
            Case "Reminder6"
                GetLabel = LG(39, "", "", "", "", "", "")
            Case "AutoReconvert"
                GetLabel = LG(49, "", "", "", "", "", "")
            Case "KeepOriginal"
                GetLabel = LG(42, "", "", "", "", "", "")
            Case "UseSenderInfo"
                GetLabel = LG(44, "", "", "", "", "", "")
            Case "SetProxy"
                GetLabel = LG(50, "", "", "", "", "", "")
            Case "VersionInfo"
                ' getMyVersion supplies the text shown after the fixed prefix.
                GetLabel = "AddIn Version: " & getMyVersion()
            Case "InfoName"
                GetLabel = localAccountConfig.UserRealname
            Case "InfoMail"
                GetLabel = localAccountConfig.Mailaddress
            Case "InfoMenu"
                GetLabel = LG(25, "", "", "", "", "", "")
            Case Else
                GetLabel = "<" & control.Id & "> not defined"
        End Select
        Exit Function
' After Cancel the function returns its default value, Nothing, as the label for that control.
Err:        Select Case SayError(Err.Description & vbCr _
                 & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                 & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function

    ''' <summary>
    ''' Starts from True, and the empty Case branches keep that value. Only the convert, reply and
    ''' forward buttons follow the shared flags. Policy values DenyReminderSelection,
    ''' DenyInvitations and DenyKeepOriginal set to 1 disable their controls. IDs not listed are
    ''' logged at level 2 and stay enabled.
    ''' </summary>
    Public Function GetEnabled(ByVal control As IRibbonControl) As Boolean
        On Error GoTo Err
        GetEnabled = True
        Select Case control.Id
            Case "SendSelnemex"
            Case "ConvertSelnemexMain", "ConvertSelnemexInspector"
                GetEnabled = enabled_ReconvertPossible                 'vielleich immer anzeigen, da er ja eine mail selbst auswählen kann zum converten!
            Case "ReplySelnemex"
                GetEnabled = enabled_ReplyPossible
            Case "ReplyAllSelnemex"
                GetEnabled = enabled_ReplyPossible
            Case "ForwardSelnemex"
                GetEnabled = enabled_ForwardPossible
            Case "ResetSelnemex"
            Case "SelnemexMain"
            Case "UseIdentity"
            Case "ReminderDuration", "Reminder1", "Reminder2", "Reminder3", "Reminder4", "Reminder5", "Reminder6"
                ' Val turns an empty or non-numeric value into 0, so only a stored 1 disables
                ' these controls.
                If Val(readRegistrySetting("DenyReminderSelection", "0")) = 1 Then
                    GetEnabled = False                 'disable this control if the reminder time selection is denied by registry key (controlled IT policy)
                    Exit Function
                End If
            Case "InviteUser"
                'disable this control if the invite button is denied by registry key (controlled IT policy)
                If Val(readRegistrySetting("DenyInvitations", "0")) = 1 Then
                    GetEnabled = False
                    Exit Function
                End If
            Case "AutoReconvert"
                GetEnabled = True
            Case "KeepOriginal"
                If Val(readRegistrySetting("DenyKeepOriginal", "0")) = 1 Then
                    GetEnabled = False                 'disable this control if the keep setting is denied by registry key (controlled IT policy)
                    Exit Function
                End If
            Case "UseSenderInfo"
            Case "NewMessage"
            Case "VersionInfo"
            Case Else
                DoLog(2, "GetEnabled for [" & control.Id & "] missing!")
        End Select
        Exit Function
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function

    ''' <summary>
    ''' Tooltips mostly reuse the same LG indices as the labels. Any unlisted ID falls back to the
    ''' LG(18) call used for ResetSelnemex.
    ''' </summary>
    Public Function GetToolTip(ByVal control As IRibbonControl) As String
        On Error GoTo Err
        GetToolTip = ""
        Select Case control.Id
            Case "SendSelnemex", "ResponseSendSelnemex"
                GetToolTip = LG(17, "", "", "", "", "", "")
            Case "ConvertSelnemexMain", "ConvertSelnemexInspector"
                GetToolTip = LG(47, "", "", "", "", "", "")
            Case "ReplySelnemex"
                GetToolTip = LG(14, "", "", "", "", "", "")
            Case "ReplyAllSelnemex"
                GetToolTip = LG(15, "", "", "", "", "", "")
            Case "ForwardSelnemex"
                GetToolTip = LG(13, "", "", "", "", "", "")
            Case "ResetSelnemex"
                GetToolTip = LG(18, "", "", "", "", "", "")
            Case "SelnemexMain"
                GetToolTip = LG(12, "", "", "", "", "", "")
            Case "InviteUser"
                GetToolTip = LG(48, "", "", "", "", "", "")
            Case "NewMessage"
                GetToolTip = LG(12, "", "", "", "", "", "")
            Case "UseIdentity"
                GetToolTip = LG(19, "", "", "", "", "", "")
            Case "SetProxy"
                GetToolTip = LG(50, "", "", "", "", "", "")
            Case "AutoReconvert"
                GetToolTip = LG(49, "", "", "", "", "", "")
            Case "KeepOriginal"
                GetToolTip = LG(42, "", "", "", "", "", "")
            Case "UseSenderInfo"
                GetToolTip = LG(44, "", "", "", "", "", "")
            Case Else
                GetToolTip = LG(18, "", "", "", "", "", "")
        End Select
        Exit Function
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function
    ''' <summary>
    ''' Only eight control IDs have a supertip. Every other ID returns an empty string.
    ''' </summary>
    Public Function GetSupertip(ByVal control As IRibbonControl) As String
        On Error GoTo Err
        GetSupertip = ""
        Select Case control.Id
            Case "SelnemexMain"
                GetSupertip = LG(71, "", "", "", "", "", "")
            Case "UseIdentity"
                GetSupertip = LG(53, "", "", "", "", "", "")
            Case "SetProxy"
                GetSupertip = LG(54, "", "", "", "", "", "")
            Case "AutoReconvert"
                GetSupertip = LG(55, "", "", "", "", "", "")
            Case "KeepOriginal"
                GetSupertip = LG(56, "", "", "", "", "", "")
            Case "UseSenderInfo"
                GetSupertip = LG(57, "", "", "", "", "", "")
            Case "ResetSelnemex"
                GetSupertip = LG(58, "", "", "", "", "", "")
            Case "InviteUser"
                GetSupertip = LG(59, "", "", "", "", "", "")
        End Select
        Exit Function
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function

    ''' <summary>
    ''' Every control is visible: the result starts as True and the tabReadMessage case changes
    ''' nothing.
    ''' </summary>
    Public Function GetVisible(ByVal control As IRibbonControl) As Boolean
        On Error GoTo Err
        GetVisible = True
        Select Case control.Id
            Case "tabReadMessage"
        End Select
        Exit Function
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function

    ''' <summary>
    ''' Computes the checked state of the toggle controls. Per-user values are read with GetSetting,
    ''' with defaults of 3 reminder days, AutoReconvert 0, KeepOriginal 0 and UseSenderInfo 1.
    ''' Policy values then override them. Reminder1 to Reminder6 stand for 1, 2, 3, 5, 7 and 10
    ''' days, and each is pressed only when activeDays equals its value.
    ''' </summary>
    Public Function GetPressed(ByVal control As IRibbonControl) As Boolean
        On Error GoTo Err
        GetPressed = False
        Dim activeDays As Integer = CInt(Val(GetSetting("selnemex Outlook AddIn", "Settings", "ReminderDays", "3")))
        Dim AutoReconvert As Integer = CInt(Val(GetSetting("selnemex Outlook AddIn", "Settings", "AutoReconvert", "0")))
        Dim keep As Integer = CInt(Val(GetSetting("selnemex Outlook AddIn", "Settings", "KeepOriginal", "0")))
        Dim usesender As Integer = CInt(Val(GetSetting("selnemex Outlook AddIn", "Settings", "UseSenderInfo", "1")))
        'force default settings if defined by admin
        If Val(readRegistrySetting("DenyChangeAutoConvert", "")) = 1 Then
            AutoReconvert = CInt(Val(readRegistrySetting("SetAutoConvert", "")))
        End If
        If Val(readRegistrySetting("DenyReminderSelection", "")) = 1 Then
            activeDays = CInt(Val(readRegistrySetting("SetReminderDays", "")))
            ' A policy value outside the six offered durations becomes 5. For example,
            ' SetReminderDays = 4 yields activeDays 5, so Reminder4 shows as pressed.
            If activeDays <> 1 And activeDays <> 2 And activeDays <> 3 And activeDays <> 5 And activeDays <> 7 And activeDays <> 10 Then
                activeDays = 5              'if wrong setting in place, set to a week for all users
            End If
        End If
        If Val(readRegistrySetting("DenyKeepOriginal", "")) = 1 Then
            keep = 0
        End If

        Select Case control.Id
            Case "Reminder1"
                If activeDays = 1 Then GetPressed = True
            Case "Reminder2"
                If activeDays = 2 Then GetPressed = True
            Case "Reminder3"
                If activeDays = 3 Then GetPressed = True
            Case "Reminder4"
                If activeDays = 5 Then GetPressed = True
            Case "Reminder5"
                If activeDays = 7 Then GetPressed = True
            Case "Reminder6"
                If activeDays = 10 Then GetPressed = True
            Case "AutoReconvert"
                If AutoReconvert = 1 Then GetPressed = True
            Case "KeepOriginal"
                If keep = 1 Then GetPressed = True
            Case "UseSenderInfo"
                If usesender = 1 Then GetPressed = True
            Case "UseIdentity"
                ' UseIdentity is pressed only when getConfig reports both that an identity file is
                ' in use and that the read succeeded.
                Dim tempObj As New accountConfig
                Dim tempData As selnemexAccountConfig = tempObj.getConfig(False, False)
                If tempData.UsingIdentityFile = True And tempData.Success = True Then
                    GetPressed = True
                End If
        End Select
        MyRibbon.InvalidateControl(control.Id)                      'Force refresh as there are times when oulook forgets to press a button ;-)
        Exit Function
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function

    ''' <summary>
    ''' Loads a PNG from the assembly's embedded resources for the listed control IDs. Other IDs get
    ''' Nothing, so no custom image is supplied for them.
    ''' </summary>
    Public Function GetImage(ByVal control As IRibbonControl) As Drawing.Bitmap
        Dim stream As System.IO.Stream = Nothing
        On Error GoTo Err
        Dim executing_assembly As Assembly = Assembly.GetExecutingAssembly()
        Select Case control.Id
            Case "SendSelnemex", "ResponseSendSelnemex"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_send_selnemex_32x32.png")

            Case "SelnemexMain"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_selnemex_32x32.png")

            Case "NewMessage"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_create.png")

            Case "ReplySelnemex"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_reply.png")

            Case "ReplyAllSelnemex"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_reply_all.png")

            Case "ForwardSelnemex"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_forward.png")

            Case "SubConfigSelnemex", "ReminderDuration"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_config.png")

            Case "ConvertSelnemexMain", "ConvertSelnemexInspector"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_convert.png")

            Case "InviteUser"
                stream = executing_assembly.GetManifestResourceStream("ralteRel.ico_invite.png")

            Case Else
        End Select
        If Not stream Is Nothing Then
            Dim myimage As New System.Drawing.Bitmap(stream)
            GetImage = myimage
        Else
            GetImage = Nothing
        End If
        Exit Function
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function

    ''' <summary>
    ''' Handles clicks on toggle controls and saves the new state with SaveSetting. For a reminder
    ''' button, that button's day count is stored whatever the pressed value, so clicking an already
    ''' pressed reminder keeps it selected. The invalidation at the end makes GetPressed redraw all
    ''' the toggles from the stored values.
    ''' </summary>
    Public Function selnemexCheckHandler(ByVal control As IRibbonControl, ByVal pressed As Boolean) As Boolean
        ' Stays 3 for controls that are not reminders, and is not saved for them.
        Dim activeDays As Integer = 3
        On Error GoTo Err
        selnemexCheckHandler = True
        DoLog(4, "Checkbox Ribbon-Event: " & control.Id & " (" & pressed.ToString & ")")
        Select Case control.Id
            Case "Reminder1"
                activeDays = 1
            Case "Reminder2"
                activeDays = 2
            Case "Reminder3"
                activeDays = 3
            Case "Reminder4"
                activeDays = 5
            Case "Reminder5"
                activeDays = 7
            Case "Reminder6"
                activeDays = 10
            Case "AutoReconvert"
                ' With DenyChangeAutoConvert = 1 the click is refused with a message. The
                ' invalidation below then resets the button to the policy value through
                ' GetPressed.
                If Val(readRegistrySetting("DenyChangeAutoConvert", "")) = 1 Then
                    Say("You are not allowed to change this setting (by registry)." & vbNewLine & vbNewLine & "Contact your IT administrator to release this restriction.", MessageBoxButtons.OK)
                Else
                    If pressed = True Then
                        SaveSetting("selnemex Outlook AddIn", "Settings", "AutoReconvert", "1")
                        Say(LG(62, "", "", "", "", "", ""), MessageBoxButtons.OK)
                    Else
                        SaveSetting("selnemex Outlook AddIn", "Settings", "AutoReconvert", "0")
                    End If
                End If
            Case "KeepOriginal"
                If pressed = True Then
                    SaveSetting("selnemex Outlook AddIn", "Settings", "KeepOriginal", "1")
                Else
                    SaveSetting("selnemex Outlook AddIn", "Settings", "KeepOriginal", "0")
                End If
            Case "UseSenderInfo"
                If pressed = True Then
                    SaveSetting("selnemex Outlook AddIn", "Settings", "UseSenderInfo", "1")
                Else
                    SaveSetting("selnemex Outlook AddIn", "Settings", "UseSenderInfo", "0")
                End If
            Case "UseIdentity"
                Dim myConfig As New accountConfig
                Dim tempData As selnemexAccountConfig = myConfig.getConfig(False, True)
                ' When an identity file is in use, the click asks for confirmation before calling
                ' RemoveIdentity. Otherwise InstallIdentity runs without a prompt.
                If tempData.UsingIdentityFile = True Then
                    Dim res As DialogResult = MessageBox.Show(LG(63, "", "", "", "", "", ""), "selnemex Outlook AddIn", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    If res = Windows.Forms.DialogResult.Yes Then
                        myConfig.RemoveIdentity()
                    End If
                Else
                    myConfig.InstallIdentity()
                End If
                MyRibbon.InvalidateControl("UseIdentity")
        End Select
        ' Like "Reminder#" matches "Reminder" followed by exactly one digit, so Reminder1 to
        ' Reminder6 store their day count. For example, Reminder5 stores 7.
        If control.Id Like "Reminder#" Then SaveSetting("selnemex Outlook AddIn", "Settings", "ReminderDays", activeDays)
        If MyRibbon IsNot Nothing Then
            MyRibbon.InvalidateControl("Reminder1")
            MyRibbon.InvalidateControl("Reminder2")
            MyRibbon.InvalidateControl("Reminder3")
            MyRibbon.InvalidateControl("Reminder4")
            MyRibbon.InvalidateControl("Reminder5")
            MyRibbon.InvalidateControl("Reminder6")
            MyRibbon.InvalidateControl("AutoReconvert")
            MyRibbon.InvalidateControl("KeepOriginal")
            MyRibbon.InvalidateControl("UseSenderInfo")
            MyRibbon.InvalidateControl("UseIdentity")
        End If
        Exit Function
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
        Exit Function
    End Function
    ''' <summary>
    ''' Dispatches every ribbon button click by control ID. For the explorer convert, reply,
    ''' reply-all and forward buttons, it first finds a target item. That is the item of the
    ''' inspector hosting the button, if it is an IPM.Note or an NDR report; otherwise it is the
    ''' first selected explorer item, which must be of those classes too. Separately, maPair is
    ''' taken from the active inspector and is the target for sending and for the inspector convert
    ''' button. The objects gathered are passed to CleanupObject at the end.
    ''' </summary>
    Public Sub selnemexHandler(ByVal Ctrl As IRibbonControl)
        Dim NewItem As MailItem = Nothing
        Dim maPair As MailItem = Nothing
        Dim myNewMail As MailItem = Nothing
        Dim myNewProps As Outlook.UserProperty = Nothing
        Dim myNewMailProps As Outlook.UserProperties
        Dim myExplorer As Outlook.Explorer = Nothing
        Dim useInline As MailItem
        Dim lastPos As String = "init"
        Dim inlineType As Integer = 0
        'Inspector investigation
        On Error GoTo Err
        DoLog(4, "Ribbon-Event: " & Ctrl.Id)

        lastPos = "get current item"

        Dim mExplorer As Outlook.Explorer = MyApplication.ActiveExplorer()
        ' Resume Next covers the selection read and the item lookup below. Err.Number from the
        ' selection read decides whether the item lookup is tried at all.
        On Error Resume Next
        Dim mSelection As Outlook.Selection = mExplorer.Selection

        If Ctrl.Id = "ConvertSelnemexMain" Or Ctrl.Id = "ReplySelnemex" Or Ctrl.Id = "ReplyAllSelnemex" Or Ctrl.Id = "ForwardSelnemex" Then
            If Err.Number = 0 Then
                ' Ctrl.Context is the window hosting the button. When it is not an Inspector, this
                ' assignment fails, Resume Next skips it and myInspe stays Nothing, so the
                ' explorer selection is used instead.
                Dim myInspe As Inspector = Ctrl.Context
                If myInspe IsNot Nothing Then
                    NewItem = myInspe.CurrentItem
                    Dim myMsgClass As String = NewItem.MessageClass
                    DoLog(4, "Selected Control.Context item is of type [" & myMsgClass & "]")
                    If myMsgClass <> "IPM.Note" And myMsgClass <> "REPORT.IPM.Note.NDR" Then
                        DoLog(4, "selnemexHandler detected a non IPM.Note or REPORT.IPM.Note.NDR item as Inspector Context! Try further...")
                        CleanupObject(NewItem, Nothing, Nothing)
                    End If
                End If
                If mSelection.Count > 0 And NewItem Is Nothing Then
                    NewItem = mSelection.Item(1)
                    Dim myMsgClass As String = NewItem.MessageClass
                    DoLog(4, "Selected item is of type [" & myMsgClass & "]")
                    If myMsgClass <> "IPM.Note" And myMsgClass <> "REPORT.IPM.Note.NDR" Then
                        DoLog(2, "selnemexHandler detected a non IPM.Note or REPORT.IPM.Note.NDR item as selected! Will do nothing...")
                        CleanupObject(mSelection, mExplorer, NewItem)
                        SayWarn(LG(74, "", "", "", "", "", ""), MessageBoxButtons.OK)
                        Exit Sub
                    End If
                End If
                If NewItem Is Nothing Then          'No item could be found in ANY way
                    DoLog(4, "No item selected. I can't work without any item. Will do nothing...")
                    CleanupObject(mSelection, mExplorer, Nothing)
                    SayWarn(LG(74, "", "", "", "", "", ""), MessageBoxButtons.OK)
                    Exit Sub
                End If
            Else
                CleanupObject(NewItem, Nothing, Nothing)
            End If
        End If

        On Error GoTo Err
        lastPos = "Get it from Inspector"
        ' maPair is read from the active inspector for every button, including those that work
        ' from the selection. It is Nothing when no inspector window is active.
        Dim myInpe As Inspector = MyApplication.ActiveInspector()
        If Not IsNothing(myInpe) Then
            maPair = myInpe.CurrentItem
        Else
            DoLog(3, "Got no mailitem from Application.ActiveInspector.CurrentItem")
        End If
        CleanupObject(myInpe, Nothing, Nothing)

        On Error GoTo Err
        lastPos = "before switching with " & Ctrl.Id

        Select Case Ctrl.Id
            Case "SendSelnemex", "ResponseSendSelnemex"
                If Ctrl.Id = "ResponseSendSelnemex" Then
                    lastPos = "Using Response version"

                    DoLog(3, "Use InlineResponse variant for handling message")
                    CleanupObject(maPair, Nothing, Nothing)
                    myExplorer = MyApplication.ActiveExplorer
                    ' ActiveInlineResponse is read late-bound through reflection on the Explorer.
                    ' When an inline response exists, it replaces maPair as the item to send.
                    useInline = myExplorer.GetType().InvokeMember("ActiveInlineResponse", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.GetProperty, Nothing, myExplorer, Nothing)
                    If Not IsNothing(useInline) Then
                        'pick the mail object from another variable here as we got a hammer from Microsoft/Outlook (again):
                        lastPos = "got good mailobject for response version"
                        maPair = useInline
                        ' maPair now holds the inline item and is released at the end.
                        useInline = Nothing

                        inlineType = 1
                    Else
                        DoLog(1, "I was not able to get the ActiveInlineResponse object of the message!")
                    End If
                    CleanupObject(useInline, Nothing, Nothing)
                End If
                lastPos = "Call ConvertAndSend method"
                ' When conversion returns False, nothing is closed or deleted, so the original
                ' compose stays as it was.
                If selnemex_ConvertAndSend(maPair) Then
                    lastPos = "Before closing inspector"
                    If inlineType = 1 Then
                        lastPos = "Before closing inspector inline"
                        DoLog(3, "Closing message object using InlineResponse variant")
                        ' For an inline response, Redemption's SafeExplorer discards the response
                        ' in the explorer, and the item is then deleted. KeepOriginal is not
                        ' consulted on this path.
                        Dim mySafeExplorer As New Redemption.SafeExplorer
                        lastPos = "Before closing inspector 1"
                        mySafeExplorer.Item = myExplorer
                        lastPos = "Before closing inspector 2"
                        mySafeExplorer.ActiveInlineResponseDiscard()
                        lastPos = "Before closing inspector 3"
                        CleanupObject(mySafeExplorer, Nothing, Nothing)
                        lastPos = "Before closing inspector 4"
                        maPair.Delete()
                    Else
                        'Standard dialog, not an inline replacement!
                        ' we have to escape on an error to protect from the displayed error in on error possitions!!!
                        On Error Resume Next
                        lastPos = "Before closing inspector standard"
                        DoLog(3, "Closing message object using standard variant")
                        ' GetInspector can fail under Resume Next. On failure the standard path
                        ' skips both the closing and the deletion check and just clears the error.
                        Dim myInspector As Outlook.Inspector = maPair.GetInspector
                        If Err.Number = 0 Then
                            lastPos = "Before closing inspector 5"
                            myInspector.Close(Outlook.OlInspectorClose.olDiscard)
                            CleanupObject(myInspector, Nothing, Nothing)
                            ' we have to continue getting the usual error messages from on error line on from here!!!
                            On Error GoTo Err
                            lastPos = "Before closing inspector 6"
                            Dim keepOriginal As Integer = CInt(Val(GetSetting("selnemex Outlook AddIn", "Settings", "KeepOriginal", "0")))
                            If Val(readRegistrySetting("DenyKeepOriginal", "")) = 1 Then keepOriginal = 0
                            ' Follows the same rule as Application_ItemSend: a saved original is
                            ' deleted unless KeepOriginal is 1 and DenyKeepOriginal does not
                            ' override it.
                            If maPair.Saved = True And keepOriginal = 0 Then
                                'delete it if it has been saved (as draft or whatever)
                                DoLog(3, "Original mailitem seems saved (draft?), so I delete it...")
                                selnemex_DeleteMail(maPair)
                            End If
                        Else
                            CleanupObject(myInspector, Nothing, Nothing)
                            Err.Clear()
                        End If
                        ' we have to continue getting the usual error messages from on error line on from here!!!
                        On Error GoTo Err
                    End If


                End If
                CleanupObject(myExplorer, Nothing, Nothing)
            Case "ConvertSelnemexMain"
                'When Selection shown anything... this is also ok for ConvertSelnemexInspector
                If NewItem Is Nothing Then Exit Select
                ' When findDecryptedCopy returns True, nothing more happens here. Only when it
                ' returns False is the item reconverted and the result displayed.
                If Not findDecryptedCopy(NewItem, True) Then
                    myNewMail = selnemex_ReconvertRegimail(NewItem)
                    If Not myNewMail Is Nothing Then
                        ' The flag is cleared without invalidating the ribbon, so the buttons show
                        ' the change only on the next refresh, such as the next SelectionChange.
                        enabled_ReconvertPossible = False
                        myNewMail.Display()
                    End If
                End If
            Case "ConvertSelnemexInspector"
                If maPair Is Nothing Then Exit Select
                If Not findDecryptedCopy(maPair, True) Then
                    myNewMail = selnemex_ReconvertRegimail(maPair)
                    If Not myNewMail Is Nothing Then
                        enabled_ReconvertPossible = False
                        myNewMail.Display()
                    End If
                End If
            Case "ReplySelnemex"
                If NewItem Is Nothing Then Exit Select
                ' The reply is created from NewItem, tagged, saved, displayed and queued in
                ' selnemexToCleanup, so SomethingToCleanup can delete it if it is closed while
                ' still empty. ReplyAll and Forward below follow the same steps.
                myNewMail = NewItem.Reply()
                myNewMailProps = myNewMail.UserProperties
                ' Application_ItemSend checks this SendAsSelnemex yes/no property to route the
                ' draft through conversion.
                myNewProps = myNewMailProps.Add("SendAsSelnemex", Outlook.OlUserPropertyType.olYesNo)
                myNewProps.Value = True
                CleanupObject(myNewMailProps, Nothing, Nothing)

                myNewMail.Save()
                myNewMail.Display()
                ' EntryID is read after Save, because an item that has never been saved has no
                ' EntryID yet.
                selnemexToCleanup.Add(myNewMail.EntryID)
            Case "ReplyAllSelnemex"
                If NewItem Is Nothing Then Exit Select

                myNewMail = NewItem.ReplyAll()
                myNewMailProps = myNewMail.UserProperties
                myNewProps = myNewMailProps.Add("SendAsSelnemex", Outlook.OlUserPropertyType.olYesNo)
                myNewProps.Value = True
                CleanupObject(myNewMailProps, Nothing, Nothing)

                myNewMail.Save()
                myNewMail.Display()
                selnemexToCleanup.Add(myNewMail.EntryID)
            Case "ForwardSelnemex"
                If NewItem Is Nothing Then Exit Select

                myNewMail = NewItem.Forward()
                myNewMailProps = myNewMail.UserProperties
                myNewProps = myNewMailProps.Add("SendAsSelnemex", Outlook.OlUserPropertyType.olYesNo)
                myNewProps.Value = True
                CleanupObject(myNewMailProps, Nothing, Nothing)

                myNewMail.Save()
                myNewMail.Display()
                selnemexToCleanup.Add(myNewMail.EntryID)
            Case "ResetSelnemex"
                If MessageBox.Show(LG(77, "", "", "", "", "", ""), "selnemex Outlook AddIn", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Yes Then
                    Dim resetAccountConfig As New accountConfig
                    resetAccountConfig.ClearConfig()                         'This will be detected in GetAccountSettings and the registration wizard will start automatically;-)
                    Say(LG(78, "", "", "", "", "", ""), MessageBoxButtons.OK)
                End If
            Case "SetProxy"
                ' SetProxy proceeds only when createSelnemexContext succeeds. On failure the
                ' method returns before the final CleanupObject calls.
                If Not createSelnemexContext(False, True) Then
                    DoLog(1, "Failed to get valid context. Stop SetProxy (Ribbon).")
                    Exit Sub
                End If
                Dim proxyChange As New ProxyForm
                proxyChange.ShowDialog()
            Case "SelnemexMain", "NewMessage"
                myNewMail = selnemex_PrepareNewRegimail()
                myNewMail.HTMLBody = "<html></html>"            'This is needed to initialize the rte window as the rte object is not loaded until the first click into the mail body!
                myNewMail.Display()
            Case "InviteUser"
                RunSelnemexInvite()
            Case "VersionInfo"
                SwitchDebug()
            Case Else
                DoLog(2, "Missing selnemexHandler for " & Ctrl.Id)
        End Select
        ' These calls run on every path that reaches the end of the Select. The early exits for a
        ' wrong or missing item pass only the selection, the explorer and the item.
        CleanupObject(mSelection, mExplorer, myNewMail)
        CleanupObject(myNewProps, NewItem, maPair)
        Exit Sub
' Retry re-runs the failing statement. Cancel leaves without reaching the cleanup calls.
Err:        Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number _
                             & vbCr & "LastPos: " & lastPos, MessageBoxButtons.RetryCancel)
            Case Windows.Forms.DialogResult.Retry
                Resume
        End Select
    End Sub


    'Helper functions
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        ' Compares the manifest resource names case-insensitively, so the requested name matches
        ' whatever its letter case, and returns the full text of the first match. Nothing is
        ' returned when no name matches.
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        Dim i As Integer
        For i = 0 To resourceNames.Length - 1
            If [String].Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                ' Using closes the reader, and with it the resource stream, even though ReadToEnd
                ' returns from inside the block.
                Using resourceReader As StreamReader = New StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        Return Nothing
    End Function


#End Region

End Class

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

''' <summary>
''' The part of start-up that runs from Ribbon_Load, once the ribbon is available, and the
''' handlers it registers.
''' </summary>
Partial Public Class Connect

    Private Sub RunAddInStartup()
        ' lastPos names the step that was running when the Err handler fires. It goes into the
        ' error dialog, so a Retry or Ignore choice can be matched to that step.
        Dim lastPos As String = "Load language"
        On Error GoTo Err
        ' Ribbon_Load runs for each ribbon that is loaded; the start-up runs with the first one.
        If InspectorCloseHandlerSet Then Exit Sub

        DoLog(4, "Run add-in startup")
        LoadLanguage(GetOSLanguage())

        lastPos = "Bind RDOSession"
        DoLog(4, "Bind RDOSession to the Outlook session")
        ' Binding RDOSession to Outlook's MAPI session first makes the Redemption stores listed
        ' further down those of the running Outlook profile.
        RDOSession.MAPIOBJECT = MyApplication.Session.MAPIOBJECT

        lastPos = "Get explorer and inspectors"
        DoLog(4, "Get active explorer and inspectors")
        MyExplorer = MyApplication.ActiveExplorer()
        MyInspectors = MyApplication.Inspectors
        AddHandler MyInspectors.NewInspector, AddressOf MyInspectors_NewInspector
        ' The flag is set only once the NewInspector handler is attached. If a step before this
        ' fails and the user aborts, the next Ribbon_Load runs the start-up again from the top.
        InspectorCloseHandlerSet = True

        lastPos = "Register ItemSend"
        DoLog(4, "Register ItemSend handler")
        AddHandler MyApplication.ItemSend, AddressOf Application_ItemSend

        lastPos = "Observe inboxes"
        Dim stores As Redemption.RDOStores = RDOSession.Stores
        For i As Integer = 1 To stores.Count
            Dim store As Redemption.RDOStore = stores.Item(i)
            Dim inbox As Redemption.RDOFolder = Nothing
            ' An error from GetDefaultFolder is swallowed here so that it does not jump to Err.
            ' inbox then stays Nothing and that store is skipped. The normal handler is restored
            ' right after.
            On Error Resume Next
            inbox = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
            Err.Clear()
            On Error GoTo Err
            If inbox IsNot Nothing Then
                DoLog(4, "Observe inbox of store [" & store.Name & "]")
                ' The store and its Items collection are kept in ObservedStores and
                ' ObservedFolderItems. This keeps the collection whose ItemAdd is subscribed
                ' referenced for as long as those lists hold it.
                Dim observer As New StoreEvent
                observer.InboxItems = inbox.Items
                AddHandler observer.InboxItems.ItemAdd, AddressOf observer.FolderEvent_OnItemAdd
                ObservedStores.Add(store)
                ObservedFolderItems.Add(observer.InboxItems)
            End If
        Next

        lastPos = "Start timer"
        ' AddIn recently started: reconversion waits some seconds from now.
        selnemexLastIngoingTime = Now
        DoLog(4, "Start sentinel timer")
        ' The interval is 1000 ms. Without a SynchronizingObject, System.Timers.Timer raises
        ' Elapsed on a thread-pool thread, not on Outlook's UI thread.
        selnemexTimer = New System.Timers.Timer(1000)
        AddHandler selnemexTimer.Elapsed, AddressOf SentinelTimer
        selnemexTimer.Start()

        lastPos = "Migrate settings"
        Dim startupConfig As New accountConfig
        ' getConfig is called here without login and without error dialogs. Success is False when
        ' the toolkit context has no username, and that is what starts the migration.
        If Not startupConfig.getConfig(False, False).Success Then
            DoLog(3, "No configuration in the add-in folder yet. Look for older settings...")
            ' importOldSettings leaves its errors to the caller: they are logged and start-up
            ' goes on.
            On Error Resume Next
            importOldSettings()
            If Err.Number <> 0 Then DoLog(2, "Migration of older settings stopped: " & Err.Description)
            Err.Clear()
            On Error GoTo Err
        End If

        lastPos = "Check for update"
        CheckForUpdate()

        DoLog(3, "AddIn startup done")
        Exit Sub

' Retry re-runs the line that failed, so a lasting failure brings the dialog back. Ignore
' continues with the next line. Abort falls out of the Select and ends the Sub.
Err:    Select Case SayError(Err.Description & vbCr _
                             & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                             & vbCr & vbCr & "Error-Number: " & Err.Number _
                             & vbCr & "LastPos: " & lastPos, MessageBoxButtons.AbortRetryIgnore)
            Case DialogResult.Retry
                Resume
            Case DialogResult.Ignore
                Resume Next
        End Select
    End Sub

    ''' <summary>
    ''' Registers MailItem_BeforeAttachmentOpen for each mail opened in an inspector.
    ''' </summary>
    Private Shared Sub MyInspectors_NewInspector(ByVal Inspector As Outlook.Inspector)
        On Error GoTo Err
        ' CurrentItem can be any kind of Outlook item. Only mail items get the
        ' BeforeAttachmentOpen handler.
        Dim item As Object = Inspector.CurrentItem
        If TypeOf item Is Outlook.MailItem Then
            DoLog(4, "New inspector for mail [" & item.Subject & "]: register BeforeAttachmentOpen")
            AddHandler CType(item, Outlook.MailItem).BeforeAttachmentOpen, AddressOf MailItem_BeforeAttachmentOpen
        End If
        Exit Sub
' Errors here are only logged at level 2, so opening an inspector never shows a dialog.
Err:    DoLog(2, "NewInspector: " & Err.Description)
    End Sub

End Class

' Reacts to items added to a watched folder by queuing qualifying mail for later reconversion. The
' add handler first checks a global skip flag and the auto-reconvert setting, then passes the item
' to a filter. The filter keeps only non-hidden IPM.Note messages and appends their EntryID to the
' shared Connect.selnemexToReconvert list. Both handlers show an error dialog whose Retry reruns
' the failing statement.
Imports Redemption
Imports System.Windows.Forms

Class StoreEvent

    Public InboxItems As RDOItems
    Public Sub FolderEvent_OnItemAdd(Msg As Object)
        On Error GoTo ErrHandler

        SelnemexLogging.DoLog(4, "New event: FolderEvent_OnItemAdd()")
        If Connect.selnemexDoNotCheckIncomming Then
            SelnemexLogging.DoLog(4, "Skip OnMessageCreated event!")
            Exit Sub
        End If

        ' The timestamp is updated before the auto-reconvert check, so it changes even when
        ' nothing is queued.
        Connect.selnemexLastIngoingTime = Now()
        Dim selnemexAutoReconvert As Integer

        ' A policy value of 1 overrides the user's own AutoReconvert choice; Val yields 0 for
        ' empty or non-numeric text, which disables the feature.
        If Val(modCommon.readRegistrySetting("DenyChangeAutoConvert", "")) = 1 Then
            selnemexAutoReconvert = Val(modCommon.readRegistrySetting("SetAutoConvert", ""))
        Else
            selnemexAutoReconvert = Val(GetSetting("selnemex Outlook AddIn", "Settings", "AutoReconvert", "0"))
        End If

        'Is auto-reconvert disabled?
        If selnemexAutoReconvert = 0 Then Exit Sub

        'Wir geben aus
        SelnemexLogging.DoLog(4, "Verify auto-reconvert now...")

        HandleNewMessage(Msg)

        Exit Sub
ErrHandler:
        Dim Response As DialogResult = modCommon.SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If (Response = DialogResult.Retry) Then
            ' Resume re-executes the statement that raised the error; Cancel just leaves the sub.
            Resume
        End If
    End Sub

    Private Sub HandleNewMessage(ByRef Msg As Object)
        On Error GoTo ErrHandler

        If Msg.MessageClass <> "IPM.Note" Then
            modCommon.CleanupObject(Msg, Nothing, Nothing)
            SelnemexLogging.DoLog(4, "Do not process other than mail messages!")
            Exit Sub
        End If

        'Check if this item is meant to be hidden
        If Msg.Fields(MAPITags.PR_MESSAGE_FLAGS) And 64 Then
            SelnemexLogging.DoLog(4, "Do not process hidden messages!")
            modCommon.CleanupObject(Msg, Nothing, Nothing)
            Exit Sub
        End If

        SelnemexLogging.DoLog(4, "Event was fired for message: [" & Msg.Subject & "]")
        ' Only the EntryID is stored, not the item object itself.
        Connect.selnemexToReconvert.Add(Msg.EntryID)

        Exit Sub

ErrHandler:
        Dim Response As DialogResult = modCommon.SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If (Response = DialogResult.Retry) Then
            Resume
        End If
    End Sub
End Class

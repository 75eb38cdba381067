' Helpers for an Outlook add-in that uses the Outlook object model together with the Redemption
' library. On the receiving side they turn a mail carrying an .rgf/.rgp attachment into a readable
' copy, using decryptRGF. On the sending side they turn a draft into a new mail built by
' classRDOFunctions. Supporting code resolves stores, accounts, sender and recipient addresses,
' moves or deletes items, and shows a shared progress window. Several operations set
' Connect.selnemexDoNotCheckIncomming to True while they run and set it back to False on their
' exits. Errors open a SayError dialog that shows a step marker string, and Retry re-executes the
' failing statement.
Option Explicit On

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Microsoft.Office.Interop

''' <summary>
''' Not COM-visible, so these Friend helpers are not exposed to COM through the add-in assembly.
''' </summary>
<ComVisible(False)>
Friend Module modSelnemexFunctions

#Region "MAPI tags needed for some helper functions"

    ''' <summary>
    ''' Each MAPI tag holds the property id in its high 16 bits and the value type in its low 16
    ''' bits: 001E is an 8-bit string, 0040 a time, 0003 an integer, 0102 binary, 001F a Unicode
    ''' string and 000B a boolean. They are passed to MAPIUtils.HrGetOneProp/HrSetOneProp or to
    ''' Fields() further down.
    ''' </summary>
    Private Const PR_ADDRTYPE As Integer = &H3002001E
    Private Const PR_SMTP_ADDRESS As Integer = &H39FE001E

    Private Const PR_MESSAGE_CLASS As Integer = &H1A001E

    ''' <summary>
    ''' Written onto a reconverted copy so that it carries the received time of the original rather
    ''' than the time it was copied.
    ''' </summary>
    Private Const PR_MESSAGE_DELIVERY_TIME As Integer = &HE060040


    Private Const PR_CREATION_TIME As Integer = &H30070040

    ''' <summary>
    ''' Written with value 2 onto a reconverted copy only when setting Sensitivity through Outlook
    ''' fails.
    ''' </summary>
    Private Const PR_SENSITIVITY As Integer = &H360003

    ''' <summary>
    ''' These three are read from the original and written onto the reconverted copy, so both items
    ''' share the conversation data.
    ''' </summary>
    Private Const PR_CONVERSATION_INDEX As Integer = &H710102
    Private Const PR_CONVERSATION_KEY As Integer = &HB0102
    Private Const PR_CONVERSATION_TOPIC As Integer = &H70001F

    Private Const PR_CONVERSION_EITS As Integer = &HC0102
    Private Const PR_CONVERSION_PROHIBITED As Integer = &H3A03000B
    Private Const PR_CONVERSION_WITH_LOSS_PROHIBITED As Integer = &HD000B

#End Region

#Region "globally used variables"

    ''' <summary>
    ''' Holds the one progress window of the module; Nothing means no window is open.
    ''' </summary>
    Private myProgress As Form

#End Region


    ''' <summary>
    ''' shows a progress window indicating the running conversion, and a cancel button to abort
    ''' </summary>
    ''' <param name="showing"></param>
    ''' <remarks></remarks>
    Public Sub showProgress(showing As Boolean)
        If showing Then
            ' A call with True while a window is already open does nothing, so at most one
            ' progress window exists.
            If myProgress Is Nothing Then
                myProgress = New progressForm
                myProgress.Show()
            End If
        Else
            If myProgress IsNot Nothing Then
                ' Setting the field back to Nothing lets the next showProgress(True) create a
                ' fresh form; a False call with no open window does nothing.
                myProgress.Close()
                myProgress = Nothing
            End If
        End If
    End Sub



    ''' <summary>
    ''' sets the original message into the sent folder. a copy of the message is created and the original moved.
    ''' returns the new sent item if successfull. nothing otherwise.
    ''' </summary>
    ''' <param name="MailObject"></param>
    ''' <returns></returns>
    Public Function selnemex_ReconvertRegimail(ByVal MailObject As Outlook.MailItem) As Outlook.MailItem
        ' Every pCurrStep assignment records the step reached, so the error dialog can show where
        ' the failure happened.
        On Error GoTo errorhandler

        Dim pCurrStep As String = "1"
        Dim myDocument As Redemption.RDOMail
        Dim myCopy As Outlook.MailItem
        Dim RDOAttachments As Redemption.RDOAttachments
        Dim TargetAttachment As Redemption.RDOAttachment = Nothing
        pCurrStep = "2"
        Dim myMAPIUtils As New Redemption.MAPIUtils
        pCurrStep = "Init"
        ' The result stays Nothing until the copy has been saved near the end, so every early exit
        ' returns Nothing.
        selnemex_ReconvertRegimail = Nothing

        ' ActiveSync items are refused before the incoming check flag is touched, so this exit
        ' does not need Cleanup.
        If selnemex_IsActiveSyncAccount(MailObject) Then
            SayWarn(LG(72), MessageBoxButtons.OK)
            Exit Function
        End If

        'disable new mail check (in outlook return false)
        Connect.selnemexDoNotCheckIncomming = True

        ' Decryption runs in the decryptRGF constructor; the window only covers that call, and its
        ' results are then read through success, bodyHtml, bodyText and attachments.
        showProgress(True)
        Dim myRGFContent As New decryptRGF(MailObject)
        showProgress(False)
        ' A failed decryption still goes through Cleanup, so the incoming check flag is turned
        ' back on.
        If Not myRGFContent.success Then
            GoTo Cleanup
        End If

        pCurrStep = "Create duplicate of mail object"
        DoLog(4, "Now creating duplicate of the mailitem to reconvert")
        ' All edits go to this copy; the original is only read from.
        myCopy = MailObject.Copy

        If myCopy Is Nothing Then
            DoLog(1, "Can not get mailobject duplicate")
            SayError("Can not duplicate mailitem. Try turning off local virus scanners and turn off any third party Outlook AddIns. If the problem stays, please contact selnemex support at support@mailvendor.example.", MessageBoxButtons.OK)
            GoTo Cleanup
        End If
        pCurrStep = "Get RDOMail reference from duplicated mail object"

        ' The same copy is also opened as an RDOMail, because attachments and categories are
        ' edited through Redemption while subject, body and save go through the Outlook object.
        myDocument = Connect.RDOSession.GetRDOObjectFromOutlookObject(myCopy)

        pCurrStep = "Before removing rgf/rgp file from message"
        RDOAttachments = myDocument.Attachments
        ' The loop runs from the last attachment down to the first, and it stops after the first
        ' name ending in .rgf or .rgp (any case). Example: [a.pdf, msg.RGF] checks index 2 first,
        ' deletes it and exits.
        For i As Integer = RDOAttachments.Count To 1 Step -1
            TargetAttachment = RDOAttachments.Item(i)
            Dim myFilename As String = LCase(TargetAttachment.FileName)
            If Err.Number <> 0 Then Exit For
            If Right(LCase(myFilename), 4) = ".rgf" Or Right(LCase(myFilename), 4) = ".rgp" Then
                TargetAttachment.Delete()
                Exit For
            End If
            ' Each non-matching attachment is released inside the loop; after an Exit For, the
            ' matched one is released below.
            CleanupObject(TargetAttachment)
        Next i
        CleanupObject(TargetAttachment)


        pCurrStep = "Before updating message subject"
        ' update subject with selnemex reconverted postfix
        If InStr(1, MailObject.Subject, LG(46), CompareMethod.Text) < 1 Then
            myCopy.Subject = MailObject.Subject & " " & LG(46)
        Else
            myCopy.Subject = MailObject.Subject
        End If


        'read rgf content
        pCurrStep = "Before extracting RGF message body"
        ' The HTML body is preferred and passed through FixImageLink first; only an empty HTML
        ' body falls back to the plain text body.
        Dim MailBody As String = myRGFContent.bodyHtml
        If MailBody <> "" Then
            MailBody = FixImageLink(MailBody)
            myCopy.HTMLBody = MailBody
        Else
            MailBody = myRGFContent.bodyText
            myCopy.Body = MailBody
        End If

        pCurrStep = "Before adding attachments to new mailobject"
        'copy attachments to reconverted new mail
        For Each myatt As rgfAttachment In myRGFContent.attachments
            DoLog(5, myatt.filename & " - " & Str(myatt.data.Length))
            TargetAttachment = RDOAttachments.Add(myatt.data, Outlook.OlAttachmentType.olByValue)
            TargetAttachment.FileName = myatt.filename
            TargetAttachment.DisplayName = myatt.filename
            CleanupObject(TargetAttachment)
        Next myatt

        'work on new mail object
        myDocument.Categories = "regimail"
        ' The Redemption references are released before the Outlook-side property writes and Save
        ' that follow.
        CleanupObject(RDOAttachments, myDocument)

        ' First tries the Outlook object model and falls back to writing the raw property with
        ' value 2 (private). A failure of the fallback is cleared, not reported.
        On Error Resume Next
        pCurrStep = "Before updating sensitivity flag (to private) - first try"
        myCopy.Sensitivity = Outlook.OlSensitivity.olPrivate
        If Err.Number <> 0 Then
            Err.Clear()
            pCurrStep = "Before updating sensitivity flag (to private) - second try"
            myMAPIUtils.HrSetOneProp(myCopy, PR_SENSITIVITY, CInt(2), True)
        End If
        Err.Clear()

        On Error Resume Next
        pCurrStep = "Set timestamp (try to correct before first Save() called)"
        ' The delivery time is set before the first Save. It is converted with ConvertSystemtoUTC
        ' because the raw MAPI property is written directly. Giving the copy the original's
        ' received time is what lets findDecryptedCopy's time window match it later.
        myMAPIUtils.HrSetOneProp(myCopy, PR_MESSAGE_DELIVERY_TIME, ConvertSystemtoUTC(MailObject.ReceivedTime), True)
        pCurrStep = "Set conversation values (index, topic)"
        ' The conversation values are copied raw from the original. Under Resume Next, any failed
        ' read or write is skipped, and the Err.Clear below discards it.
        Dim ConversationIndex = myMAPIUtils.HrGetOneProp(MailObject, PR_CONVERSATION_INDEX)
        myMAPIUtils.HrSetOneProp(myCopy, PR_CONVERSATION_INDEX, ConversationIndex, False)
        Dim ConversationKey = myMAPIUtils.HrGetOneProp(MailObject, PR_CONVERSATION_KEY)
        myMAPIUtils.HrSetOneProp(myCopy, PR_CONVERSATION_KEY, ConversationKey, False)
        Dim ConversationTopic As String = myMAPIUtils.HrGetOneProp(MailObject, PR_CONVERSATION_TOPIC)
        myMAPIUtils.HrSetOneProp(myCopy, PR_CONVERSATION_TOPIC, ConversationTopic, False)
        Err.Clear()
        On Error GoTo errorhandler

        pCurrStep = "Before third save"
        ' Save is retried up to 20 times with 100 ms pauses, about 2 seconds in total. Example:
        ' two failures and then success give saveTries = 2 and 200 ms of waiting. If all tries
        ' fail, the error is cleared and the method carries on.
        Dim saveTries As Integer = 0
        On Error Resume Next
        Do
            myCopy.Save()
            If Err.Number <> 0 Then
                System.Threading.Thread.Sleep(100)
                saveTries += 1
            End If
        Loop While Err.Number <> 0 And saveTries < 20
        Err.Clear()
        On Error GoTo errorhandler

        ' The folders are compared by EntryID. If the copy ended up in a different folder, it is
        ' moved into the original's folder, and the item returned by Move becomes the result.
        Dim OldParent = myCopy.Parent
        Dim NewParent = MailObject.Parent
        If OldParent.EntryID = NewParent.EntryID Then
            pCurrStep = "Before assigning result MailItem as return value"
            DoLog(4, "Assigning result MailItem as return value")
            selnemex_ReconvertRegimail = myCopy
        Else
            pCurrStep = "Before assigning result MailItem as return value and moving copied mail to source folder"
            DoLog(4, "Assigning result MailItem as return value and moving copied mail to source folder")
            selnemex_ReconvertRegimail = myCopy.Move(NewParent)

        End If
        CleanupObject(NewParent, OldParent)

' Reached from the normal path, from a refused decryption, from a failed duplicate and from a
' cancelled error. It re-enables the incoming mail check disabled above.
Cleanup:
        Connect.selnemexDoNotCheckIncomming = False
        pCurrStep = "Before last cleanup"

        CleanupObject(myMAPIUtils)
        DoLog(4, "Reconversion finished")
        Exit Function

errorhandler:
        ' MethodBase.GetCurrentMethod supplies the method name for the dialog text, next to the
        ' description, error number and last step.
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & pCurrStep, MessageBoxButtons.RetryCancel)
        ' Retry re-runs the failing statement; Cancel leaves the method through Cleanup with the
        ' result assigned so far, Nothing unless the last step was reached.
        If ret = DialogResult.Retry Then Resume
        Resume Cleanup
    End Function

    ''' <summary>
    ''' decides whether a mailitem is used through ActiveSync or not.
    ''' basis for decision is to check the parent store for existance of a "Customer" property.
    ''' </summary>
    ''' <param name="Mailobject"></param>
    ''' <returns></returns>
    Public Function selnemex_IsActiveSyncAccount(ByRef Mailobject As Outlook.MailItem) As Boolean
        ' The result is True only when the account found for the item has type atEAS. Both
        ' branches below only serve to obtain that RDOAccount.
        On Error GoTo errorhandler
        Dim msg As Redemption.RDOMail = Nothing
        Dim acc As Redemption.RDOAccount = Nothing

        selnemex_IsActiveSyncAccount = False

        Dim lastPos As String = "1"

        '*** if an item is not saved (e.g. is only "copied" as draft from Reconverted MailItem for Resending a Regimail to other recipients), the MailObject.EntryID is missing and this way it is not possible to check the original mailbox via Redemption!
        '*** this happes if the user tries to resend a mail that failed to reconvert, after failure.
        If Mailobject.EntryID Is Nothing Then
            lastPos = "1a"
            Dim myStoreID As String
            ' An item without an EntryID cannot be opened through Redemption, so its account is
            ' taken from the store that selnemex_GetStoreIDFromMailItem resolves.
            myStoreID = selnemex_GetStoreIDFromMailItem(Mailobject)
            If myStoreID IsNot Nothing And myStoreID <> "" Then
                lastPos = "1b"
                Dim myStore As Redemption.RDOStore = Connect.RDOSession.GetStoreFromID(myStoreID)
                lastPos = "1c"
                acc = myStore.StoreAccount
                lastPos = "1d"
                CleanupObject(myStore)
            End If
        Else
            lastPos = "2"
            ' A failed lookup by EntryID is treated as "not ActiveSync" and only logged, rather
            ' than raising the error dialog.
            On Error Resume Next
            msg = Connect.RDOSession.GetMessageFromID(Mailobject.EntryID)
            lastPos = "2a"
            If msg Is Nothing Or Err.Number <> 0 Then
                DoLog(3, "Unable to get MailObject from Mailobject ID [" & Mailobject.EntryID & "]. Assume no ActiveSync account.")
                Return False
            End If
            On Error GoTo errorhandler
            lastPos = "2b"
            acc = msg.Account
        End If

        lastPos = "3"
        ' No account from either branch also means False.
        If acc Is Nothing Then
            CleanupObject(msg)
            Return False
        End If
        lastPos = "4"
        If acc.AccountType = Redemption.rdoAccountType.atEAS Then selnemex_IsActiveSyncAccount = True
        lastPos = "5"
        CleanupObject(acc, msg)

        Exit Function

errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & lastPos, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume
        ' Cancel in the dialog makes the function report False.
        selnemex_IsActiveSyncAccount = False
    End Function

    ''' <summary>
    ''' Returns the eMail address of the primary AddressEntry/recipient, if possible
    ''' </summary>
    ''' <returns>EMailaddress (string)</returns>
    Public Function selnemex_getCurrentUsersMailaddress() As String
        ' Several sources are tried in turn until the value contains "@". After the "/cn="
        ' handling, anything still without "@" becomes "", so callers get either an address-like
        ' string or an empty one.
        On Error GoTo errorhandler

        Dim MyIdentity As New Redemption.SafeCurrentUser
        Dim pStep As String = "1"

        selnemex_getCurrentUsersMailaddress = MyIdentity.Address

        If InStr(1, selnemex_getCurrentUsersMailaddress, "@") < 1 Then
            pStep = "2"
            ' Read only when Address did not contain "@".
            selnemex_getCurrentUsersMailaddress = MyIdentity.Fields(&H3003001E)
        End If

        If InStr(1, selnemex_getCurrentUsersMailaddress, "@") < 1 Then
            pStep = "3"
            On Error Resume Next
            ' Update errors are ignored, so SMTPAddress is still read afterwards.
            MyIdentity.Update()
            Err.Clear()
            On Error GoTo errorhandler
            pStep = "4"
            selnemex_getCurrentUsersMailaddress = MyIdentity.SMTPAddress
        End If

        ' The value is checked for "/cn=" with a case-sensitive search, and when found it is
        ' replaced by the result of getCNEntry.
        If InStr(1, selnemex_getCurrentUsersMailaddress, "/cn=") > 0 Then
            pStep = "5"
            selnemex_getCurrentUsersMailaddress = getCNEntry(selnemex_getCurrentUsersMailaddress)
        End If

        If InStr(1, selnemex_getCurrentUsersMailaddress, "@") < 1 Then
            pStep = "6"
            selnemex_getCurrentUsersMailaddress = ""
        End If
        pStep = "10"
        CleanupObject(MyIdentity)

        Exit Function

errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & pStep, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume
        ' Cancel in the dialog returns an empty string.
        selnemex_getCurrentUsersMailaddress = ""
    End Function

    ''' <summary>
    ''' parses a mail item for selnemex attachment. returns the attachment if found, nothing otherwise.
    ''' </summary>
    ''' <param name="roMailObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function selnemex_ExtractRGFFile(ByRef roMailObject As Redemption.SafeMailItem) As Redemption.Attachment
        On Error GoTo errorhandler

        'if original input mail has sensitivity flag set to private, then we cannot handle the conversion
        If CObj(roMailObject).Sensitivity = Outlook.OlSensitivity.olPrivate Then
            SayWarn(LG(69), MessageBoxButtons.OK)
            Return Nothing
        End If

        ' From here on, errors no longer reach the handler; Err is checked after each file name is
        ' read.
        On Error Resume Next
        Dim RDOAttachments As Redemption.Attachments = roMailObject.Attachments
        ' The search runs from the last attachment down to the first and returns the first name
        ' that ends in .rgf or .rgp. Example: three attachments where only the first is "data.RGP"
        ' are checked in the order 3, 2, 1, and the first is returned.
        For i As Integer = RDOAttachments.Count To 1 Step -1
            DoLog(3, "Examine attachment " & i & " for selnemex file")
            Dim attachmentItem As Redemption.Attachment = RDOAttachments.Item(i)
            Dim myFilename As String = LCase(attachmentItem.FileName)
            ' An error while reading an attachment ends the search, and the function returns
            ' Nothing.
            If Err.Number <> 0 Then
                DoLog(2, "Unexpected issue accessing file item " & i & " of email (" & Err.Description & ")")
                CleanupObject(attachmentItem)
                Exit For
            End If
            DoLog(3, "Filename of attachment " & i & " is [" & myFilename & "]")
            If Right(LCase(myFilename), 4) = ".rgf" Or Right(LCase(myFilename), 4) = ".rgp" Then
                ' The collection is released, but the matched attachment is returned still
                ' referenced, so releasing it is left to the caller.
                CleanupObject(RDOAttachments)
                Return attachmentItem
            End If
            CleanupObject(attachmentItem)
        Next i

        CleanupObject(RDOAttachments)
        ' Clearing Err keeps an error swallowed in the loop from being seen after return.
        Err.Clear()
        DoLog(2, "Found no RGF/RGP file in provided MailItem")
        Return Nothing

errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        ' After Cancel, the function ends without an assignment and so returns Nothing.
        If ret = DialogResult.Retry Then Resume
    End Function

    ''' <summary>
    ''' creates a reply for a new regimail
    ''' </summary>
    ''' <param name="Subject">Subject</param>
    ''' <param name="Body">Body of the reply</param>
    ''' <param name="Recipients">Recipients as eMail addresses, comma or semicolon delimited</param>
    ''' <remarks></remarks>
    Public Sub selnemex_CreateReply(Optional ByVal Subject As String = "", Optional Body As String = "", Optional Recipients As String = "")
        ' The draft comes from selnemex_PrepareNewRegimail, so it already carries the
        ' SendAsSelnemex marker. It is filled and then shown in an inspector, not saved or sent
        ' here. The incoming check flag is turned off again on every exit path.
        On Error GoTo errorhandler

        Dim pStep As String = ""

        ' disable newMailCheck
        Connect.selnemexDoNotCheckIncomming = True

        pStep = "Prepare new regimail"
        Dim newMailitem As Outlook.MailItem = selnemex_PrepareNewRegimail()
        ' A failed preparation has already shown its own dialog; here the flag is only reset.
        If newMailitem Is Nothing Then
            Connect.selnemexDoNotCheckIncomming = False
            Exit Sub
        End If

        ' Empty arguments leave the subject and body of the prepared item untouched.
        If Subject <> "" Then
            pStep = "Set subject"
            newMailitem.Subject = Subject
        End If

        If Body <> "" Then
            pStep = "Set body"
            newMailitem.Body = Body
        End If

        pStep = "Get recipients"
        Dim myRecipients As Outlook.Recipients = newMailitem.Recipients

        If Recipients <> "" Then
            pStep = "Add recipients"
            ' Semicolons become commas before the split, so both separators work. The pieces are
            ' added without trimming: "one; two" yields "one" and " two".
            Recipients = Replace(Recipients, ";", ",")
            Dim myRecipientEmails() As String = Split(Recipients, ",")
            For myrecipient As Long = LBound(myRecipientEmails) To UBound(myRecipientEmails)
                Dim newRecipient As Outlook.Recipient
                newRecipient = myRecipients.Add(myRecipientEmails(myrecipient))
                CleanupObject(newRecipient)
            Next
        End If

        CleanupObject(myRecipients)


        pStep = "Get Inspector"
        ' Display opens the item's window and Activate brings it to the front; sending is left to
        ' the user.
        Dim myInspector As Outlook.Inspector = newMailitem.GetInspector

        pStep = "Display"
        myInspector.Display()
        myInspector.Activate()

        pStep = "Finish function"
        CleanupObject(myInspector, newMailitem)
        Connect.selnemexDoNotCheckIncomming = False

        Exit Sub
errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & pStep, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume
        ' Cancel also resets the incoming check flag, so it is not left disabled.
        Connect.selnemexDoNotCheckIncomming = False
    End Sub

    ''' <summary>Deletes a given mailitem (via its EntryID) moving it to the deleted items folder.
    ''' the deletion is performed with the help of redemption in order to avoid access denied problem in delegate scenarios. </summary>
    ''' <param name="Mailobject">MailObject to delete</param>
    Public Sub selnemex_DeleteMail(ByRef Mailobject As Outlook.MailItem)
        ' The item is moved into the Deleted Items folder of its own store through Redemption, and
        ' the moved item is then deleted there. Whenever an earlier link in that chain is missing,
        ' the code falls back to Outlook's Delete with errors ignored.
        Dim pstep As String = "1"

        On Error GoTo errorhandler

        ' An item without an EntryID cannot be opened through Redemption, so only the Outlook
        ' Delete is possible.
        If Mailobject.EntryID Is Nothing Or Mailobject.EntryID = "" Then
            DoLog(2, "Given mailobject for deletion is not having an EntryID! Simply call .Delete() method as fallback.")
            On Error Resume Next
            Mailobject.Delete()
            Exit Sub
        End If

        pstep = "2"
        ' The store ID locates the Deleted Items folder in the same store as the item.
        Dim enStoreID As String = selnemex_GetStoreIDFromMailItem(Mailobject)
        If enStoreID Is Nothing Or enStoreID = "" Then
            DoLog(2, "Can not get StoreID of the mail! Without, I cant delete the original item safely. Simply call .Delete() method as fallback.")
            On Error Resume Next
            Mailobject.Delete()
            Exit Sub
        End If

        pstep = "3"
        Dim myStore As Redemption.RDOStore = Connect.RDOSession.GetStoreFromID(enStoreID)
        If myStore Is Nothing Then
            DoLog(2, "Unable to get Store from StoreID! Simply call .Delete() method as fallback.")
            On Error Resume Next
            Mailobject.Delete()
            Exit Sub
        End If

        pstep = "4"
        Dim DeletedItemsFolder As Redemption.RDOFolder = myStore.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
        If DeletedItemsFolder Is Nothing Then
            DoLog(2, "Unable to get deleted items folder from Store! Simply call .Delete() method as fallback.")
            On Error Resume Next
            Mailobject.Delete()
            CleanupObject(myStore)
            Exit Sub
        End If

        pstep = "5"
        ' From this point on, errors no longer reach the handler; Err is checked after the lookup
        ' and after the move.
        On Error Resume Next
        Dim RDOMail As Redemption.RDOMail = Connect.RDOSession.GetMessageFromID(Mailobject.EntryID)
        If RDOMail Is Nothing Or Err.Number <> 0 Then
            DoLog(2, "Unable to get RDOMail from MailObject EntryID! Simply call .Delete() method as fallback.")
            Mailobject.Delete()
            CleanupObject(myStore, DeletedItemsFolder)
            Exit Sub
        Else
            Err.Clear()
        End If
        DoLog(4, "Move Mailitem to Basket folder of Store [" & myStore.Name & " - " & DeletedItemsFolder.Name & "] (pre deletion)")
        ' Move returns the item now in Deleted Items. That returned object, not RDOMail, is the
        ' one deleted next.
        Dim newItem = RDOMail.Move(DeletedItemsFolder)
        If Err.Number <> 0 Then
            DoLog(2, "Had problems moving the mailitem to basket! [" & Err.Description & "].  Simply call .Delete() method on RDOMail as fallback.")
            ' If the move fails, both the Redemption and the Outlook Delete are attempted, and
            ' their errors are ignored.
            RDOMail.Delete()
            Mailobject.Delete()
            CleanupObject(RDOMail, myStore, DeletedItemsFolder)
            Exit Sub
        Else
            Err.Clear()
        End If

        DoLog(4, "Delete Mailitem from basket now... (final deletion)")
        ' If deleting the moved item fails, Outlook's Delete on the original object is tried as a
        ' last resort.
        newItem.Delete()
        If Err.Number <> 0 Then
            DoLog(2, "Had problems deleting mailitem! [" & Err.Description & "] after it was moved to basked.")
            Mailobject.Delete()
        End If

        CleanupObject(RDOMail, newItem)
        CleanupObject(DeletedItemsFolder, myStore)
        Err.Clear()

        Exit Sub

errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & pstep, MessageBoxButtons.RetryCancel)
        ' Cancel simply leaves the sub, and the item may remain in place.
        If ret = DialogResult.Retry Then Resume
    End Sub

    ''' <summary>
    ''' moves the original item into an extra sent items folder ("%regimail%"), so that copy and original can be kept both.
    ''' </summary>
    ''' <param name="Msg">mailitem to be moved to extra sent items folder</param>
    ''' <returns>true if successfull moved</returns>
    Public Function selnemex_MoveToExtraSentFolder(ByRef Msg As Outlook.MailItem) As Boolean
        ' The target folder named LG(66) is looked for first under Sent Items, then under the IPM
        ' root. If it is missing, it is created under Sent Items, and if that fails, under the IPM
        ' root. The moved item is then stamped as received now, marked read and given the LG(67)
        ' suffix.
        On Error GoTo errorhandler

        Dim pStep As String = ""

        pStep = "1"

        selnemex_MoveToExtraSentFolder = False

        ' default Kopier-Ziel definieren
        Dim myCopyFolder As Redemption.RDOFolder

        'es ist nicht möglich, vom EAS aus kopieien nach exchange zu machen (kann nur mit .move() funktionieren)!
        If selnemex_IsActiveSyncAccount(Msg) Then
            SayWarn(LG(73), MessageBoxButtons.OK)
            Exit Function
        End If
        Dim strStoreID As String = selnemex_GetStoreIDFromMailItem(Msg)
        If strStoreID Is Nothing Or strStoreID = "" Then
            DoLog(2, "Can not make a copy of the mail because the sending account does not return a valid StoreID!")
            Return False
        End If

        pStep = "5"

        Dim client As Redemption.RDOStore = Connect.RDOSession.GetStoreFromID(strStoreID)

        pStep = "6"

        pStep = "7"
        Dim myRoot As Redemption.RDOFolder = client.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)

        ' search for "%regimail%" targetfolder 

        On Error Resume Next

        Dim strRegimailCopyFolder As String = LG(66)

        pStep = "8"
        ' Under Resume Next, a missing subfolder shows up either as an error or as Nothing; both
        ' cases move on to the next fallback.
        myCopyFolder = myRoot.Folders(strRegimailCopyFolder)
        If Err.Number <> 0 Or myCopyFolder Is Nothing Then
            Err.Clear()
            myCopyFolder = client.IPMRootFolder.Folders(strRegimailCopyFolder)
            If Err.Number <> 0 Or myCopyFolder Is Nothing Then
                pStep = "9"
                Dim myRootFolder As Redemption.RDOFolders = myRoot.Folders
                pStep = "10"
                myCopyFolder = myRootFolder.Add(strRegimailCopyFolder)
                If myCopyFolder Is Nothing Then
                    pStep = "10a"
                    DoLog(2, "Can not make a subfolder in your sent folder! I try to create a new folder...")
                    myRootFolder = client.RootFolder
                    pStep = "10b"
                    myCopyFolder = client.IPMRootFolder.Folders.Add(strRegimailCopyFolder)
                    If myCopyFolder Is Nothing Then
                        pStep = "10c"
                        DoLog(2, "Can not make a subfolder in your main folder! I give up :(")
                        CleanupObject(myRootFolder)
                        CleanupObject(myCopyFolder, myRoot, client)
                        Return False
                    End If
                End If
                pStep = "11"
                CleanupObject(myRootFolder)

            End If
        End If
        On Error GoTo errorhandler
        pStep = "12"
        Dim copyFolderID As String = myCopyFolder.EntryID
        pStep = "13"
        ' The Redemption folder is turned into an Outlook Folder through its EntryID, because the
        ' move below uses the Outlook object model.
        Dim targetFolder As Outlook.Folder = Connect.MyApplication.Session.GetFolderFromID(copyFolderID)

        pStep = "14"
        On Error Resume Next
        ' Move returns the item in its new folder; newmsg is the item that gets stamped below.
        Dim newmsg As Outlook.MailItem = Msg.Move(targetFolder)
        If Err.Number <> 0 Then
            ' try again, but this time via wrapper
            'EXPLANATION: IF "Msg" is displayed INLINE, move fails. work around this by saving and re-opening in a new window...
            DoLog(4, "Want to make a copy in sent-folder but mailitem seems inline. Try to use the workaround...")
            Err.Clear()
            On Error GoTo errorhandler
            ' The item is saved as a .msg file with a random 10-character name and recreated with
            ' CreateItemFromTemplate, and that new item is moved instead. The temporary file is
            ' deleted with errors ignored.
            Dim tempfile As String = GetTempDirectory() & "mail_" & GenerateCode(10) & ".msg"
            pStep = "14-1"
            Msg.SaveAs(tempfile)
            pStep = "14-2"
            Dim newMsg2 As Outlook.MailItem = Connect.MyApplication.CreateItemFromTemplate(tempfile)
            pStep = "14-3"

            newmsg = newMsg2.Move(targetFolder)
            pStep = "14-4"
            CleanupObject(newMsg2)
            pStep = "14-5"
            On Error Resume Next
            IO.File.Delete(tempfile)
        End If

        On Error GoTo errorhandler

        pStep = "14b"
        ' The moved item is reopened through Redemption by its new EntryID to set ReceivedTime to
        ' now, mark it read and append LG(67). Example: "Offer" becomes "Offer " & LG(67).
        Dim rdoMsg As Redemption.RDOMail = Connect.RDOSession.GetMessageFromID(newmsg.EntryID)
        Dim tmpSubject As String = rdoMsg.Subject
        rdoMsg.ReceivedTime = Now
        rdoMsg.MarkRead(True)
        rdoMsg.Subject = tmpSubject & " " & LG(67)
        rdoMsg.Save()
        CleanupObject(rdoMsg)

        pStep = "15"
        CleanupObject(targetFolder, myCopyFolder, myRoot)
        CleanupObject(client, newmsg)

        DoLog(4, "Successfully moved the original item to extra sent items folder.")

        Return True

errorhandler:
        ' Retry re-runs the failing statement and Ignore continues with the next one. Abort ends
        ' the function with the False assigned at its start.
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & pStep, MessageBoxButtons.AbortRetryIgnore)
        If ret = DialogResult.Retry Then Resume
        If ret = DialogResult.Ignore Then Resume Next
    End Function

    ''' <summary>
    ''' sends a given outlook mailItem as selnemex ecrypted item to addressee(s)
    ''' </summary>
    ''' <param name="MailItem">OutlookMailObject</param>
    ''' <returns></returns>
    Public Function selnemex_ConvertAndSend(ByRef MailItem As Outlook.MailItem) As Boolean

        ' The draft is saved and exported to a temporary Unicode .msg file, which
        ' classRDOFunctions loads. Sender and recipient data are handed to it, and it builds the
        ' encryptRGF and the new mail. After that, Outlook send/receive runs and the original is
        ' optionally kept. True is returned only when this whole path completes; every failure
        ' goes through endThisSub and returns False.
        On Error GoTo errorhandler

        Dim myRdoSession As New classRDOFunctions
        Dim keeporiginal As Integer
        Dim pStep As String = "1"

        ' lokal speichern und konvertieren
        Dim tempfile As String = GetTempDirectory() & "mail_" & GenerateCode(10) & ".msg"
        DoLog(4, "----------------------------- Convert MailItem -----------------------------")
        DoLog(4, "Save mailitem to [" & tempfile & "]")
        ' Save comes before SaveAs so that the item has an EntryID for the GetMessageFromID call
        ' below and the exported file matches the current state.
        MailItem.Save()
        MailItem.SaveAs(tempfile, Outlook.OlSaveAsType.olMSGUnicode)
        DoLog(4, "Start conversion of the saved message file...")

        pStep = "2"
        If Not myRdoSession.Logon() Then
            GoTo endThisSub
        End If
        pStep = "3"
        If Not myRdoSession.LoadMail(tempfile) Then
            GoTo endThisSub
        End If

        ' The sender is taken from SendUsingAccount when one is set. Otherwise it comes from the
        ' current user of the account owning the item's store, and every missing link there aborts
        ' with the same message.
        Dim SendUsing = MailItem.SendUsingAccount
        pStep = "4"
        If Not SendUsing Is Nothing Then
            pStep = "5"
            DoLog(4, "Determine sender information from Mailobject Account")
            ' new method via Outlook objects
            myRdoSession.OriginalSenderName = SendUsing.UserName
            myRdoSession.OriginalSenderAddress = SendUsing.SmtpAddress
            CleanupObject(SendUsing)
        Else
            pStep = "6"
            DoLog(4, "Determine sender information from Mailobject Store User...")
            Dim strStoreID As String = selnemex_GetStoreIDFromMailItem(MailItem)
            If strStoreID Is Nothing Or strStoreID = "" Then
                DoLog(1, "StoreID for this Mailitem is not available!")
                SayError("Unable to determine sender of this message. Try to not send from Drafts.", MessageBoxButtons.OK)
                GoTo endThisSub
            End If
            pStep = "7"
            Dim myStore As Redemption.RDOStore = Connect.RDOSession.GetStoreFromID(strStoreID)
            If myStore Is Nothing Then
                DoLog(1, "Store for this Mailitem is not available!")
                SayError("Unable to determine sender of this message. Try to not send from Drafts.", MessageBoxButtons.OK)
                GoTo endThisSub
            End If
            pStep = "8"

            Dim myAccount As Redemption.RDOAccount = myStore.StoreAccount
            If myAccount Is Nothing Then
                DoLog(1, "Store for this Mailitem does not have an Account!")
                SayError("Unable to determine sender of this message. Try to not send from Drafts.", MessageBoxButtons.OK)
                GoTo endThisSub
            End If
            pStep = "9"
            Dim myUser As Redemption.RDOAddressEntry = myAccount.CurrentUser
            If myUser Is Nothing Then
                DoLog(1, "Account of this Store for this Mailitem does not have a CurrentUser property!")
                SayError("Unable to determine sender of this message. Try to not send from Drafts.", MessageBoxButtons.OK)
                GoTo endThisSub
            End If
            pStep = "10"
            myRdoSession.OriginalSenderName = myUser.Name
            pStep = "11"
            myRdoSession.OriginalSenderAddress = myUser.SMTPAddress
            pStep = "12"

            CleanupObject(myUser, myAccount, myStore)
        End If
        ' The saved original supplies the recipients as a comma list from ResolveMailaddresses,
        ' plus the delivery report and read receipt flags. If it cannot be opened, the recipients
        ' stay empty and conversion continues.
        Dim msg As Redemption.RDOMail = Connect.RDOSession.GetMessageFromID(MailItem.EntryID)
        DoLog(3, "Determine original recipients...")
        pStep = "2a"
        myRdoSession.OriginalRecipients = ""
        If msg Is Nothing Or Err.Number <> 0 Then
            DoLog(3, "NOTE: Unable to get RDOMailObject from original Mailobject ID [" & MailItem.EntryID & "]. No OriginalRecipients available!")
        Else
            myRdoSession.OriginalRecipients = ResolveMailaddresses(msg.Recipients)
            DoLog(3, "---> Identified original recipients: [" & myRdoSession.OriginalRecipients & "]")
            myRdoSession.OriginalReportRequested = msg.OriginatorDeliveryReportRequested
            myRdoSession.OriginalReadReceiptRequested = msg.ReadReceiptRequested
        End If

        CleanupObject(msg)

        pStep = "13"
        ' A Nothing result ends the conversion through endThisSub.
        Dim myRGF As encryptRGF = myRdoSession.MakeAttachmentfromMail()
        If myRGF Is Nothing Then
            GoTo endThisSub
        End If

        pStep = "14"

        ' erzeugt eine neue Mail. Die neue Mail wird als Variable "newMail" abgelegt

        pStep = "15"
        If Not myRdoSession.MakeNewRegimailFromRGF(myRGF) Then
            SayError("Creating the new RGF MailItem failed. Please contact selnemex support at support@mailvendor.example and describe exactly your environment and how to reproduce the error.", MessageBoxButtons.OK)
            DoLog(1, "I did not get a new mailitem for the new regimail.")
            GoTo endThisSub
        End If

        pStep = "16"
        pStep = "17"
        ' mailsession mit RDO beenden
        myRdoSession.Logoff()
        pStep = "18"

        DoLog(4, "Trigger general Outlook sending")
        Dim myNameSpace As Outlook.NameSpace = Connect.MyApplication.GetNamespace("MAPI")
        ' The False argument runs send/receive without showing Outlook's progress dialog.
        myNameSpace.SendAndReceive(False)
        pStep = "19"

        CleanupObject(myNameSpace)

        DoLog(4, "Delete temporary file [" & tempfile & "] (GOOD CASE)")
        On Error Resume Next
        IO.File.Delete(tempfile)
        Err.Clear()
        On Error GoTo errorhandler


        'KeepOriginal
        pStep = "20"
        ' KeepOriginal comes from the per-user VB settings and defaults to "0", and Val parses its
        ' leading number. A DenyKeepOriginal value of 1 overrides it: KeepOriginal "1" with
        ' DenyKeepOriginal "1" gives 0, so no copy is kept.
        keeporiginal = CInt(Val((GetSetting("selnemex Outlook AddIn", "Settings", "KeepOriginal", "0"))))
        If Val(readRegistrySetting("DenyKeepOriginal", "")) = 1 Then
            keeporiginal = 0
        End If

        If keeporiginal = 1 Then
            pStep = "21"
            DoLog(4, "Create a copy of the original message in Sent items folder...")
            ' The return value is not checked, so the conversion reports True even if keeping the
            ' original fails.
            selnemex_MoveToExtraSentFolder(MailItem)
        End If
        DoLog(4, "------------------------- Finished Convert MailItem -------------------------")
        DoLog(4, " ")

        Return True

endThisSub:
        ' This is the shared failure exit. It logs off the RDO session, deletes the temporary file
        ' with errors ignored and returns False.
        pStep = "22"
        ' mail mit RDO beenden
        myRdoSession.Logoff()
        pStep = "23"

        DoLog(4, "Delete temporary file [" & tempfile & "] (BAD CASE)")

        On Error Resume Next
        IO.File.Delete(tempfile)

        DoLog(4, "------------------------- Finished Convert MailItem -------------------------")
        DoLog(4, " ")

        Return False

errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & pStep, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume

        ' Cancel goes on at endThisSub, so the logoff and file cleanup still run.
        Resume endThisSub

    End Function

    ''' <summary>
    ''' Resolves a store ID through fallbacks: the delivery store of SendUsingAccount (tried twice),
    ''' then the StoreID of the item's parent folder, then the EntryID of Redemption's default
    ''' store. An empty string comes back only if all of them fail or the error dialog is cancelled.
    ''' </summary>
    Public Function selnemex_GetStoreIDFromMailItem(ByRef MailItem As Outlook.MailItem) As String
        Dim strStoreID As String = ""
        Dim pStep As String = ""
        On Error GoTo errorhandler

        Dim store As Outlook.Store = Nothing
        Dim SendUsing = MailItem.SendUsingAccount
        If Not SendUsing Is Nothing Then
            pStep = "1"
            store = SendUsing.DeliveryStore
            If Not store Is Nothing Then
                pStep = "2"
                strStoreID = store.StoreID
            End If
        End If
        CleanupObject(store, SendUsing)
        pStep = "3"
        ' The same SendUsingAccount lookup is repeated with fresh references when the first pass
        ' produced nothing.
        If strStoreID = "" Then
            pStep = "4"
            Dim SendUsing2 = MailItem.SendUsingAccount
            pStep = "4a"
            If Not SendUsing2 Is Nothing Then
                pStep = "4b"
                Dim store2 = SendUsing2.DeliveryStore
                pStep = "4c"
                strStoreID = store2.StoreID
                CleanupObject(store2)
            End If
            pStep = "4d"
            CleanupObject(SendUsing2)
        End If
        pStep = "5"
        If strStoreID = "" Then
            DoLog(2, "I was not able to get the right StoreID. Thus, try to get the default for the selected folders store.")
            pStep = "6"
            ' Errors are ignored while the parent folder is read, so an unusable Parent just moves
            ' on to the default store.
            On Error Resume Next
            Dim folder As Outlook.Folder = MailItem.Parent
            If folder IsNot Nothing Then
                pStep = "6a"
                strStoreID = folder.StoreID
                pStep = "6b"
                CleanupObject(folder)
            End If
            Err.Clear()
            On Error GoTo errorhandler
        End If
        pStep = "7"
        If strStoreID = "" Then
            pStep = "8"
            ' The EntryID of Redemption's default store is used as the store ID of last resort.
            Dim defaultStore As Redemption.RDOStore = Connect.RDOSession.Stores.DefaultStore
            pStep = "9"
            If defaultStore IsNot Nothing Then
                pStep = "10"
                strStoreID = defaultStore.EntryID
                CleanupObject(defaultStore)
            End If
        End If
        pStep = "11"

        Return strStoreID
errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & pStep, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume
        Return ""
    End Function

    ''' <summary>
    ''' determines the default account of outlook, comparing email addresses of all outlook accounts with the default used, when creating new mails.
    ''' </summary>
    ''' <returns>string containing the account name as set in the outlook that is default when creating new mails in outlook</returns>
    ''' <remarks>
    ''' this is the account used as "from" when sending regimails. non standard accounts (using the from address of a secondary account -> but sending via default outlooksmtp server) are not handled correctly!
    ''' </remarks>
    Public Function selnemex_getDefaultAccountName() As String
        ' There is no error handler here, so failures reach the caller. The first entry of the
        ' mail-account order counts as the default, and an empty account list gives "".
        DoLog(4, "Try to determine default Outlook account name...")
        Dim accounts As Redemption.RDOAccounts = Connect.RDOSession.Accounts
        If accounts.Count < 1 Then
            CleanupObject(accounts)
            DoLog(2, "Got no Accounts from RDOSession!")
            Return ""
        End If

        Dim MailAccountOrder As Redemption.RDOAccountOrderList = accounts.GetOrder(Redemption.rdoAccountCategory.acMail)
        Dim defaultOutlookAccount As Redemption.RDOAccount = MailAccountOrder.Item(1)
        selnemex_getDefaultAccountName = defaultOutlookAccount.Name
        CleanupObject(MailAccountOrder, defaultOutlookAccount, accounts)

        DoLog(4, "Default Outlook account name: [" & selnemex_getDefaultAccountName & "]")
        Return selnemex_getDefaultAccountName


    End Function

    ''' <summary>
    ''' creates a new mailitem, marked as regimail (for later processing via SendHook()
    ''' </summary>
    ''' <returns>new mailitem object, </returns>
    Public Function selnemex_PrepareNewRegimail() As Outlook.MailItem

        ' Sender and SendUsingAccount are taken from the account whose delivery store matches the
        ' store of the explorer's current folder. Without such a match, the Redemption session
        ' user and the first Outlook account are used. The item is then marked with the
        ' SendAsSelnemex property and returned unsaved.
        Dim newMailObject As Outlook.MailItem
        Dim lastPos As String = ""
        Dim AccountFound As Boolean = False
        On Error GoTo errorhandler
        lastPos = "1"
        newMailObject = Connect.MyApplication.CreateItem(Outlook.OlItemType.olMailItem)

        If Connect.MyExplorer IsNot Nothing Then
            lastPos = "10a"
            ' Under Resume Next, a missing folder, store or account list jumps to noCurrFolder and
            ' skips the account match.
            On Error Resume Next
            Dim currFolder As Outlook.Folder = Connect.MyExplorer.CurrentFolder
            If currFolder Is Nothing Then GoTo noCurrFolder

            lastPos = "10b"
            Dim CFStore As Outlook.Store = currFolder.Store
            If CFStore Is Nothing Then GoTo noCurrFolder

            lastPos = "10c"
            Dim OAccounts As Outlook.Accounts = Connect.MyApplication.Session.Accounts
            If OAccounts Is Nothing Then GoTo noCurrFolder

            Err.Clear()

            On Error GoTo errorhandler
            lastPos = "11"

            Dim OAccount As Outlook.Account = Nothing
            lastPos = "12"
            Dim accountCount As Integer = OAccounts.Count
            ' Accounts are compared by delivery-store StoreID, and the first match wins. Example:
            ' with three accounts where the current folder is in the second account's store, the
            ' loop stops at i = 2.
            For i As Integer = 1 To accountCount
                lastPos = "13 (" & i & ")"

                OAccount = OAccounts(i)
                Dim deliveryStore As Outlook.Store = OAccount.DeliveryStore
                If deliveryStore.StoreID = CFStore.StoreID Then
                    lastPos = "14"
                    Dim myCurrentUser As Outlook.Recipient = OAccount.CurrentUser
                    lastPos = "Set Sender (a)"
                    newMailObject.Sender = myCurrentUser.AddressEntry
                    lastPos = "Set SendingUserAccount (a)"
                    newMailObject.SendUsingAccount = OAccount
                    CleanupObject(myCurrentUser)
                    AccountFound = True

                    Exit For
                End If
                ' Non-matching accounts are released in the loop; the matched one stays in
                ' OAccount and is released after it.
                CleanupObject(deliveryStore, OAccount)
            Next


            lastPos = "15"
            CleanupObject(OAccounts, OAccount)
            CleanupObject(CFStore)

        End If
' Also reached normally when there is no explorer, with AccountFound still False.
noCurrFolder:

        Err.Clear()



        On Error GoTo errorhandler
        If Not AccountFound Then
            lastPos = "Getting current OL user account"
            ' The Redemption current user is mapped to an Outlook AddressEntry through its EntryID
            ' so that it can be assigned as Sender.
            Dim defaultRdoAccount As Redemption.RDOAddressEntry = Connect.RDOSession.CurrentUser
            lastPos = "Getting current OL session"
            Dim olNameSpace As Outlook.NameSpace = Connect.MyApplication.Session
            lastPos = "Set sender information retrieved from session user"
            newMailObject.Sender = olNameSpace.GetAddressEntryFromID(defaultRdoAccount.EntryID)
            lastPos = "Set SendingUserAccount (b)"
            newMailObject.SendUsingAccount = Connect.MyApplication.Session.Accounts.Item(1)
            CleanupObject(defaultRdoAccount)
        End If

        lastPos = "Set regimail property (mark to send rgf)"
        Dim myProperties As Outlook.UserProperties = newMailObject.UserProperties
        Dim selnemexProperty As Outlook.UserProperty
        ' The yes/no user property set to True is the marker that tells the send path to convert
        ' this item.
        selnemexProperty = myProperties.Add("SendAsSelnemex", Outlook.OlUserPropertyType.olYesNo)
        selnemexProperty.Value = True

        CleanupObject(myProperties, selnemexProperty)

        selnemex_PrepareNewRegimail = newMailObject
        Exit Function
errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & lastPos, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume
        ' Cancel returns Nothing, which selnemex_CreateReply checks before using the item.
        Return Nothing
    End Function

    ''' <summary>
    ''' decides if a given folder belongs to an account that is not using cached exchange
    ''' </summary>
    ''' <param name="Folder"></param>
    ''' <returns></returns>
    Public Function selnemex_IsUncachedAccount(ByRef Folder As Outlook.Folder) As Boolean
        ' A missing folder or store gives False. Otherwise the boolean store property read through
        ' PropertyAccessor is negated, so a stored True yields False, and a failed read also
        ' yields False.
        If Folder Is Nothing Then Return False
        Dim myStore As Outlook.Store = Folder.Store
        If myStore Is Nothing Then Return False
        Dim myStorePropertyAccessor As Outlook.PropertyAccessor = myStore.PropertyAccessor
        On Error Resume Next
        selnemex_IsUncachedAccount = Not myStorePropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x6632000B")
        If Err.Number <> 0 Then
            selnemex_IsUncachedAccount = False
            Err.Clear()
        End If

        CleanupObject(myStorePropertyAccessor, myStore)
    End Function

    ''' <summary>
    ''' parses a QR-Collection of Receipients and tries to extract clean email addresses from them.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ResolveMailaddresses(ByRef roRecipients As Redemption.RDORecipients) As String
        ' Up to four sources are tried for each recipient until IsValidMailaddress accepts one. A
        ' recipient without an address is expanded as a group. Any recipient that cannot be
        ' resolved shows an error, and "" is returned for the whole list, so callers get either a
        ' full list or nothing.
        Dim MailStr As String = ""
        Dim tmpMail As String
        Dim oAddressEntry As Redemption.RDOAddressEntry
        Dim roEntry As Redemption.RDORecipient

        On Error GoTo errorhandler

        For cntr As Integer = 1 To roRecipients.Count
            roEntry = roRecipients.Item(cntr)
            DoLog(4, "Parsing email address of entry " & roEntry.Name & " Type: " & roEntry.Type)
            '####### STEP 1: Try to get the email address from the roEntry.Name (most often the case)
            tmpMail = CleanMail(roEntry.Name)
            DoLog(4, "- roEntry.Name: [" & tmpMail & "]")
            If Not IsValidMailaddress(tmpMail) Then
                '####### STEP 2: No success in STEP 1? try to read PR_SMTP_ADDRESS via field property (new in redemption for outlook 2013/office 365!)
                tmpMail = CleanMail(roEntry.Fields(PR_SMTP_ADDRESS))
                DoLog(4, "- roEntry.Fields(PR_SMTP_ADDRESS): [" & tmpMail & "]")
            End If
            '####### STEP 3: STill no success? Try to get ->Address and check for "SMTP" as delivery type.
            If Not IsValidMailaddress(tmpMail) Then
                ' The address type must equal "SMTP" exactly before the raw Address is trusted.
                If roEntry.Fields(PR_ADDRTYPE) = "SMTP" Then
                    tmpMail = CleanMail(roEntry.Address)
                    DoLog(4, "- roEntry.Address: [" & tmpMail & "]")
                End If
            End If
            '####### STEP 4: STill no success? Try to get address via MS AddressEntry object
            If Not IsValidMailaddress(tmpMail) Then
                oAddressEntry = roEntry.AddressEntry
                If Not IsNothing(oAddressEntry) Then
                    tmpMail = CleanMail(oAddressEntry.SMTPAddress)
                    DoLog(4, "- roEntry.SMTPAddress: [" & tmpMail & "]")
                    CleanupObject(oAddressEntry)
                End If
            End If
            '####### finished with trying. now on to see whether a WORKING email address was returned.
            '####### What to do here: Continue, try to resolve a DISTGROUP, SHOW ERROR
            If IsValidMailaddress(tmpMail) Then
                DoLog(4, "- found recipient address [" & tmpMail & "]")
                ' Every entry is appended with a leading comma, and the first comma is stripped at
                ' the end. Example: recipients A and B give ",A,B", which becomes "A,B".
                MailStr = MailStr & "," & tmpMail
                CleanupObject(roEntry)
            Else
                'OOPS?! Seems, that this roEntry is no valid mail address to us...
                'Check if the AddressEntry-Type is olDistributionList. if yes, try to get all email addresses of the group/contact members
                '####### STEP 4a: No valid address? Check for group and unpack, if AddressEntry exists
                If roEntry.AddressEntry Is Nothing Then
                    'addressentry is not set
                    DoLog(2, "Stop processing as entry [" & roEntry.Name & "] is not even an address entry.")
                    SayError(LG(52, "%s", roEntry.Name), MessageBoxButtons.OK)
                    CleanupObject(roEntry)
                    Return ""
                End If
                'addressentry is anyway!
                '####### STEP 4b: Try to resolve the AddressEntry as distgroup/contact
                '***I am a DistGroup 
                DoLog(4, "- Found no address. Try to resolve " & roEntry.Name & " as group...")
                ' GetGroupMembers returns "" when it finds no address, "ERROR:" plus text for a
                ' member without an address, or a comma list. Mid(result, 7) drops the 6-character
                ' prefix, so "ERROR:xyz" shows "xyz".
                Dim result As String = GetGroupMembers(roEntry.AddressEntry)
                If result <> "" Then
                    If Left(result, 6) = "ERROR:" Then
                        SayError(LG(52, "%s", Mid(result, 7)), MessageBoxButtons.OK)
                        CleanupObject(roEntry)
                        Return ""
                    End If
                    '****: now add the get members email addresses to the recipients list
                    DoLog(4, "- Adding email addresses of group " & roEntry.Name & " (" & result & ")")
                    MailStr = MailStr & "," & result
                Else
                    SayError(LG(52, "%s", roEntry.Name), MessageBoxButtons.OK)
                    CleanupObject(roEntry)
                    Return ""
                End If
                CleanupObject(roEntry)
            End If
        Next cntr

        MailStr = Trim(MailStr)
        ' Single quotes, backticks, acute accents and double quotes are removed from the entire
        ' joined list.
        MailStr = Replace(MailStr, "'", "")
        MailStr = Replace(MailStr, "`", "")
        MailStr = Replace(MailStr, "´", "")
        MailStr = Replace(MailStr, """", "")
        If Left(MailStr, 1) = "," Then MailStr = Mid(MailStr, 2)
        ' A list that is empty after all recipients (for example, no recipients at all) shows the
        ' LG(51) error and returns "".
        If Trim(MailStr) = "" Then
            SayError(LG(51), MessageBoxButtons.OK)
            Return ""
        End If

        Return (MailStr)

errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume
        Return ""

    End Function

    ''' <summary>
    ''' Returns a List of members of an addressentry (A Distributionlist), in compliance with MSDN Article (188493)
    ''' </summary>
    ''' <param name="AddressEntry">oAddressEntry</param>
    ''' <returns>List of Membersmail addresses, separated by comma</returns>
    Public Function GetGroupMembers(ByRef AddressEntry As Redemption.RDOAddressEntry) As String

        ' For each member, the cleaned Address, then SMTPAddress, then Name is tried, and the
        ' first valid one is used. One member without a valid value replaces the whole result with
        ' "ERROR:" plus its cleaned Address. A Nothing entry or no members gives "".
        On Error GoTo errorhandler

        GetGroupMembers = ""
        Dim RDOMember As Redemption.RDOAddressEntry
        Dim tmpMail1 As String
        Dim tmpMail2 As String
        Dim tmpMail3 As String

        If AddressEntry Is Nothing Then Return ""

        Dim members As Redemption.RDOAddressEntries = AddressEntry.Members
        If Not (members Is Nothing) Then
            For Each RDOMember In members
                DoLog(4, "Validate a group member...")
                DoLog(4, "- .Name [" & RDOMember.Name & "]")
                DoLog(4, "- .Address [" & RDOMember.Address & "]")
                DoLog(4, "- .SMTPAddress [" & RDOMember.SMTPAddress & "]")
                tmpMail1 = CleanMail(RDOMember.Address)
                tmpMail2 = CleanMail(RDOMember.SMTPAddress)
                tmpMail3 = CleanMail(RDOMember.Name)
                If IsValidMailaddress(tmpMail1) Then
                    GetGroupMembers = GetGroupMembers & "," & tmpMail1
                ElseIf IsValidMailaddress(tmpMail2) Then
                    GetGroupMembers = GetGroupMembers & "," & tmpMail2
                ElseIf IsValidMailaddress(tmpMail3) Then
                    GetGroupMembers = GetGroupMembers & "," & tmpMail3
                Else
                    GetGroupMembers = "ERROR:" & tmpMail1
                    ' still previous addressEntry is not released (may produce memory leak)
                    CleanupObject(RDOMember, members)
                    Exit Function
                End If
                CleanupObject(RDOMember)
            Next
            CleanupObject(members)
        End If

        ' Each member was appended with a leading comma, so the first one is stripped.
        If Left(GetGroupMembers, 1) = "," Then GetGroupMembers = Mid(GetGroupMembers, 2)
        DoLog(4, "Found group members: [" & GetGroupMembers & "]")
        Exit Function

errorhandler:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume
        ' Cancel returns this value, which ResolveMailaddresses shows as " unknown" after removing
        ' the prefix.
        GetGroupMembers = "ERROR: unknown"
    End Function

    ''' <summary>
    ''' searches the store of the mailobject for a reconverted version of the original mail (in the same folder) looking at mail subject.
    ''' </summary>
    ''' <param name="originalMail"></param>
    ''' <returns></returns>
    Public Function findDecryptedCopy(originalMail As Outlook.MailItem, openIfFound As Boolean) As Boolean
        ' The original's folder is searched for one item received strictly within 3 seconds either
        ' side of the original whose subject begins with the original subject plus " (". Example:
        ' received at 10:00:00 with subject "Offer" searches 09:59:57 to 10:00:03 for LIKE 'Offer
        ' (%'.
        On Error GoTo errorout

        Dim searchCriteria As String
        DoLog(4, "Retrieve objects")

        Dim MyRDOMail As Redemption.RDOMail = Connect.RDOSession.GetRDOObjectFromOutlookObject(originalMail)
        Dim MyRDOFolder As Redemption.RDOFolder = MyRDOMail.Parent
        Dim MyRDOItems As Redemption.RDOItems = MyRDOFolder.Items
        Dim foundItem As Redemption.RDOMail
        Dim searchTimeframe_before As String = MyRDOMail.ReceivedTime.AddSeconds(-3).ToString("yyyy-MM-dd HH:mm:ss")
        Dim searchTimeframe_after As String = MyRDOMail.ReceivedTime.AddSeconds(3).ToString("yyyy-MM-dd HH:mm:ss")

        ' Single quotes in the subject are doubled so they stay literal inside the quoted LIKE
        ' pattern.
        searchCriteria = "[ReceivedTime] > '" & searchTimeframe_before & "' AND [ReceivedTime] < '" & searchTimeframe_after & "' AND ""http://schemas.microsoft.com/mapi/proptag/0x0037001F"" LIKE '" & Replace(MyRDOMail.Subject, "'", "''") & " (%'"

        DoLog(4, "Run Find() in folder [" & MyRDOFolder.Name & "] with following search criteria: " & searchCriteria & "")
        foundItem = MyRDOItems.Find(searchCriteria)

        DoLog(4, "Cleanup")

        CleanupObject(MyRDOItems, MyRDOFolder, MyRDOMail)

        DoLog(4, "Reconverted item found: " & (Not foundItem Is Nothing).ToString)
        If (Not foundItem Is Nothing) And openIfFound Then
            DoLog(4, "Display found item and activate window!")

            ' When a match is opened, reconversion is turned off in Connect first, and the found
            ' item is displayed. After a 250 ms pause, the active window is activated.
            Connect.enabled_ReconvertPossible = False

            foundItem.Display()
            Sleep(250)
            Connect.MyApplication.ActiveWindow.Activate()
        End If
        Return (Not foundItem Is Nothing)

errorout:
        Dim ret As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & MethodBase.GetCurrentMethod.Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If ret = DialogResult.Retry Then Resume

        ' Cancel reports that no copy was found.
        Return False

    End Function

    ''' <summary>
    ''' InvalidateControl makes the ribbon ask its callbacks again for these two controls, so their
    ''' content is refreshed.
    ''' </summary>
    Public Sub InvalidateInfoMenu()
        DoLog(5, "Invalidate Menu Controls")
        Connect.MyRibbon.InvalidateControl("InfoMail")
        Connect.MyRibbon.InvalidateControl("InfoName")
    End Sub
End Module

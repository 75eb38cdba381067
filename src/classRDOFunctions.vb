' Wraps a Redemption MAPI session that shares Outlook's own session and uses it to turn an Outlook
' message into an encrypted one. A message is loaded from an .msg file, with readable S/MIME
' decrypted first. Its recipients, sender, subject, body and attachments go into an encryptRGF
' object, and the encrypted result is attached to a new message that is sent from the store
' matching the original sender. The loaded message, the outgoing message and the public sender and
' recipient fields are shared by all steps. Logon comes first, then LoadMail, then
' MakeAttachmentfromMail, whose result feeds MakeNewRegimailFromRGF; Logoff releases the messages
' and clears the fields.
Option Explicit On

Imports System.Windows.Forms

''' <summary>
''' Excludes the class from COM exposure; together with Friend it can only be used from inside this
''' assembly.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class classRDOFunctions
    ''' <summary>
    ''' Created once per instance; Logon points it at Outlook's MAPI session and Logoff detaches it,
    ''' so one instance can be logged on and off repeatedly.
    ''' </summary>
    Private RDOSession As Redemption.RDOSession = New Redemption.RDOSession
    ''' <summary>
    ''' The message loaded by LoadMail, or the decrypted inner message for S/MIME; both Make
    ''' functions read subject, body, attachments, recipients and conversation data from it.
    ''' </summary>
    Private RDOMail As Redemption.RDOMail
    ''' <summary>
    ''' The outgoing message built and sent by MakeNewRegimailFromRGF; kept as a field so LoadMail
    ''' and Logoff can release one left over from an earlier run.
    ''' </summary>
    Private newRDOMail As Redemption.RDOMail

    ''' <summary>
    ''' Folder whose files Logoff deletes; empty means there is nothing to remove. Logoff appends
    ''' *.* directly, so a non-empty value has to end with a path separator.
    ''' </summary>
    Private TempPath As String = ""

    ' MAPI property tags
    Const PR_ADDRTYPE As Integer = 805437470 ' &H3002001E
    Const PR_SMTP_ADDRESS = 972947486 ' &H39FE001E
    Const PR_MESSAGE_CLASS = 1703966 ' &H1A001E
    Const PR_MESSAGE_DELIVERY_TIME As Integer = 235274304 ' 0xe060040
    Const PR_CREATION_TIME As Integer = 805765184 ' 0x30070040
    Const PR_SENSITIVITY As Integer = 3538947 ' 0x360003

    ''' <summary>
    ''' Set by the caller; getRDOStore compares it case-insensitively with store names, account
    ''' names and Exchange owner names and addresses to pick the sending store.
    ''' </summary>
    Public OriginalSenderName As String = ""
    ''' <summary>
    ''' Set by the caller; used for the same store matching as OriginalSenderName and as the
    ''' second-to-last fallback in DetermineSenderAddress.
    ''' </summary>
    Public OriginalSenderAddress As String = ""
    ''' <summary>
    ''' Comma-separated list from the caller; when non-empty and different from msgRecipients it
    ''' replaces the loaded recipients, both for encryption and on the outgoing message.
    ''' </summary>
    Public OriginalRecipients As String = ""
    ''' <summary>
    ''' Comma-separated resolved recipients of the loaded message, rebuilt by every successful open
    ''' in LoadMail; an empty value makes LoadMail return False.
    ''' </summary>
    Public msgRecipients As String = ""
    ''' <summary>
    ''' Sender address found by DetermineSenderAddress during LoadMail; cleared by Logoff.
    ''' </summary>
    Public msgSenderAddress As String = ""

    ''' <summary>
    ''' Copied to the new message's delivery-report and read-receipt flags (with the field below)
    ''' just before sending; Logoff does not reset either flag.
    ''' </summary>
    Public OriginalReportRequested As Boolean = False
    Public OriginalReadReceiptRequested As Boolean = False

    ''' <summary>
    ''' Attaches the Redemption session to Outlook's running MAPI session instead of opening a
    ''' profile of its own, dropping any earlier connection first. It returns True.
    ''' </summary>
    Public Function Logon() As Boolean
        If RDOSession.LoggedOn Then RDOSession.Logoff()
        RDOSession.MAPIOBJECT = Connect.MyApplication.Session.MAPIOBJECT
        Return True
    End Function

    ''' <summary>
    ''' Releases both messages, detaches from Outlook's session, deletes the temporary folder's
    ''' files and clears the sender and recipient fields, so the next LoadMail starts fresh.
    ''' </summary>
    Public Function Logoff() As Boolean
        If RDOSession.LoggedOn Then
            CleanupObject(RDOMail, newRDOMail)
            RDOSession.MAPIOBJECT = Nothing
        End If

        If Not TempPath = "" Then
            ' From here on, errors are ignored for the rest of the method, so a missing folder or
            ' no matching files does not stop the field resets below.
            On Error Resume Next
            Kill(TempPath & "*.*")
            RmDir(TempPath)
            TempPath = ""
        End If

        ' Runs again outside the LoggedOn check, so the messages are released even when the
        ' session was never attached.
        CleanupObject(RDOMail, newRDOMail)

        OriginalSenderName = ""
        OriginalSenderAddress = ""
        OriginalRecipients = ""
        msgSenderAddress = ""
        msgRecipients = ""

        Return True
    End Function

    ''' <summary>
    ''' Opens an .msg file into RDOMail and rebuilds msgSenderAddress and msgRecipients from it.
    ''' Returns False when the file cannot be opened, when an S/MIME message is opaque signed or
    ''' encrypted, or when no recipient remains after resolving.
    ''' </summary>
    Friend Function LoadMail(Filename As String) As Boolean
        ' Releases the previous message and any unsent outgoing message, so a re-load keeps no
        ' stale objects.
        CleanupObject(RDOMail, newRDOMail)

        RDOMail = RDOSession.GetMessageFromMsgFile(Filename, False)
        If RDOMail IsNot Nothing Then
            ' Only these two message classes take the S/MIME path; any other class, e.g. IPM.Note,
            ' goes straight to the sender and recipient step.
            If RDOMail.MessageClass = "IPM.Note.SMIME" Or RDOMail.MessageClass = "IPM.Note.SMIME.MultipartSigned" Then
                ' This is an S/MIME message
                Dim x As Redemption.RDOEncryptedMessage

                ' The plain object is released and the file is reopened, so the result can be
                ' handled as an RDOEncryptedMessage.
                CleanupObject(RDOMail)
                x = RDOSession.GetMessageFromMsgFile(Filename)
                ' Opaque signed or encrypted content ends loading with the localized error LG(75).
                ' Any other encryption kind has its decrypted message take the place of RDOMail.
                If x.EncryptionKind = Redemption.rdoEncryptionKind.ecOpaqueSignedOrEncrypted Then
                    SayError(LG(75))
                    CleanupObject(x)
                    Return False
                Else
                    RDOMail = x.GetDecryptedMessage
                    CleanupObject(x)
                End If
            End If
        End If

        ' Reached both when the file could not be opened and when decryption gave back Nothing.
        If RDOMail Is Nothing Then
            SelnemexLogging.DoLog(1, "Was not able to get RDOMail from given Filename [" & Filename & "]")
            Return False
        End If

        ' Recreate msgSenderAddress & msgRecipients on re-load
        msgSenderAddress = DetermineSenderAddress(RDOMail)

        SelnemexLogging.DoLog(4, "Determine recipient information from re-loaded RDOMail")
        Dim usRdoRecipients As Redemption.RDORecipients = RDOMail.Recipients
        ' All recipients are resolved against the address book before ResolveMailaddresses builds
        ' the address list from them.
        CType(usRdoRecipients, Redemption.IRDORecipients).ResolveAll()
        msgRecipients = modSelnemexFunctions.ResolveMailaddresses(usRdoRecipients)
        SelnemexLogging.DoLog(4, "---> Identified re-loaded RDOMail recipients: [" & msgRecipients & "]")
        CleanupObject(usRdoRecipients)

        ' Abort if Recipients are empty
        If msgRecipients = "" Then
            ' RDOMail stays loaded even though False is returned, so callers must go by the return
            ' value.
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Checks the loaded message, fills a new encryptRGF with recipients, sender, subject, body and
    ''' attachments, and runs its encrypt step. Returns the encryptor that MakeNewRegimailFromRGF
    ''' takes as input. Returns Nothing when RDOMail is missing, a prerequisite fails, an .rgf/.rgp
    ''' file is attached, no recipient or required sender is found, encryption fails, or the user
    ''' cancels after an error.
    ''' </summary>
    Public Function MakeAttachmentfromMail() As encryptRGF
        Dim RGFEncryptor As New encryptRGF

        ' Any runtime error jumps to the handler at the end, which shows LastPos so the failing
        ' stage can be identified.
        On Error GoTo Err_Handler
        Dim LastPos As String = "Start"

        If IsNothing(RDOMail) Then
            SayError("classRDOFunctions.MakeRegimail was called with no valid mailitem!")
            Return Nothing                                       ' Leave this function, as we're not able to gather the original mailitem itself
        End If

        LastPos = "Check prerequisites"
        If CheckPrerequisites(RDOMail) = False Then Return Nothing ' If any prerequisites are not met, leave this subroutine

        ' Walks the attachments from last to first. A name ending in .rgf or .rgp in any case,
        ' e.g. REPORT.RGP, stops the whole conversion before anything is collected.
        For N As Integer = RDOMail.Attachments.Count To 1 Step -1
            Dim usRdoAttachment As Redemption.RDOAttachment = RDOMail.Attachments.Item(N)
            If usRdoAttachment.FileName.EndsWith(".rgf", StringComparison.CurrentCultureIgnoreCase) Or _
                usRdoAttachment.FileName.EndsWith(".rgp", StringComparison.CurrentCultureIgnoreCase) Then

                SelnemexLogging.DoLog(3, "Denied to attach .rgf/.rgp file [" & usRdoAttachment.FileName & "]. Stop encryption.")

                ' Shows the localized warning LG(68) with %s replaced by the attachment name, then
                ' leaves with Nothing.
                SayWarn(LG(68, "%s", usRdoAttachment.FileName), MessageBoxButtons.OK)
                Exit Function
            End If
            CleanupObject(usRdoAttachment)
        Next


        ' Collecting recipients is the first thing to do. If no recipients were collected,
        ' the encryption process will be anxious, waaay too anxious! :-)

        ' Collect here by using newly collected information
        SelnemexLogging.DoLog(3, "First, using loaded message recipients: [" & msgRecipients & "]")
        RGFEncryptor.recipients = msgRecipients

        If OriginalRecipients <> "" Then
            ' Check if current recipients are unchanged vs. original recipients
            If recipientsTheSame(OriginalRecipients, msgRecipients) = False Then
                ' Recipients were different than the original message
                SelnemexLogging.DoLog(2, "Switch for using original recipients: [" & OriginalRecipients & "]")
                RGFEncryptor.recipients = OriginalRecipients
            End If
        End If

        ' Leaves with Nothing when the chosen list is empty.
        If RGFEncryptor.recipients = "" Then Exit Function            'Leave this function

        LastPos = "Resolve sender address"
        RGFEncryptor.sender = DetermineSenderAddress(RDOMail)
        SelnemexLogging.DoLog(4, "Resolved sender address: [" & RGFEncryptor.sender & "]")
        ' An empty sender aborts only when the UseSenderInfo setting evaluates to 1, which is also
        ' the default when the setting is absent; with 0, encryption goes on with an empty sender.
        If RGFEncryptor.sender = "" And Val(GetSetting("selnemex Outlook AddIn", "Settings", "UseSenderInfo", "1")) = 1 Then
            ' At least one address must be not empty
            ' (If mailpicker is used, sendermail MUST be present as sender mailfield does have no value at all)
            SayError("I was not able to determine a sender address. Please contact support@mailhelp.example.")
            Exit Function
        End If

        ' Next thing: Subject
        LastPos = "Resolve subject"
        ' Trims the subject and replaces each double quote with the marker #CM#; e.g. a subject of
        ' Re: "Q3" plan  with surrounding spaces becomes Re: #CM#Q3#CM# plan.
        RGFEncryptor.subject = Trim(RDOMail.Subject).Replace("""", "#CM#")
        SelnemexLogging.DoLog(3, "Resolved subject: [" & RGFEncryptor.subject & "]")

        ' Extract Body
        LastPos = "Extract body"
        ' Only one body form goes to the encryptor: the HTML body when it is non-empty, otherwise
        ' the plain-text body.
        If RDOMail.HTMLBody <> "" Then
            RGFEncryptor.bodyHtml = RDOMail.HTMLBody
        Else
            RGFEncryptor.bodyText = RDOMail.Body
        End If

        ' Extract Attachments
        LastPos = "Extract attachments"
        RGFEncryptor.attachments = RDOMail.Attachments

        ' Start encryption process using encryptRGFclass
        If Not RGFEncryptor.encrypt Then
            ' A False from encrypt ends the function with Nothing, so no message is built or sent.
            SelnemexLogging.DoLog(2, "Encryption seems failed, leaving MakeRGFfromMail function.")
            Exit Function
        End If

        On Error GoTo Err_Handler
        LastPos = "Done conversion"
        Return RGFEncryptor

' Shared error exit: Retry runs the failing statement again through Resume, and Cancel returns
' Nothing. The normal path returns before reaching this label.
Err_Handler:
        Dim response As DialogResult

        response = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod.Name & vbCr _
            & vbCr & "Error-Number: " & Err.Number & vbCr _
            & "LastPos: " & LastPos _
            , MessageBoxButtons.RetryCancel)

        If response = DialogResult.Retry Then
            Resume
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds and sends the outgoing message. It picks the store with getRDOStore and creates a
    ''' mail item in that store's Outbox or a fallback folder. It then sets the account, sender,
    ''' templated HTML body, encrypted attachment, sent-items folder, subject, reply and normal
    ''' recipients, and conversation data from RDOMail, and calls Send. Returns True after sending,
    ''' and False when the encryptor is Nothing, no store, folder or item is available, or the user
    ''' cancels after an error.
    ''' </summary>
    Public Function MakeNewRegimailFromRGF(ByRef rgfEncryptor As encryptRGF) As Boolean

        On Error GoTo Err_Handler
        ' Set before every step to a short code (1, 4a, 17f-2 and so on) that the error dialog
        ' shows to locate the failing step.
        Dim LastPos As String = ""

        If rgfEncryptor Is Nothing Then
            SelnemexLogging.DoLog(2, "Leaving MakeNewRegimailFromRGF() as rgfEncryptor is empty or false.")
            Return False
        End If

        LastPos = "1"       ' ----------------------------------------------------------------------
        ' getRDOStore picks the store whose owner, account or name matches OriginalSenderName or
        ' OriginalSenderAddress, falling back to the default store.
        Dim usRdoStore As Redemption.RDOStore = getRDOStore()
        LastPos = "2"
        If usRdoStore Is Nothing Then
            Say("Can not get the corresponding store object! Try to send from another account.")
            Return False
        End If

        LastPos = "3"
        ' All later folder, account and sender lookups use this unwrapped store, not the object
        ' getRDOStore returned.
        Dim usRdoStoreUnwrapped As Redemption.RDOStore = RDOSession.Stores.UnwrapStore(usRdoStore)
        SelnemexLogging.DoLog(4, "Chosen store for the new message is [" & usRdoStoreUnwrapped.Name & "]")

        LastPos = "4a"
        ' GetOutbox tries Outbox, then Drafts, then Sent Mail, so the item is created outside the
        ' Outbox when a store has none.
        Dim DefaultFolder As Redemption.RDOFolder = GetOutbox(usRdoStoreUnwrapped)
        LastPos = "4b"
        If DefaultFolder Is Nothing Then
            LastPos = "4c"
            Say("Can not get a default folder as target from store " & usRdoStoreUnwrapped.Name & "! Try to send with another account.")
            LastPos = "4d"
            CleanupObject(usRdoStoreUnwrapped, usRdoStore)
            Return False
        End If

        LastPos = "4e"
        SelnemexLogging.DoLog(4, "Chosen target folder for the new mailitem is [" & usRdoStoreUnwrapped.Name & "->" & DefaultFolder.Name & "] (given to us by Outlook)")

        LastPos = "5a"
        Dim DefaultFolderItems As Redemption.RDOItems = DefaultFolder.Items()
        LastPos = "5b"
        ' Creates an empty mail item in the chosen folder; this object is newRDOMail and is the
        ' one sent at the end.
        newRDOMail = CType(DefaultFolderItems, Redemption.IRDOItems).Add(Redemption.rdoItemType.olMailItem)
        LastPos = "5c"
        If newRDOMail Is Nothing Then
            SelnemexLogging.DoLog(1, "I was not allowed to create a new MailItem in the returned folder.")
            LastPos = "5d"
            Say("Can not create a new mailitem in accounts " & usRdoStoreUnwrapped.Name & "->" & DefaultFolder.Name & " folder! Try to send from another account.")
            CleanupObject(DefaultFolder, DefaultFolderItems, usRdoStoreUnwrapped)
            CleanupObject(usRdoStore)
            Return False
        End If

        ' Now we got a target folder in the target store
        ' Cleanup
        LastPos = "5e"
        ' The folder and its item collection are not needed once the item exists; the store is
        ' still used below for account, sender and sent-folder lookups.
        CleanupObject(DefaultFolder, DefaultFolderItems)  ' Do not cleanup if you like to test something using newUsRdoMail

        LastPos = "6"   ' ---------------------------------------------------------------------
        ' The store's account decides whether the message gets an explicit sending account: it is
        ' set only when its name differs from the default account's name.
        Dim usRdoAccount As Redemption.RDOAccount = usRdoStoreUnwrapped.StoreAccount
        ' Set specific Account Object for sending
        If selnemex_getDefaultAccountName() <> usRdoAccount.Name Then
            ' Set account, as the user configured an account that is not the default mail account
            SelnemexLogging.DoLog(4, "Set newRDOMail.Account to be account [" & usRdoAccount.Name & "]")
            newRDOMail.Account = usRdoAccount
        Else
            SelnemexLogging.DoLog(4, "Skip setting newRDOMail.Account because it is the default account. Will send using default anyway.")
        End If

        ' Resolve sender address and name
        LastPos = "6a" ' ----------------------------------------------------------------------
        ' Sender order: the loaded message's sender, then the current user of the store's account,
        ' then the session's current user. If all three are Nothing, the new message gets no
        ' explicit sender.
        Dim usRdoAddressEntry As Redemption.IRDOAddressEntry = RDOMail.Sender
        If usRdoAddressEntry Is Nothing Then
            usRdoAddressEntry = usRdoAccount.CurrentUser
        End If

        LastPos = "7"   ' ----------------------------------------------------------------------
        ' Fallback, if the selected store using the settings did not return a 
        ' 'usRdoAddressEntry' (which describes the really used sender mailaddress).
        If usRdoAddressEntry Is Nothing Then
            SelnemexLogging.DoLog(2, "Store " & usRdoStoreUnwrapped.Name & " did not return a Currentuser object. Try getting sender from RDOSession.Currentuser as fallback.")
            usRdoAddressEntry = RDOSession.CurrentUser
        End If

        LastPos = "7a"  ' ----------------------------------------------------------------------
        If usRdoAddressEntry Is Nothing Then
            SelnemexLogging.DoLog(2, "Can not determine a valid sender account object! Leave Sender unset.")
        Else
            LastPos = "7b"
            newRDOMail.Sender = usRdoAddressEntry
            SelnemexLogging.DoLog(4, "Set sender account to [" & usRdoAddressEntry.SMTPAddress & "]")
        End If

        LastPos = "9"   '----------------------------------------------------------------------
        Dim rAccount As New accountConfig
        Dim rACFG As selnemexAccountConfig = rAccount.getConfig(False, True)

        Dim NewMailSenderAddress As String = rACFG.Mailaddress
        If InStr(NewMailSenderAddress, "@") < 1 Then
            ' Use sender address from Outlook
            SelnemexLogging.DoLog(4, "I was not able to get sender address from selnemex config. Try using Outlook CurrentUser.")
            NewMailSenderAddress = selnemex_getCurrentUsersMailaddress()
            SelnemexLogging.DoLog(4, "Using [" & NewMailSenderAddress & "].")
        End If

        LastPos = "10"   ' ----------------------------------------------------------------------
        Dim NewMailSenderName As String = rACFG.UserRealname
        ' An empty configured name is replaced by the name of Redemption's SafeCurrentUser.
        If NewMailSenderName = "" Then
            SelnemexLogging.DoLog(2, "I was not able to get sender name from selnemex config. Try using Outlook CurrentUser.")
            Dim CU As New Redemption.SafeCurrentUser
            NewMailSenderName = CU.Name
            CleanupObject(CU)
            SelnemexLogging.DoLog(4, "Using [" & NewMailSenderName & "].")
        End If

        LastPos = "10a"  ' ---------------------------------------------------------------
        ' The HTML template from the encryptor carries placeholders that are filled here.
        Dim newHTMLBody As String = rgfEncryptor.rgfHtmlBody

        ' Replace with vbTextCompare matches the placeholders in any case, e.g. @SenderName@ as
        ' well. The values pass through HTMLEntityEncode before they go into the HTML.
        newHTMLBody = Replace(newHTMLBody, "@SENDERNAME@", HTMLEntityEncode(NewMailSenderName), , , vbTextCompare)
        newHTMLBody = Replace(newHTMLBody, "@SENDERADDRESS@", HTMLEntityEncode(NewMailSenderAddress), , , vbTextCompare)

        LastPos = "11"   ' ---------------------------------------------------------------
        SelnemexLogging.DoLog(4, "Set new HTML body property with default template")
        With newRDOMail
            .HTMLBody = newHTMLBody
        End With

        LastPos = "12"   ' ---------------------------------------------------------------
        SelnemexLogging.DoLog(4, "Now adding RGF file to the mail...")
        Dim usRdoAttachments As Redemption.RDOAttachments = newRDOMail.Attachments
        ' The encrypted payload is attached straight from the encryptor's byte array. File name
        ' and display name both take rgfFilename, and the attachment's MIME tag property gets the
        ' custom type.
        Dim usRdoAttachment As Redemption.RDOAttachment = CType(usRdoAttachments, Redemption.IRDOAttachments).Add(rgfEncryptor.rgfByteArray)
        usRdoAttachment.FileName = rgfEncryptor.rgfFilename
        usRdoAttachment.DisplayName = rgfEncryptor.rgfFilename
        CType(usRdoAttachment, Redemption.IRDOAttachment).Fields(&H370E001E) = "application/vnd.selnemex" ' PR_ATTACH_MIME_TAG
        CleanupObject(usRdoAttachments, usRdoAttachment)

        LastPos = "13"   ' ---------------------------------------------------------------
        ' The three flag values are combined with Or into one property value: &H20000 Or &H40000
        ' Or &H100000 = &H160000.
        Dim PR_TRUST_SENDER As Integer = 1493303299 ' &H59020003
        Dim TrustFlagA As Integer = &H20000
        Dim TrustFlagB As Integer = &H100000
        Dim TrustFlagC As Integer = &H40000
        Dim PROPTAG_INTERNET_CPID As Integer = 1493762051 ' &H59090003
        Dim CodePage As Integer = 1
        Dim EncodingType As Integer = 2

        LastPos = "14"   ' ---------------------------------------------------------------
        SelnemexLogging.DoLog(4, "Set HTML and MIME encoding for the new mailitem")
        CType(newRDOMail, Redemption.IRDOMail).Fields(PR_TRUST_SENDER) = TrustFlagA Or TrustFlagC Or TrustFlagB
        CType(newRDOMail, Redemption.IRDOMail).Fields(PROPTAG_INTERNET_CPID) = EncodingType

        LastPos = "15"   ' ---------------------------------------------------------------
        ' Errors are suppressed while the sent folder is looked up and assigned, so a store
        ' without a Sent Mail folder leaves SaveSentMessageFolder unset instead of aborting.
        ' Err.Clear resets the error state before the handler is armed again.
        On Error Resume Next
        Dim usRdoFolder As Redemption.RDOFolder = GetSentFolder(usRdoStoreUnwrapped)
        If Err.Number = 0 Then
            If Not usRdoFolder Is Nothing Then
                LastPos = "16"
                newRDOMail.SaveSentMessageFolder = usRdoFolder
                SelnemexLogging.DoLog(4, "Set SaveSentMessageFolder property to folder [" & usRdoFolder.Name & "] -> Error: [" & Err.Number & " - " & Err.Description & "]")
                CleanupObject(usRdoFolder)
            End If
        End If
        Err.Clear()

        ' Normal error handling resumes for the remaining steps, including Send.
        On Error GoTo Err_Handler
        LastPos = "17"   ' ---------------------------------------------------------------
        SelnemexLogging.DoLog(4, "Setting Subject...")
        newRDOMail.Subject = RDOMail.Subject

        LastPos = "17a" ' ---------------------------------------------------------------
        ' Set the same reply recipients to receive replies
        If RDOMail.ReplyRecipients.Count > 0 Then
            LastPos = "17b"
            Dim usRdoMailAccount As Redemption.RDOAccount
            usRdoMailAccount = RDOMail.Account
            LastPos = "17c"
            ' Skip setting ReplyRecipients to compensate app crashing at send() in activesync accounts
            If usRdoMailAccount IsNot Nothing AndAlso usRdoMailAccount.AccountType = Redemption.rdoAccountType.atEAS Then
                SelnemexLogging.DoLog(2, "Skip setting ReplyRecipients because it will crash ActiveSync accounts (JD/22 Nov 2017)")
            Else
                SelnemexLogging.DoLog(4, "Setting ReplyRecipients...")
                LastPos = "17d"
                newRDOMail.ReplyRecipients = RDOMail.ReplyRecipients
            End If
            LastPos = "17e"
            CleanupObject(usRdoMailAccount)
        End If

        LastPos = "17f" ' ---------------------------------------------------------------
        SelnemexLogging.DoLog(4, "Setting Recipients...")
        ' Uses the same rule as MakeAttachmentfromMail, so the recipients here match the ones the
        ' encryptor received.
        If OriginalRecipients <> "" Then
            ' Check if current recipients are unchanged vs. original recipients
            If recipientsTheSame(OriginalRecipients, msgRecipients) = False Then
                ' Recipients were different than the original message
                SelnemexLogging.DoLog(4, "Recipient Mismatch detected. Using OriginalRecipients...")
                newRDOMail.Recipients.Clear()
                Dim allArgs() As String = Split(OriginalRecipients, ",")
                LastPos = "17f-1"

                Dim i As Long
                For i = LBound(allArgs) To UBound(allArgs)
                    SelnemexLogging.DoLog(4, "Adding Recipient [" & allArgs(i) & "]...")
                    Dim r As Redemption.RDORecipient = newRDOMail.Recipients.Add(allArgs(i))
                    CleanupObject(r)
                Next
            Else
                SelnemexLogging.DoLog(4, "Recipients seem fine and unchanged (standard). Keep loaded OL message recipients...")
                LastPos = "17f-2"
                ' Recipients are unchanged, but we like to use the resolved ones
                newRDOMail.Recipients = RDOMail.Recipients
            End If
        Else
            SelnemexLogging.DoLog(4, "No OriginalRecipients available. Keep loaded OL message recipients...")
            LastPos = "17f-3"
            ' No OriginalRecipients detected, use all recipients of the RDOMail object
            newRDOMail.Recipients = RDOMail.Recipients
        End If

        LastPos = "17g" ' ---------------------------------------------------------------
        SelnemexLogging.DoLog(4, "Setting ReceivedDate...")
        ' ReceivedTime takes the current local time. Conversation topic, conversation index and
        ' Mileage are copied from the loaded message, so the new message carries the same
        ' conversation data.
        newRDOMail.ReceivedTime = Now
        newRDOMail.ConversationTopic = RDOMail.ConversationTopic
        newRDOMail.ConversationIndex = RDOMail.ConversationIndex

        newRDOMail.Mileage = RDOMail.Mileage

        ' Determines whether the originator of a message has requested a report of delivery
        ' Reference: https://msdn.microsoft.com/en-us/library/office/bb146847.aspx
        newRDOMail.OriginatorDeliveryReportRequested = OriginalReportRequested

        ' Indicates whether a read receipt is requested for the item.
        ' Reference: https://msdn.microsoft.com/en-us/library/office/bb146847.aspx
        newRDOMail.ReadReceiptRequested = OriginalReadReceiptRequested

        ' Cleanup
        LastPos = "18"   ' ---------------------------------------------------------------
        ' Store, sender and account objects are released before Send; newRDOMail is kept until its
        ' EntryID has been read after sending.
        CleanupObject(usRdoStoreUnwrapped, usRdoStore, usRdoAddressEntry)
        CleanupObject(usRdoAccount)

        ' Send regimail
        LastPos = "19"   ' ---------------------------------------------------------------
        newRDOMail.Send()
        SelnemexLogging.DoLog(4, "Called Send() method now. Final EntryID: " & newRDOMail.EntryID)

        ' Try to find account of message to trigger send&receive in case of pop3
        Dim RDOUsedAccount As Redemption.RDOAccount = newRDOMail.Account
        ' If the sent message reports no account, its EntryID is not queued for a send/receive.
        If RDOUsedAccount IsNot Nothing Then
            ' PST and POP3 messages may stay in the Outbox until a send/receive runs, so their
            ' EntryID is queued in Connect.selnemexToTriggerSend.
            If RDOUsedAccount.AccountType = Redemption.rdoAccountType.atPST Or RDOUsedAccount.AccountType = Redemption.rdoAccountType.atPOP3 Then
                ' Trigger S/R for PST and POP3 accounts to get the just created mail in the outbox sent
                SelnemexLogging.DoLog(4, "Add EntryID to triggered sending because it is a POP3 account. EntryID: [" & newRDOMail.EntryID & "]")
                Connect.selnemexToTriggerSend.Add(newRDOMail.EntryID, Nothing, Nothing, Nothing)
            End If
            CleanupObject(RDOUsedAccount)
        End If

        LastPos = "20"   ' ---------------------------------------------------------------
        ' Releases the outgoing message; after this the class holds only RDOMail until the next
        ' LoadMail or Logoff.
        CleanupObject(newRDOMail)

        Return True

' Retry runs the failed statement again; Cancel returns False.
Err_Handler:
        Dim response As DialogResult

        response = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod.Name & vbCr _
            & vbCr & "Error-Number: " & Err.Number & vbCr _
            & "LastPos: " & LastPos _
            , MessageBoxButtons.RetryCancel)

        If response = DialogResult.Retry Then
            Resume
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the store's Outbox, else Drafts, else Sent Mail, or Nothing when none is found.
    ''' Because errors are suppressed, a GetDefaultFolder call that raises counts as Nothing and the
    ''' next folder is tried.
    ''' </summary>
    Private Function GetOutbox(ByRef Store As Redemption.RDOStore) As Redemption.RDOFolder
        On Error Resume Next

        Dim usRdoFolder As Redemption.RDOFolder

        SelnemexLogging.DoLog(4, "Searching Outbox. Try to get this store's outbox folder...")
        usRdoFolder = Store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox)
        If usRdoFolder Is Nothing Then
            SelnemexLogging.DoLog(4, "Folder olFolderOutbox returned nothing. Try to get drafts folder...")
            usRdoFolder = Store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
        End If
        If usRdoFolder Is Nothing Then
            SelnemexLogging.DoLog(4, "Folder olFolderDrafts returned nothing. Try to get sent mail folder...")
            usRdoFolder = Store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
        End If
        If usRdoFolder Is Nothing Then
            SelnemexLogging.DoLog(1, "Can not get a default folder as target from store " & Store.Name & "!")
            Err.Clear()
            Return Nothing
        End If

        Err.Clear()
        ' Error handling is reset once a folder is found, so a failure while reading its Name for
        ' the log goes to the caller.
        On Error GoTo 0 ' Reset error handling
        SelnemexLogging.DoLog(4, "Returning folder [" & usRdoFolder.Name & "]")
        Return usRdoFolder
    End Function
    ''' <summary>
    ''' Returns the store's Sent Mail folder. When the lookup raises, the assignment is skipped and
    ''' the variable keeps its initial Nothing, which is returned.
    ''' </summary>
    Private Function GetSentFolder(ByRef Store As Redemption.RDOStore) As Redemption.RDOFolder
        On Error Resume Next

        Dim usRdoFolder As Redemption.RDOFolder = Store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)

        Err.Clear()
        On Error GoTo 0 ' Reset error handling
        Return usRdoFolder
    End Function


    ''' <summary>
    ''' Shows a warning and returns False for the first failed check: no message, a non-blank Bcc
    ''' line, no recipients in either msgRecipients or OriginalRecipients, or a blank subject.
    ''' Otherwise it returns True. Checks run in that order, so a message with both Bcc and an empty
    ''' subject reports only the Bcc problem.
    ''' </summary>
    Private Function CheckPrerequisites(ByRef MailItem As Redemption.RDOMail) As Boolean

        On Error GoTo Err_Handler

        Dim tmp As String
        ' Starts as True; each failing branch sets it to False and reaches Exit Function.
        CheckPrerequisites = True

        If MailItem Is Nothing Then
            SayWarn("Can not get mailitem object (CheckPrerequisites). Please contact support@mailhelp.example for further help.")
            Return False
        End If

        ' Check presence of recipients
        If Trim(MailItem.BCC) <> "" Then            ' Bcc: recpient MUST be empty
            SayWarn(LG(32))
            CheckPrerequisites = False
        ElseIf msgRecipients = "" And OriginalRecipients = "" Then     ' Also someone must be in the new To: or oldRecipients field
            SayWarn(LG(33))
            CheckPrerequisites = False
        Else
            ' Check presence of Subject
            tmp = Trim(MailItem.Subject)
            If tmp = "" Then            ' Subject MUST contain a value, otherwise we'll only see an error message later.
                SayWarn(LG(60))
                CheckPrerequisites = False
            Else
                Exit Function           ' If nothing gets a problem, we'll leave this function now
            End If
        End If

        Exit Function

Err_Handler:
        Dim response As DialogResult

        response = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod.Name & vbCr _
            & vbCr & "Error-Number: " & Err.Number _
            , MessageBoxButtons.RetryCancel)

        If response = DialogResult.Retry Then
            Resume
        End If
    End Function

    ''' <summary>
    ''' Returns the first sender address that IsValidMailaddress accepts, trying in order:
    ''' on-behalf-of address, the message account's current user, SenderEmailAddress, the Sender
    ''' entry's SMTP address, the sender SMTP and sent-representing address properties,
    ''' OriginalSenderAddress, and the current user's address. Returns an empty string when none
    ''' qualifies. E.g. if the on-behalf-of address is empty and the account has none, a valid
    ''' SenderEmailAddress comes back.
    ''' </summary>
    Private Function DetermineSenderAddress(ByRef rdoMail As Redemption.RDOMail) As String
        On Error GoTo Err_Handler

        Dim LastPos As String = "1"

        Dim tmp = rdoMail.SentOnBehalfOfEmailAddress
        If IsValidMailaddress(tmp) Then
            SelnemexLogging.DoLog(4, "Found sender address using rdoMail.SentOnBehalfOfEmailAddress [" & tmp & "]")
            Return tmp
        End If

        LastPos = "2"
        Dim rdoAccount As Redemption.RDOAccount = rdoMail.Account
        If rdoAccount IsNot Nothing Then
            LastPos = "2b"
            ' CurrentUser is read with no Nothing check; an error here goes to the handler, where
            ' Ignore carries on with the next statement.
            tmp = rdoAccount.CurrentUser.SMTPAddress
            CleanupObject(rdoAccount)
            If IsValidMailaddress(tmp) Then
                SelnemexLogging.DoLog(4, "Found sender address using rdoMail.Account.CurrentUser.SMTPAddress [" & tmp & "]")
                Return tmp
            End If
        End If
        CleanupObject(rdoAccount)

        LastPos = "3"
        If rdoMail.SenderEmailAddress IsNot Nothing Then
            If IsValidMailaddress(rdoMail.SenderEmailAddress) Then
                SelnemexLogging.DoLog(4, "Found sender address using rdoMail.SenderEmailAddress [" & rdoMail.SenderEmailAddress & "]")
                Return rdoMail.SenderEmailAddress
            End If
        End If

        LastPos = "4"
        Dim rdoAddressEntry As Redemption.RDOAddressEntry = rdoMail.Sender
        If rdoAddressEntry IsNot Nothing Then
            If IsValidMailaddress(rdoAddressEntry.SMTPAddress) Then
                SelnemexLogging.DoLog(4, "Found sender address using rdoMail.Sender.SMTPAddress [" & rdoAddressEntry.SMTPAddress & "]")
                Return rdoAddressEntry.SMTPAddress
            End If
        End If
        CleanupObject(rdoAddressEntry)

        LastPos = "5"
        Dim myProperty As Integer = &H5D01001F ' PR_SENDER_SMTP_ADDRESS_W
        tmp = rdoMail.Fields(myProperty)
        If IsValidMailaddress(tmp) Then
            SelnemexLogging.DoLog(4, "Found sender address using rdoMail.Fields(PidTagSenderSmtpAddress_W) [" & tmp & "]")
            Return tmp
        End If

        LastPos = "6"
        tmp = rdoMail.Fields(&H65001F) ' PR_SENT_REPRESENTING_EMAIL_ADDRESS_W
        If IsValidMailaddress(tmp) Then
            SelnemexLogging.DoLog(4, "Found sender address using rdoMail.Fields(RP_SENT_REPRESENTING_EMAIL_ADDRESS_W) [" & tmp & "]")
            Return tmp
        End If

        LastPos = "7"
        If IsValidMailaddress(OriginalSenderAddress) Then
            SelnemexLogging.DoLog(4, "[fallback] Found sender address using OriginalSenderAddress variable [" & OriginalSenderAddress & "]")
            Return OriginalSenderAddress
        End If

        LastPos = "8"
        tmp = selnemex_getCurrentUsersMailaddress()
        If IsValidMailaddress(tmp) Then
            SelnemexLogging.DoLog(4, "[fallback] Found sender address using selnemex_getCurrentUsersMailaddress() [" & tmp & "]")
            Return tmp
        End If

        SelnemexLogging.DoLog(2, "Failed to determine any sender mailaddress. Check config.")
        Return ""

' Abort returns an empty string, Retry repeats the failing statement, and Ignore continues after
' it, so the remaining sources are still tried.
Err_Handler:
        Dim response As DialogResult

        response = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod.Name & vbCr _
            & vbCr & "Error-Number: " & Err.Number & vbCr _
            & "LastPos: " & LastPos _
            , MessageBoxButtons.AbortRetryIgnore)

        If response = DialogResult.Retry Then
            Resume
        End If

        If response = DialogResult.Ignore Then
            Resume Next
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Scans all stores for one belonging to the original sender and returns it, or the default
    ''' store when none matches, or Nothing when there is no default store. Unknown, public-folder
    ''' and BCM stores, stores without an account, stores whose name contains the IgnoreStore
    ''' setting, and Exchange archive stores are skipped.
    ''' </summary>
    Public Function getRDOStore() As Redemption.RDOStore
        ' Get current available stores
        Dim Stores As Redemption.RDOStores = RDOSession.Stores
        Dim N As Integer
        Dim usRdoStore As Redemption.RDOStore = Nothing
        Dim usRdoAccount As Redemption.RDOAccount
        Dim usRdoAddress As Redemption.RDOAddressEntry
        Dim usRdoExchangeMbx As Redemption.RDOExchangeMailboxStore

        Dim lastPos As String = "1"

        ' Init settings
        Dim ignoreStore As String = GetSetting("selnemex Outlook AddIn", "Settings", "IgnoreStore", readRegistrySetting("IgnoreStore"))

        On Error GoTo Err_Handler

        ' -------------------
        ' Get right store: Use originating store of clicked mail by using the best available info we have (OriginalSenderName & OriginalSenderAddress)

        lastPos = "1"  ' ----------------------------------------------------------------------
        SelnemexLogging.DoLog(4, "Searching for store to use... Count: " & Stores.Count & " Sender name [" & OriginalSenderName & "] and SMTPAddress [" & OriginalSenderAddress & "]")

        ' The first matching store wins: Exit For keeps it in usRdoStore and skips the cleanup at
        ' the end of the loop body, where each non-matching store is released.
        For N = 1 To Stores.Count
            lastPos = "2"  ' ----------------------------------------------------------------------
            usRdoStore = Stores.Item(N)

            lastPos = "3"  ' ----------------------------------------------------------------------
            If usRdoStore.StoreKind <> Redemption.TxStoreKind.skUnknown And usRdoStore.StoreKind <> Redemption.TxStoreKind.skPublicFolders And usRdoStore.StoreKind <> Redemption.TxStoreKind.skBCM Then
                usRdoAccount = usRdoStore.StoreAccount
                If usRdoAccount IsNot Nothing Then

                    ' Check for exchange store kind to choose or not also sub accounts/other EX-accounts other than the prio one configured in Outlook
                    ' skPrimaryExchangeMailbox and skDelegateExchangeMailbox
                    If usRdoStore.StoreKind = Redemption.TxStoreKind.skPrimaryExchangeMailbox Or usRdoStore.StoreKind = Redemption.TxStoreKind.skDelegateExchangeMailbox Then
                        lastPos = "4-1a"  ' ----------------------------------------------------------------------
                        ' Exchange mailbox stores are matched through their owner's SMTP address
                        ' and name as well as the store name.
                        usRdoExchangeMbx = usRdoStore
                        usRdoAddress = usRdoExchangeMbx.Owner   ' Get the owner of each store

                        SelnemexLogging.DoLog(4, "Compare store " & N & " [" & usRdoStore.Name & "] account name [" & usRdoAccount.Name & "] and Exchange store owner SMTPAddress [" & usRdoAddress.SMTPAddress & "]")

                        ' Disregard stores with names that do match a restrictive filter
                        If Not ignoreStore = "" Then
                            If InStr(usRdoStore.Name, ignoreStore, vbTextCompare) > 0 Then
                                SelnemexLogging.DoLog(4, "-> Skip EX store [" & usRdoStore.Name & "] because it matches the filter (IgnoreStore).")
                                CleanupObject(usRdoAddress, usRdoAccount, usRdoStore)
                                Continue For
                            End If
                        End If

                        ' If this EX store is an archive store, continue searching for a suitable store and account(!)
                        lastPos = "4-1b"  ' ----------------------------------------------------------------------
                        If usRdoExchangeMbx.IsArchive Then
                            SelnemexLogging.DoLog(4, "-> Skip EX store [" & usRdoStore.Name & "] because it is an archive store (IsArchive).")
                            CleanupObject(usRdoAddress, usRdoAccount, usRdoStore)
                            Continue For
                        End If

                        lastPos = "4-2"  ' ----------------------------------------------------------------------
                        ' Compare stores focusing on SMTPAddress property
                        If LCase(usRdoAddress.SMTPAddress) = LCase(OriginalSenderName) Or LCase(usRdoAddress.SMTPAddress) = LCase(OriginalSenderAddress) Or _
                           LCase(usRdoAddress.Name) = LCase(OriginalSenderName) Or LCase(usRdoAddress.Name) = LCase(OriginalSenderAddress) Or _
                           LCase(usRdoStore.Name) = LCase(OriginalSenderName) Or LCase(usRdoStore.Name) = LCase(OriginalSenderAddress) Then
                            ' This store MATCHES the original sender address, so let's use this store
                            lastPos = "4-3"  ' ----------------------------------------------------------------------
                            SelnemexLogging.DoLog(4, "=> Success! Chosen store is [" & usRdoStore.Name & "].")
                            CleanupObject(usRdoAddress)
                            CleanupObject(usRdoAccount)
                            Exit For
                        Else
                            ' This store does not match, try next store
                            lastPos = "4-4"  ' ----------------------------------------------------------------------
                            SelnemexLogging.DoLog(4, "-> Unmatched Exchange Account: SMTPAddress [" & usRdoAddress.SMTPAddress & "] Owner-Type [" & usRdoAddress.Type & "]")
                            CleanupObject(usRdoAddress, usRdoExchangeMbx)
                        End If
                        ' POP/SMTP/IMAP/OTHER Account
                    Else
                        lastPos = "4-a"  ' ----------------------------------------------------------------------
                        SelnemexLogging.DoLog(4, "Compare store " & N & " [" & usRdoStore.Name & "] account name [" & usRdoAccount.Name & "]")

                        ' Disregard stores with names that do match a restrictive filter
                        lastPos = "4-b"  ' ----------------------------------------------------------------------
                        If Not ignoreStore = "" Then
                            If InStr(usRdoStore.Name, ignoreStore, vbTextCompare) > 0 Then
                                SelnemexLogging.DoLog(4, "-> Skip store [" & usRdoStore.Name & "] because it matches the filter (IgnoreStore).")
                                CleanupObject(usRdoStore)
                                Continue For
                            End If
                        End If

                        ' Compare stores focusing on SMTPAddress property
                        lastPos = "4-c"  ' ----------------------------------------------------------------------
                        If LCase(usRdoAccount.Name) = LCase(OriginalSenderName) Or LCase(usRdoAccount.Name) = LCase(OriginalSenderAddress) Or _
                           LCase(usRdoStore.Name) = LCase(OriginalSenderName) Or LCase(usRdoStore.Name) = LCase(OriginalSenderAddress) Then
                            ' This store MATCHES the original sender address, so let's use this store
                            lastPos = "4-d"  ' ----------------------------------------------------------------------
                            SelnemexLogging.DoLog(4, "=> Success! Chosen store is [" & usRdoStore.Name & "].")
                            CleanupObject(usRdoAccount)
                            Exit For
                        Else
                            ' This store does not match, try next store
                            lastPos = "4-e"  ' ----------------------------------------------------------------------
                            SelnemexLogging.DoLog(4, "-> Unmatched POP/IMAP/OTHER Account")
                        End If
                    End If
                    CleanupObject(usRdoAccount)
                Else
                    SelnemexLogging.DoLog(4, "Skip store [" & usRdoStore.Name & "] with no StoreAccount")
                End If
            Else
                SelnemexLogging.DoLog(4, "Skip store [" & usRdoStore.Name & "] of wrong type (won't use 'unknown', 'PublicFolders' and 'BCM')")
            End If
            lastPos = "6"
            CleanupObject(usRdoStore)
        Next N

        lastPos = "7"   ' -------------------
        ' When no store matched, the default store is the last option.
        If usRdoStore Is Nothing Then
            ' First: Try to resolve usRdoStore using the RDOMail object
            SelnemexLogging.DoLog(4, "The given RDOMail-object was not usefull to find the store. I try using the DefaultStore...")
            lastPos = "8"  ' ----------------------------------------------------------------------
            If Stores.DefaultStore IsNot Nothing Then
                ' Use DefaultStore if we do not have any other option left
                lastPos = "9"  ' ----------------------------------------------------------------------
                usRdoStore = Stores.DefaultStore
            Else
                lastPos = "10"  ' ----------------------------------------------------------------------
                SelnemexLogging.DoLog(4, "Outlook even did not return a valid DefaultStore. No chance :-(")
            End If
        End If

        lastPos = "11"  ' ----------------------------------------------------------------------
        ' Only the collection is released; the returned store stays with the caller.
        CleanupObject(Stores)

        Return usRdoStore

' Retry repeats the failing statement. Cancel leaves the function with no assigned result, so the
' caller gets Nothing and MakeNewRegimailFromRGF reports that no store was found.
Err_Handler:
        Dim response As DialogResult

        response = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod.Name & vbCr _
                 & vbCr & "Error-Number: " & Err.Number & vbCr _
                 & "LastPos: " & lastPos _
                 , MessageBoxButtons.RetryCancel)

        If response = DialogResult.Retry Then
            Resume
        End If
    End Function

End Class

' Decrypts an encrypted message carried as an attachment of an Outlook mail item and exposes its
' subject, sender, recipients, body and attachments as properties. The constructor does all the
' work in a fixed order. It wraps the mail in a Redemption SafeMailItem and extracts the
' attachment, then logs in through the shared ctx. It pins the attachment bytes and passes their
' address to parse, then decrypt. Finally it collects the decrypted attachments and turns base64
' inline images of an HTML body into named attachments. A failed step skips the rest, and both
' normal exit and the error handler end in one cleanup block.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.Text.RegularExpressions
Imports SelnemexToolkit
Imports SelnemexToolkit.baseFunctions
Imports System.Web.Script.Serialization
Imports System.IO
Imports System.Windows.Forms
Imports Redemption
<ComVisible(False)> _
Public Class decryptRGF
    ''' <summary>
    ''' Message handle filled by rtkParse and read by every later tkMsgGet and rtkGetAttachment
    ''' call; cleanup frees it only when msgPtr is non-zero.
    ''' </summary>
    Private msg As New rtkMsg

    ''' <summary>
    ''' Set to True only after parse, decrypt, attachment retrieval and inline-image conversion have
    ''' all finished, so callers should check it before trusting the other properties.
    ''' </summary>
    Property success As Boolean = False
    Property subject As String = ""
    ''' <summary>
    ''' Only one of bodyHtml and bodyText is filled for a given message; the other keeps its empty
    ''' default.
    ''' </summary>
    Property bodyHtml As String = ""
    Property bodyText As String = ""
    Property sender As String = ""
    Property senderName As String = ""
    Property recipients As String = ""

    ''' <summary>
    ''' Holds decrypted file attachments first, then any inline images taken from the HTML body, in
    ''' that order.
    ''' </summary>
    Property attachments As List(Of rgfAttachment) = New List(Of rgfAttachment)

    Sub New(ByRef MailObject As Outlook.MailItem)

        ' Any runtime error jumps to ErrHandler. Choosing Retry there re-runs the statement that
        ' failed; Cancel goes on with the cleanup.
        On Error GoTo ErrHandler

        ' Label of the current step; the error handler shows it as LastPos, so it is reassigned
        ' before each step that can fail.
        Dim strTempName As String = "1"
        Dim retCode As Integer
        Dim ptrAtt As New rtkAtt()
        Dim numChars As Integer
        ' Declared at method level so the cleanup block can test IsAllocated even when the failure
        ' happened before the buffer was pinned.
        Dim handle As GCHandle

        Dim safeMail As New Redemption.SafeMailItem
        Dim MailObjectFile As Attachment

        DoLog(4, "Start decrypt RGF attachment from email")

        safeMail.Item = MailObject

        strTempName = "Call RGF extraction"
        MailObjectFile = selnemex_ExtractRGFFile(safeMail)
        If MailObjectFile Is Nothing Then
            DoLog(RgfLogLevel.RGF_LOGLEVEL_ERROR, "No RGF file found after extraction. Stop decryption.")
        Else
            If createSelnemexContext(True, True) = False Then
                DoLog(RgfLogLevel.RGF_LOGLEVEL_ERROR, "Failed to login. Stop decryption.")
            Else
                DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Prepare data to decrypt...")
                strTempName = "Prepare decrypt"
                Dim buffer As Byte() = CType(MailObjectFile.AsArray, [Byte]())
                ' Pinning stops the garbage collector from moving the array while unmanaged code
                ' reads it through Address; it stays pinned until the cleanup block.
                handle = GCHandle.Alloc(buffer, GCHandleType.Pinned)
                Dim Address As IntPtr = Marshal.UnsafeAddrOfPinnedArrayElement(buffer, 0)

                strTempName = "Parse RGF"
                DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Parsing the data...")
                retCode = rtkParse(ctx, Address, buffer.Length, msg)

                If retCode <> Return_Codes.RTK_SUCCESS Then
                    DoLog(RgfLogLevel.RGF_LOGLEVEL_ERROR, "Failed to parse RGF message (code" & Str(retCode) & "). Stop decryption.")
                    saySelnemexError(retCode, Nothing)
                Else
                    strTempName = "Retrieve first variables"
                    DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Retrieve values...")
                    subject = tkMsgGet(msg, rtkMsgContent.RTK_SUBJECT)
                    sender = tkMsgGet(msg, rtkMsgContent.RTK_SENDER)
                    senderName = tkMsgGet(msg, rtkMsgContent.RTK_SENDER_NAME)
                    recipients = tkMsgGet(msg, rtkMsgContent.RTK_RECIPIENTS)

                    ' Placeholder values passed to saySelnemexError when decryption fails; a parse
                    ' failure passes Nothing instead.
                    Dim valueMap As New Dictionary(Of String, String)

                    valueMap.Add("<emails>", recipients)
                    valueMap.Add("<provider>", tkContextGet(ctx, rtkCtxOpt.RTK_PROVIDER_URL, ""))

                    strTempName = "Run rtkDecrypt"
                    DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Run decrypt...")
                    retCode = rtkDecrypt(msg)
                    If retCode <> Return_Codes.RTK_SUCCESS Then
                        ' RGF message could not get decrypted.
                        DoLog(RgfLogLevel.RGF_LOGLEVEL_ERROR, "Failed to decrypt RGF message (code" & Str(retCode) & "). Stop decryption.")
                        saySelnemexError(retCode, valueMap)
                    Else
                        strTempName = "Get body"
                        DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Retrieve body...")
                        ' Got the message, now Get the body
                        Dim ptrBody As String
                        ptrBody = tkMsgGet(msg, rtkMsgContent.RTK_BODY)

                        ' Str puts a leading space before a positive number, so a 1234-character
                        ' body logs as "Body length: 1234".
                        DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Body length:" & Str(Len(ptrBody)))

                        ' Only the first 500 characters are searched, case-insensitively.
                        ' "<!DOCTYPE html><HTML>…" goes to bodyHtml, while a body whose first
                        ' "<html" appears after character 500 is kept as text.
                        If InStr(1, Left(ptrBody, 500), "<html", CompareMethod.Text) > 0 Then
                            bodyHtml = ptrBody
                        Else
                            bodyText = ptrBody
                        End If
                        ' Prepare to get attachments

                        strTempName = "Retrieve attachments"
                        DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Retrieve attachments...")

                        Dim Done As Boolean
                        Done = False

                        'Loop while there's attachments.
                        Do
                            ' Called repeatedly on the same msg; the loop stops at the first
                            ' non-success code or zero attPtr. An attachment whose name cannot be
                            ' read is skipped without ending the loop.
                            retCode = rtkGetAttachment(msg, ptrAtt)

                            If retCode = Return_Codes.RTK_SUCCESS And ptrAtt.attPtr <> IntPtr.Zero Then
                                strTempName = "Process attachment..."

                                Dim ptrFilename As IntPtr : ptrFilename = IntPtr.Zero
                                Dim ptrData As IntPtr : ptrData = IntPtr.Zero

                                If rtkAttGetName(ptrAtt, ptrFilename) = Return_Codes.RTK_SUCCESS Then

                                    ' At least one attachement...
                                    Dim strAttFileName As String : strAttFileName = tkStringFromPtr(ptrFilename)

                                    strTempName = "Get att binary data..."
                                    ' numChars receives the byte count. The buffer is then sized 0
                                    ' To numChars - 1, so 1024 bytes give indices 0 to 1023, and
                                    ' Marshal.Copy copies exactly that many bytes into managed
                                    ' memory.
                                    rtkAttGetData(ptrAtt, ptrData, numChars)

                                    ' Copy Unmanaged Data (Array of rgf_byte) To Managed Array of Byte
                                    ' Allocate Array of Byte
                                    Dim dataBuffer() As Byte : ReDim dataBuffer(0 To numChars - 1)

                                    ' Retrieve Data
                                    Marshal.Copy(ptrData, dataBuffer, 0, numChars)


                                    strTempName = "Add data to list..."
                                    DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Retrieved [" & strAttFileName & "] with " & Str(numChars) & " bytes")

                                    ' Process
                                    Dim newAtt As rgfAttachment
                                    newAtt.filename = strAttFileName
                                    newAtt.data = dataBuffer

                                    attachments.Add(newAtt)

                                End If
                            Else
                                ' No more attachments
                                Done = True
                            End If
                        Loop Until Done = True

                        ' Extract embedded attachments included in the HTML Body. Check HTML body for included binaries for inline images
                        ' Get Attachments

                        If bodyHtml <> "" Then
                            ' Matches an img tag whose src is a data URI. For <img alt="a"
                            ' src="data:image/png;base64,AAAA">, type captures "png" and data
                            ' captures "AAAA". Convert.FromBase64String throws on a malformed
                            ' payload, which sends control to ErrHandler.
                            Dim pattern As String = "<img[^>]*src=""data:image/(?<type>[^;]+);base64,(?<data>[^""]*)"""
                            Dim Matches As MatchCollection = System.Text.RegularExpressions.Regex.Matches(bodyHtml, pattern, RegexOptions.IgnoreCase)

                            Dim i As Integer
                            For i = 0 To Matches.Count - 1
                                Dim m As Match : m = Matches.Item(i)

                                Dim imageType As String = m.Groups("type").Value
                                Dim imageDataB64 As String = m.Groups("data").Value

                                ' Convert B64 -> byte Array
                                Dim imageDataBuffer() As Byte = Convert.FromBase64String(imageDataB64)
                                Dim strFileName As String
                                ' A fresh GUID makes each generated name unique across images and
                                ' calls.
                                strFileName = "image_" & Guid.NewGuid().ToString

                                ' Add raw data to list

                                DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Convert inline image of" & Str(imageDataBuffer.Length) & " bytes to attachment " & strFileName)

                                ' Process
                                Dim newAtt As rgfAttachment
                                ' After the attachment is added, the whole matched text, from
                                ' "<img" to the closing quote of src, becomes <img src="cid:name".
                                ' Attributes written before src are dropped. Identical tags are
                                ' all rewritten at once, to the name of the first of them.
                                newAtt.filename = strFileName
                                newAtt.data = imageDataBuffer
                                attachments.Add(newAtt)

                                ' Replace References to matches to CID link
                                bodyHtml = bodyHtml.Replace(m.Value, String.Format("<img src=""cid:{0}""", strFileName))

                            Next

                        End If

                        ' Reached only when every earlier branch succeeded; any failure leaves
                        ' success False.
                        success = True

                    End If
                End If
            End If
        End If

        ' ----------------- Cleanup and exit ----------------

ExitHere:
        ' ExitHere is reached both by falling through and by Resume ExitHere from the handler.
        ' CleanupObject releases the extracted file and the SafeMailItem.
        strTempName = "Cleanup 1"
        CleanupObject(MailObjectFile, safeMail, Nothing)
        strTempName = "Cleanup 2"
        If msg.msgPtr <> IntPtr.Zero Then
            rtkFreeMsg(msg)
        End If
        strTempName = "dec logout"
        ' Runs on every path, including those where extraction or login failed before the context
        ' was used.
        rtkLogout(ctx)
        strTempName = "Cleanup 4"
        ' Allocated only once the prepare step ran, so the check skips Free when extraction or
        ' login stopped earlier.
        If handle.IsAllocated() Then
            handle.Free()
        End If

        strTempName = "decryptRGF done"

        DoLog(RgfLogLevel.RGF_LOGLEVEL_INFO, "Decrypt done")
        Exit Sub
ErrHandler:
        ' The dialog shows the error text, the method name, the error number and the last step
        ' label, and its result decides between Resume and Resume ExitHere.
        Dim ErrorChoice As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & strTempName, MessageBoxButtons.RetryCancel)
        If ErrorChoice = DialogResult.Retry Then Resume
        Resume ExitHere
    End Sub
End Class

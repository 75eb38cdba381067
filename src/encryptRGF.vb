Imports System.Runtime.InteropServices

''' <summary>
''' The counterpart of decryptRGF: the caller fills recipients, sender, subject, body and
''' attachments, encrypt() builds the .rgf container, and the results are read from
''' rgfFilename, rgfByteArray and rgfHtmlBody afterwards.
''' </summary>
<ComVisible(False)>
Public Class encryptRGF

    Property recipients As String = ""
    Property sender As String = ""
    Property subject As String = ""
    Property bodyHtml As String = ""
    Property bodyText As String = ""
    Property attachments As Redemption.RDOAttachments

    ''' <summary>
    ''' These three are filled only when encrypt returns True. After a failure they keep whatever
    ''' values they had before.
    ''' </summary>
    Property rgfFilename As String = ""
    Property rgfByteArray As Byte()
    Property rgfHtmlBody As String = ""

    ''' <summary>
    ''' Logs in, encrypts and keeps the container. On a toolkit error its text is shown and False
    ''' returned.
    ''' </summary>
    Public Function encrypt() As Boolean
        On Error GoTo ErrHandler

        Dim lastPos As String = "Login"
        Dim retCode As Integer
        Dim msg As New rtkMsg
        Dim rgfAtt As New rtkAtt
        ' Every jump to ExitHere before the end of the read step therefore reports failure.
        encrypt = False

        DoLog(LogLevels.INFO, "Start encryption of [" & subject & "] for [" & recipients & "]")
        showProgress(True)
        ' createSelnemexContext logs in and shows the toolkit's error itself. Going through
        ' ExitHere still logs out and hides the progress window.
        If Not createSelnemexContext(True, True) Then GoTo ExitHere

        lastPos = "Build message"
        ' The reminder days are read as GetPressed reads them, so the admin policy wins.
        Dim days As Integer = CInt(Val(GetSetting(APPNAME, "Settings", "ReminderDays", "3")))
        If Val(readRegistrySetting("DenyReminderSelection", "")) = 1 Then
            days = CInt(Val(readRegistrySetting("SetReminderDays", "")))
            If Array.IndexOf(New Integer() {1, 2, 3, 5, 7, 10}, days) < 0 Then days = 5
        End If
        ' Val then CStr turns the stored setting into a number string: "1" stays "1", and a
        ' non-numeric value becomes "0".
        Dim senderInfo As String = CStr(Val(GetSetting(APPNAME, "Settings", "UseSenderInfo", "1")))

        ' Each set runs only while the previous ones succeeded, so retCode ends up holding the
        ' first failure.
        retCode = rtkNewMsg(ctx, msg, rtkMsgType.RTK_REGIMAIL)
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkMsgSet(msg, rtkMsgContent.RTK_SENDER, sender)
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkMsgSet(msg, rtkMsgContent.RTK_SENDER_INFO, senderInfo)
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkMsgSet(msg, rtkMsgContent.RTK_RECIPIENTS, recipients)
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkMsgSet(msg, rtkMsgContent.RTK_SUBJECT, subject)
        ' The HTML body is used whenever it is not empty; the plain text is used only as a
        ' fallback.
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkMsgSet(msg, rtkMsgContent.RTK_BODY, If(bodyHtml <> "", bodyHtml, bodyText))
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkMsgSet(msg, rtkMsgContent.RTK_DAYS, CStr(days))

        lastPos = "Add attachments"
        If attachments IsNot Nothing Then
            For i As Integer = 1 To attachments.Count
                ' The check comes first, so a failed message field or a failed attachment stops
                ' further attachments from being added.
                If retCode <> Return_Codes.RTK_SUCCESS Then Exit For
                Dim attachment As Redemption.RDOAttachment = attachments.Item(i)
                Dim data As Byte() = CType(attachment.AsArray, Byte())
                ' A missing array becomes an empty one, so the pinning and data.Length below still
                ' work. A zero-byte attachment is still added.
                If data Is Nothing Then data = New Byte() {}
                DoLog(LogLevels.DEBUG, "Add attachment [" & attachment.FileName & "] with" & Str(data.Length) & " bytes")
                ' Pinning keeps the array from being moved by the garbage collector while native
                ' code reads it. Both the pin and the UTF-8 name copy are released right after the
                ' call.
                Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
                Dim namePtr As IntPtr = tkStringToPtr(attachment.FileName)
                retCode = rtkAddAttachment(msg, namePtr, handle.AddrOfPinnedObject(), data.Length)
                Marshal.FreeHGlobal(namePtr)
                handle.Free()
                CleanupObject(attachment)
            Next
        End If

        lastPos = "Encrypt"
        ' The container is built only when every field and attachment was added without error.
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = rtkEncrypt(msg, rgfAtt)
        If retCode <> Return_Codes.RTK_SUCCESS Then
            DoLog(LogLevels.ERR, "Encryption failed (code" & Str(retCode) & ")")
            saySelnemexError(retCode, Nothing)
            GoTo ExitHere
        End If

        lastPos = "Read container"
        Dim namePointer As IntPtr
        Dim dataPointer As IntPtr
        Dim dataLength As Integer
        ' The name and data are copied into managed memory here, before ExitHere frees rgfAtt, so
        ' the results outlive the toolkit objects. A dataLength of 0 yields an empty array.
        rtkAttGetName(rgfAtt, namePointer)
        rgfFilename = tkStringFromPtr(namePointer)
        rtkAttGetData(rgfAtt, dataPointer, dataLength)
        Dim container(dataLength - 1) As Byte
        Marshal.Copy(dataPointer, container, 0, dataLength)
        rgfByteArray = container
        ' This is read from msg before ExitHere frees it.
        rgfHtmlBody = tkMsgGet(msg, rtkMsgContent.RTK_HTML_MSG_BODY)
        DoLog(LogLevels.INFO, "Created [" & rgfFilename & "] with" & Str(dataLength) & " bytes")
        encrypt = True

ExitHere:
        ' ExitHere is reached on success, on toolkit failure and through Resume ExitHere. Only the
        ' handles that were actually created are freed, and logout always follows.
        If rgfAtt.attPtr <> IntPtr.Zero Then rtkFreeAttachment(rgfAtt)
        If msg.msgPtr <> IntPtr.Zero Then rtkFreeMsg(msg)
        rtkLogout(ctx)
        showProgress(False)
        Exit Function

ErrHandler:
        Dim Response As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number & vbCr & "LastPos: " & lastPos, MessageBoxButtons.RetryCancel)
        ' Retry re-executes the failing line. Otherwise cleanup still runs through ExitHere, and
        ' the result stays False unless it was already set.
        If Response = DialogResult.Retry Then Resume
        Resume ExitHere
    End Function

End Class

' Declares the managed side of the cdecl interface to regifytk.dll: enums whose numbers must match
' the native library, one-pointer handle structures, a progress callback type and the P/Invoke
' entry points. Handles written by the New, Parse, Encrypt and Get calls are the inputs of later
' calls, and each handle type has its own rtkFree call. Most text crosses as IntPtr, so callers
' allocate and read strings with Marshal themselves.
Imports System.Runtime.InteropServices

''' <summary>
''' Library to generate encrypted .rgf container files and decrypt .rgf container files
''' within e-mail programs
''' </summary>
<ComVisible(False)>
Public Class SelnemexToolkit

    Public Const RTK_DEFAULT_SECRET_PLACE_HOLDER As String = "^^^SECRET^^^"
    Public Const RTK_DEFAULT_REMINDER_DAYS As Integer = 3
    Public Const RTK_DEFAULT_CONNECT_TIMEOUT_SECONDS As Integer = 8
    Public Const DLL_NAME As String = "regifytk.dll"


    ''' <summary>
    ''' To register it, pass Marshal.GetFunctionPointerForDelegate to rtkProgressCallback and keep
    ''' the delegate referenced while the context can call it, or the garbage collector may collect
    ''' it under native code.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Sub tkProgressCallback(eventType As rtkEventType, userData As IntPtr)

    ''' <summary>
    ''' Defines the type of progress events
    ''' </summary>
    <ComVisible(False)>
    Public Enum rtkEventType As Integer
        ''' <summary>
        ''' Only the first member has a value and each later one counts up by one, so
        ''' RTKE_CONNECTING is 124 and RTKE_RGF_DECRYPTED is 139. Inserting or reordering members
        ''' shifts every following value away from what the native library uses.
        ''' </summary>
        RTKE_OPEN = 123
        RTKE_CONNECTING
        RTKE_CALC_PARAMS
        RTKE_LOGIN
        RTKE_LOGIN_SUCCESS
        RTKE_START_AUTH
        RTKE_CHECK_ENFORCED_ATTS
        RTKE_CREATE_RGF
        RTKE_OPEN_RGF
        RTKE_RGF_CREATED
        RTKE_PREPARE_TRANSACTION
        RTKE_RGF_PARSED
        RTKE_START_TRANSACTION
        RTKE_REQUEST_KEY
        RTKE_TRANSACTION_FAILED
        RTKE_TRANSACTION_DONE
        RTKE_RGF_DECRYPTED
        RTKE_CLOSE = Int32.MaxValue
    End Enum

    ''' <summary>
    ''' The selnemex toolkit loads configuration options like provider or proxy from the system and
    ''' via callback from the host application. These are then read via rtkGet() and set via rtkSet().
    ''' </summary>
    <ComVisible(False)>
    Public Enum rtkCtxOpt As Integer
        ' network related options: 
        RTK_PROXY = 42
        ''' <summary>
        ''' The section comments do not break the count from RTK_PROXY = 42: RTK_PROVIDER_URL is 46,
        ''' RTK_CONNECT_TIMEOUT 51, RTK_SECRET_PLACE_HOLDER 69 and RTK_LOGIN_URL 70.
        ''' </summary>
        RTK_PAC_URL
        RTK_PROXY_USER
        RTK_PROXY_PASS
        ' user related options:
        RTK_PROVIDER_URL
        RTK_USERNAME
        RTK_PASSWORD
        RTK_UNLOCK_CODE
        ' application related options
        RTK_IDENTITY_FILE
        RTK_CONNECT_TIMEOUT
        RTK_DEFAULT_DAYS
        RTK_APPNAME
        RTK_APPVERSION
        RTK_APPOS
        RTK_CERT_PATH
        ' curently unused options
        RTK_HTML_MSG_TEMP
        RTK_TEXT_MSG_TEMP
        RTK_CONFIGURATION
        RTK_USER_DATA
        RTK_METRICS
        RTK_RGF_LIST
        ' rgf options
        RTK_USE_ADS
        RTK_AD_IMAGE_NAME
        RTK_AD_IMAGE
        RTK_AD_LINKS
        RTK_DEVICE_NAME
        RTK_DEVICE_UUID
        RTK_SECRET_PLACE_HOLDER
        ' permanently private
        RTK_LOGIN_URL
        RTK_NO_CTX_OP = Int32.MaxValue
    End Enum

    ''' <summary>
    ''' Structure holding the selnemex context
    ''' </summary>
    <ComVisible(False)>
    Public Structure rtkCtx
        ''' <summary>
        ''' A one-field structure marshals as the pointer itself, so by value it sends the handle
        ''' and ByRef lets the library fill it in. Separate structure types stop a message handle
        ''' being passed where a context is expected.
        ''' </summary>
        Public ctxPtr As IntPtr
    End Structure

    ''' <summary>
    ''' Defines the type of selnemex messages
    ''' Supported rgf operations
    ''' </summary>
    <ComVisible(False)>
    Public Enum rtkMsgType As Integer
        RTK_REGIMAIL = 3
        RTK_REGIPAY
        RTK_REGIBILL
        RTK_REGIBOX
        RTK_REGIBOX_OWNER
    End Enum

    ''' <summary>
    ''' Structure holding selnemex message
    ''' </summary>
    <ComVisible(False)>
    Public Structure rtkMsg
        ''' <summary>
        ''' Message handle written by rtkNewMsg, rtkParse or rtkParseUploaded and released with
        ''' rtkFreeMsg.
        ''' </summary>
        Public msgPtr As IntPtr
    End Structure


    ''' <summary>
    ''' Supported rgf message content fields
    ''' </summary>
    <ComVisible(False)>
    Public Enum rtkMsgContent As Integer
        ''' <summary>
        ''' Counted from 23, so RTK_SUBJECT is 28, RTK_ATTACHMENT_COUNT 33 and RTK_TEXT_MSG_BODY 42;
        ''' these values pick the field in rtkMsgSet and rtkMsgGet.
        ''' </summary>
        RTK_SENDER = 23
        RTK_SENDER_NAME
        RTK_SENDER_INFO
        RTK_RECIPIENT
        RTK_RECIPIENTS
        RTK_SUBJECT
        RTK_BODY
        RTK_BODY_EXT
        RTK_DATE
        RTK_DAYS
        RTK_ATTACHMENT_COUNT
        RTK_TYPE
        RTK_AUTH_LEVEL
        RTK_AUTH_NAME
        RTK_AUTH_ORG
        RTK_AUTH_TYPE
        RTK_AUTH_ISSUER
        RTK_AUTH_DATE
        RTK_HTML_MSG_BODY
        RTK_TEXT_MSG_BODY
        RTK_NO_MSG_OP = Int32.MaxValue
    End Enum

    ''' <summary>
    ''' Structure holding selnemex attachments
    ''' </summary>
    <ComVisible(False)>
    Public Structure rtkAtt
        ''' <summary>
        ''' Attachment handle written by rtkEncrypt or rtkGetAttachment and released with
        ''' rtkFreeAttachment.
        ''' </summary>
        Public attPtr As IntPtr
    End Structure

#Region "Library level functions"

    ''' <summary>
    ''' Gets version string
    ''' </summary>
    ''' <returns>e.g. 5.2Win32/2014-04-07 23:05:38</returns>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkVersion() As IntPtr
    End Function

    ''' <summary>
    ''' Gets last error for the library. The text stays owned by the library, so it comes back as
    ''' IntPtr and the caller copies it.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkLastError() As IntPtr
    End Function


#End Region

#Region "Selnemex context/configuration"


    ''' <summary>
    ''' tkCtx is ByRef so the library can write the new handle into it. The four other arguments are
    ''' raw pointers, so the caller allocates and frees any strings it passes.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkNewContext(ByRef tkCtx As rtkCtx, storage As IntPtr,
        providerUrl As IntPtr, username As IntPtr, password As IntPtr) As Integer
    End Function


    ''' <summary>
    ''' value is a raw pointer for every option, and the caller builds whatever it points to.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkSet(tkCtx As rtkCtx, opt As rtkCtxOpt, value As IntPtr) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkGet(tkCtx As rtkCtx, opt As rtkCtxOpt, ByRef value As IntPtr) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkReset(tkCtx As rtkCtx, resetAll As Boolean) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkGetNum(tkCtx As rtkCtx, opt As rtkCtxOpt, ByRef number As Integer, ByRef data As IntPtr) As Integer
    End Function


    ''' <summary>
    ''' The structure goes by value, so the caller's copy still holds the old pointer afterwards and
    ''' must not be used again.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkFreeContext(tkCtx As rtkCtx) As Integer
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkProgressCallback(tkCtx As rtkCtx, callback As IntPtr,
                                               userCtx As IntPtr) As Integer
    End Function

#End Region

#Region "Selnemex normal operations"


    ''' <summary>
    ''' Takes only the context handle, so any login data has to be on that context first.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkLogin(tkCtx As rtkCtx) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkLogout(tkCtx As rtkCtx) As Integer
    End Function

#End Region

#Region "Selnemex message creation"


    ''' <summary>
    ''' rgfMsg is ByRef so the library can write the new message handle; msgType is one of the
    ''' values 3 to 7.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkNewMsg(tkCtx As rtkCtx, ByRef rgfMsg As rtkMsg, msgType As rtkMsgType) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkFreeMsg(rgfMsg As rtkMsg) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkMsgSet(rgfMsg As rtkMsg, piece As rtkMsgContent, value As IntPtr) As Integer
    End Function


    ''' <summary>
    ''' data points to length bytes. length is a 32-bit Integer here, unlike the 64-bit lengths of
    ''' the file store.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkAddAttachment(rgfMsg As rtkMsg, filename As IntPtr, data As IntPtr, length As Integer) As Integer
    End Function

    ''' <summary>
    ''' Writes an attachment handle into rgfAttachment, which is later released with
    ''' rtkFreeAttachment.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkEncrypt(decryptedMsgIn As rtkMsg, ByRef rgfAttachment As rtkAtt) As Integer
    End Function

#End Region

#Region "Selnemex message reception/parsing"

    ''' <summary>
    ''' rgfData must point to rgfLen readable bytes, and on return encryptedMsgOut holds a message
    ''' handle.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkParse(tkCtx As rtkCtx, rgfData As IntPtr, rgfLen As Integer, ByRef encryptedMsgOut As rtkMsg) As Integer
    End Function


    ''' <summary>
    ''' Unlike the other message calls, rgfId is a managed String marshalled by the runtime.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkParseUploaded(tkCtx As rtkCtx, rgfId As String, ByRef encryptedMsgOut As rtkMsg) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkDecrypt(rgfMsg As rtkMsg) As Integer
    End Function


    ''' <summary>
    ''' By default the Boolean result is marshalled as a 4-byte Win32 BOOL.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkIsPermanentError(rfec As Integer) As Boolean
    End Function

#End Region

#Region "Selnemex attachment decryption and recovery"


    ''' <summary>
    ''' outStr receives a pointer that the caller reads with Marshal.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkMsgGet(rgfMsg As rtkMsg, piece As rtkMsgContent, ByRef outStr As IntPtr) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkGetAttachment(rgfMsg As rtkMsg, ByRef attachment As rtkAtt) As Integer
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkAttGetName(attachment As rtkAtt, ByRef filename As IntPtr) As Integer
    End Function


    ''' <summary>
    ''' The library writes both data and dataLen; copy dataLen bytes into a managed array with
    ''' Marshal.Copy.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkAttGetData(attachment As rtkAtt, ByRef data As IntPtr, ByRef dataLen As Integer) As Integer
    End Function


    ''' <summary>
    ''' The structure copy keeps the old pointer after this call.
    ''' </summary>
    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function rtkFreeAttachment(attachment As rtkAtt) As Integer
    End Function

#End Region

End Class

Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The add-in's access to the selnemex toolkit: one shared context, created from the account
''' configuration kept in the add-in folder, and the conversions between .NET strings and the
''' toolkit's UTF-8 strings.
''' </summary>
<ComVisible(False)>
Public Module SelnemexTkHelper

    Public Enum Return_Codes As Integer
        RTK_SUCCESS = 0
        RTK_UNDEFINED_ERROR = 999
    End Enum

    ''' <summary>
    ''' The shared toolkit context. createSelnemexContext replaces it on every call.
    ''' </summary>
    Public ctx As New rtkCtx

    ''' <summary>
    ''' The file store of the add-in folder, opened once and kept for the process.
    ''' </summary>
    Private storage As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Kept referenced while registered, so native code never calls a collected delegate.
    ''' </summary>
    Private progressHandler As tkProgressCallback = AddressOf OnProgress

    Private errorMapsLoaded As New List(Of String)

    ''' <summary>
    ''' The add-in folder that modMigration writes: one file per setting.
    ''' </summary>
    Public Function GetAddinFolder() As String
        Return Environ("APPDATA") & "\selnemex\outlook_addin.ini\"
    End Function

    Public Function GetStorage() As IntPtr
        Dim code As Integer
        If storage = IntPtr.Zero Then storage = SelnemexKvStore.ruNewFileStore(GetAddinFolder(), code)
        Return storage
    End Function

    ''' <summary>
    ''' Creates the toolkit context from the stored configuration and logs in when asked. On
    ''' failure the toolkit's error is shown when asked, and False is returned.
    ''' </summary>
    Public Function createSelnemexContext(ByVal login As Boolean, ByVal showErrors As Boolean) As Boolean
        On Error GoTo ErrHandler
        Dim retCode As Integer

        If ctx.ctxPtr <> IntPtr.Zero Then
            rtkFreeContext(ctx)
            ctx.ctxPtr = IntPtr.Zero
        End If

        DoLog(LogLevels.DEBUG, "Create toolkit context (login: " & login & ")")
        retCode = rtkNewContext(ctx, GetStorage(), IntPtr.Zero, IntPtr.Zero, IntPtr.Zero)
        If retCode = Return_Codes.RTK_SUCCESS Then
            rtkProgressCallback(ctx, Marshal.GetFunctionPointerForDelegate(progressHandler), IntPtr.Zero)
            If login Then retCode = rtkLogin(ctx)
        End If

        If retCode <> Return_Codes.RTK_SUCCESS Then
            DoLog(LogLevels.ERR, "Toolkit context failed (code" & Str(retCode) & ")")
            If showErrors Then saySelnemexError(retCode, Nothing)
            Return False
        End If
        Return True

ErrHandler:
        Dim Response As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If Response = DialogResult.Retry Then Resume
        Return False
    End Function

    Public Function tkContextGet(ByVal tkCtx As rtkCtx, ByVal opt As rtkCtxOpt, ByVal someDefault As String) As String
        Dim value As IntPtr
        If rtkGet(tkCtx, opt, value) <> Return_Codes.RTK_SUCCESS Then Return someDefault
        Dim result As String = tkStringFromPtr(value)
        If result = "" Then Return someDefault
        Return result
    End Function

    Public Function tkContextSet(ByVal tkCtx As rtkCtx, ByVal opt As rtkCtxOpt, ByVal value As String) As Integer
        Dim ptr As IntPtr = tkStringToPtr(value)
        tkContextSet = rtkSet(tkCtx, opt, ptr)
        Marshal.FreeHGlobal(ptr)
    End Function

    Public Function tkMsgGet(ByVal msg As rtkMsg, ByVal piece As rtkMsgContent) As String
        Dim value As IntPtr
        If rtkMsgGet(msg, piece, value) <> Return_Codes.RTK_SUCCESS Then Return ""
        Return tkStringFromPtr(value)
    End Function

    Public Function tkMsgSet(ByVal msg As rtkMsg, ByVal piece As rtkMsgContent, ByVal value As String) As Integer
        Dim ptr As IntPtr = tkStringToPtr(value)
        tkMsgSet = rtkMsgSet(msg, piece, ptr)
        Marshal.FreeHGlobal(ptr)
    End Function

    ''' <summary>
    ''' Reads a NUL-terminated UTF-8 string; a zero pointer gives "".
    ''' </summary>
    Public Function tkStringFromPtr(ByVal ptr As IntPtr) As String
        If ptr = IntPtr.Zero Then Return ""
        Dim length As Integer = 0
        Do While Marshal.ReadByte(ptr, length) <> 0
            length += 1
        Loop
        Dim bytes(length - 1) As Byte
        Marshal.Copy(ptr, bytes, 0, length)
        Return Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>
    ''' A NUL-terminated UTF-8 copy in unmanaged memory, freed by the caller with FreeHGlobal.
    ''' </summary>
    Public Function tkStringToPtr(ByVal value As String) As IntPtr
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(If(value, "") & vbNullChar)
        Dim ptr As IntPtr = Marshal.AllocHGlobal(bytes.Length)
        Marshal.Copy(bytes, 0, ptr, bytes.Length)
        Return ptr
    End Function

    ''' <summary>
    ''' Shows the toolkit's text and description for code in the user's language, with every
    ''' token of valueMap (such as &lt;emails&gt;) replaced. Codes without a text show 999.
    ''' </summary>
    Public Sub saySelnemexError(ByVal code As Integer, ByVal valueMap As Dictionary(Of String, String))
        Dim language As String = GetOSLanguage()
        Dim messages As Dictionary(Of Integer, String)
        Dim descriptions As Dictionary(Of Integer, String)

        SyncLock errorMapsLoaded
            Select Case language
                Case "DE"
                    If Not errorMapsLoaded.Contains(language) Then ErrorMessages_de.init()
                    messages = ErrorMessages_de.ErrorMessageMap
                    descriptions = ErrorMessages_de.ErrorDescMap
                Case "FR"
                    If Not errorMapsLoaded.Contains(language) Then ErrorMessages_fr.init()
                    messages = ErrorMessages_fr.ErrorMessageMap
                    descriptions = ErrorMessages_fr.ErrorDescMap
                Case "CN"
                    If Not errorMapsLoaded.Contains(language) Then ErrorMessages_cn.init()
                    messages = ErrorMessages_cn.ErrorMessageMap
                    descriptions = ErrorMessages_cn.ErrorDescMap
                Case Else
                    If Not errorMapsLoaded.Contains(language) Then ErrorMessages_en.init()
                    messages = ErrorMessages_en.ErrorMessageMap
                    descriptions = ErrorMessages_en.ErrorDescMap
            End Select
            If Not errorMapsLoaded.Contains(language) Then errorMapsLoaded.Add(language)
        End SyncLock

        If Not messages.ContainsKey(code) Then code = Return_Codes.RTK_UNDEFINED_ERROR
        Dim text As String = messages(code)
        If descriptions.ContainsKey(code) Then text = text & "\n\n" & descriptions(code)
        text = Replace(text, "\n", vbCrLf)
        If valueMap IsNot Nothing Then
            For Each token As KeyValuePair(Of String, String) In valueMap
                text = Replace(text, token.Key, token.Value)
            Next
        End If
        DoLog(LogLevels.ERR, "Toolkit error" & Str(code) & ": " & tkStringFromPtr(rtkLastError()))
        SayError(text)
    End Sub

    Private Sub OnProgress(ByVal eventType As rtkEventType, ByVal userData As IntPtr)
        DoLog(LogLevels.DEBUG, "Toolkit progress: " & eventType.ToString())
        progressForm.ShowStep(eventType.ToString())
    End Sub

End Module

''' <summary>
''' One attachment of a decrypted container, as decryptRGF hands it on.
''' </summary>
<ComVisible(False)>
Public Structure rgfAttachment
    Public filename As String
    Public data As Byte()
End Structure

''' <summary>
''' MAPI property tags shared by several parts of the add-in.
''' </summary>
<ComVisible(False)>
Public Class MAPITags
    Public Const PR_MESSAGE_FLAGS As Integer = &HE070003
End Class

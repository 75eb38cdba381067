Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization

''' <summary>
''' What getConfig found: whether a configuration could be loaded, whether it comes from an
''' identity file, and the name and address of the configured account.
''' </summary>
<ComVisible(False)>
Public Class selnemexAccountConfig
    Public Success As Boolean = False
    Public UsingIdentityFile As Boolean = False
    Public Mailaddress As String = ""
    Public UserRealname As String = ""
End Class

''' <summary>
''' The account configuration of the add-in folder, read and written through the toolkit and
''' its file store.
''' </summary>
<ComVisible(False)>
Public Class accountConfig

    ''' <summary>
    ''' Store key under which the toolkit keeps an installed identity file.
    ''' </summary>
    Private Const IDENTITY_KEY As String = "identity"

    ''' <summary>
    ''' Loads the configuration into the toolkit context, logging in when asked. Name and address
    ''' are the user data the toolkit keeps from its last login.
    ''' </summary>
    Public Function getConfig(ByVal login As Boolean, ByVal showErrors As Boolean) As selnemexAccountConfig
        Dim result As New selnemexAccountConfig
        On Error GoTo ErrHandler

        result.UsingIdentityFile = storeHasKey(IDENTITY_KEY)
        If Not createSelnemexContext(login, showErrors) Then Return result

        result.Success = tkContextGet(ctx, rtkCtxOpt.RTK_USERNAME, "") <> ""
        Dim userData As String = tkContextGet(ctx, rtkCtxOpt.RTK_USER_DATA, "")
        If userData <> "" Then
            Dim jss As New JavaScriptSerializer
            Dim data As Dictionary(Of String, Object) = jss.Deserialize(Of Dictionary(Of String, Object))(userData)
            If data.ContainsKey("email") Then result.Mailaddress = CStr(data("email"))
            If data.ContainsKey("name") Then result.UserRealname = CStr(data("name"))
        End If
        Return result

ErrHandler:
        Dim Response As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If Response = DialogResult.Retry Then Resume
        Return result
    End Function

    ''' <summary>
    ''' Asks for an identity file, hands it to the toolkit, which keeps it in the add-in folder,
    ''' and checks it by logging in. A file that fails is removed again and the toolkit's error
    ''' shown.
    ''' </summary>
    Public Sub InstallIdentity()
        On Error GoTo ErrHandler
        Dim retCode As Integer

        Dim fileDialog As New OpenFileDialog
        fileDialog.Title = LG(19)
        fileDialog.CheckFileExists = False
        If fileDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
        DoLog(LogLevels.INFO, "Install identity file [" & fileDialog.FileName & "]")

        If Not createSelnemexContext(False, True) Then Exit Sub
        retCode = tkContextSet(ctx, rtkCtxOpt.RTK_IDENTITY_FILE, fileDialog.FileName)
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = rtkLogin(ctx)
        If retCode <> Return_Codes.RTK_SUCCESS Then
            DoLog(LogLevels.ERR, "Identity file refused (code" & Str(retCode) & ")")
            RemoveIdentity()
            saySelnemexError(retCode, Nothing)
            Exit Sub
        End If
        rtkLogout(ctx)
        InvalidateInfoMenu()
        Exit Sub

ErrHandler:
        Dim Response As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If Response = DialogResult.Retry Then Resume
    End Sub

    ''' <summary>
    ''' Removes the installed identity file and the user data the toolkit kept from it.
    ''' </summary>
    Public Sub RemoveIdentity()
        DoLog(LogLevels.INFO, "Remove identity file")
        SelnemexKvStore.ruFileStoreSet(GetStorage(), IDENTITY_KEY, Nothing, 0)
        SelnemexKvStore.ruFileStoreSet(GetStorage(), "userData", Nothing, 0)
        InvalidateInfoMenu()
    End Sub

    ''' <summary>
    ''' Removes every stored setting of the add-in folder, so the next use asks for a
    ''' configuration again.
    ''' </summary>
    Public Sub ClearConfig()
        Dim list As IntPtr
        DoLog(LogLevels.INFO, "Clear account configuration")
        If SelnemexKvStore.ruFileStoreList(GetStorage(), "", list) = Return_Codes.RTK_SUCCESS Then
            For Each key As String In Split(tkStringFromPtr(list), vbLf)
                If key <> "" Then SelnemexKvStore.ruFileStoreSet(GetStorage(), key, Nothing, 0)
            Next
            SelnemexUtil.ruClear(list)
        End If
        createSelnemexContext(False, False)
        InvalidateInfoMenu()
    End Sub

    Private Function storeHasKey(ByVal key As String) As Boolean
        Dim value As IntPtr
        Dim length As Long
        storeHasKey = SelnemexKvStore.ruFileStoreGet(GetStorage(), key, value, length) = Return_Codes.RTK_SUCCESS
        SelnemexUtil.ruClear(value)
    End Function

End Class

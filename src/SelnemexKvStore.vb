' Binds a file-backed key-value store in selnemex-util.dll. ruNewFileStore returns an opaque store
' handle, and the set, get and list imports take that handle as their first argument. The three
' cdecl delegate types have the same shapes as those imports, so a native function pointer with
' one of these signatures can be wrapped as a managed delegate.
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class SelnemexKvStore

    ''' <summary>
    ''' Same file as SelnemexUtil.DLL_NAME.
    ''' </summary>
    Public Const DLL_NAME As String = "selnemex-util.dll"

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function kvlist(kvs As IntPtr, key As String, ByRef list As IntPtr) As Integer
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function kvset(kvs As IntPtr, key As String, val As String, len As Long) As Integer
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function kvget(kvs As IntPtr, key As String, ByRef val As IntPtr, ByRef len As Long) As Integer

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruNewFileStore(folderPath As String, ByRef code As Integer) As IntPtr
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruFileStoreSet(kvs As IntPtr, key As String, val As String, len As Long) As Integer
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruFileStoreGet(kvs As IntPtr, key As String, ByRef val As IntPtr, ByRef len As Long) As Integer
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruFileStoreList(kvs As IntPtr, key As String, ByRef result As IntPtr) As Integer
    End Function

End Class

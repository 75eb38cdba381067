' Declares cdecl imports from selnemex-util.dll for the version, last error, host name,
' environment variables and language, plus ruClear. Every function here returns an IntPtr, so
' callers turn the results into strings with Marshal.
Imports System.Runtime.InteropServices

''' <summary>
''' Library with general base functions
''' </summary>
<ComVisible(False)>
Public Class SelnemexUtil

    ''' <summary>
    ''' SelnemexKvStore declares the same literal, so renaming the library means changing both
    ''' constants.
    ''' </summary>
    Public Const DLL_NAME As String = "selnemex-util.dll"

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruVersion() As IntPtr
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruLastError() As IntPtr
    End Function


    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruGetHostname() As IntPtr
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruGetenv(variable As String) As IntPtr
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruGetLanguage() As IntPtr
    End Function

    <DllImport(DLL_NAME, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ruClear(o As IntPtr) As IntPtr
    End Function

End Class

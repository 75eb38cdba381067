Imports System.Runtime.InteropServices

''' <summary>
''' Writes the add-in's log. A line is written only when its level is within the DebugLevel
''' setting, which SwitchDebug turns to 5 (everything) and back to 0 (nothing).
''' </summary>
<ComVisible(False)>
Public Module SelnemexLogging

    ''' <summary>
    ''' Levels on the scale of the numbers passed to DoLog: 1 error to 5 verbose.
    ''' </summary>
    Public Enum LogLevels As Integer
        ERR = 1
        WARN = 2
        INFO = 3
        DEBUG = 4
    End Enum

    Public Enum RgfLogLevel As Integer
        RGF_LOGLEVEL_ERROR = 1
        RGF_LOGLEVEL_INFO = 3
    End Enum

    Private ReadOnly logLock As New Object

    Public Sub DoLog(ByVal level As Integer, ByVal text As String)
        On Error Resume Next
        If level > Val(GetSetting(APPNAME, "Settings", "DebugLevel", "0")) Then Exit Sub
        SyncLock logLock
            IO.File.AppendAllText(GetLogfilePath(), Format(Now, "yyyy-MM-dd HH:mm:ss") & " [" & level & "] " & text & vbCrLf)
        End SyncLock
    End Sub

End Module

' Stand-in for Office's add-in and ribbon interfaces (Extensibility, Microsoft.Office.Core), not the real
' interop: what the add-in implements (IDTExtensibility2, IRibbonExtensibility) and what Office hands it
' (IRibbonUI, IRibbonControl, the COM add-in object whose Object property the add-in sets).

Namespace Extensibility

    Public Enum ext_ConnectMode
        ext_cm_AfterStartup = 0
        ext_cm_Startup = 1
        ext_cm_External = 2
        ext_cm_CommandLine = 3
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown = 0
        ext_dm_UserClosed = 1
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(Application As Object, ConnectMode As ext_ConnectMode, AddInInst As Object, ByRef custom As System.Array)
        Sub OnDisconnection(RemoveMode As ext_DisconnectMode, ByRef custom As System.Array)
        Sub OnAddInsUpdate(ByRef custom As System.Array)
        Sub OnStartupComplete(ByRef custom As System.Array)
        Sub OnBeginShutdown(ByRef custom As System.Array)
    End Interface
End Namespace

Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
        Sub Invalidate()
        Sub InvalidateControl(ControlID As String)
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ''' <summary>The window the ribbon belongs to: the Explorer, or the Inspector.</summary>
        ReadOnly Property Context As Object
        ReadOnly Property Tag As String
    End Interface

    ''' <summary>The add-in as Office lists it; the add-in sets Object to expose itself to other programs.</summary>
    Public Class COMAddIn
        Public Property Description As String = ""
        Public Property ProgId As String = ""
        Public Property Guid As String = ""
        Public Property Connect As Boolean = True
        Public Property [Object] As Object
    End Class
End Namespace

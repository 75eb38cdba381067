' Part of the Outlook stand-in host (not Office): the ribbon as Office runs it. It keeps the XML the add-in's
' GetCustomUI returned, hands out IRibbonUI and IRibbonControl objects, and calls the callbacks the XML names
' (onLoad, getLabel, getEnabled, getPressed, getVisible, getScreentip, getSupertip, getImage, onAction)
' by name on the add-in object, as Office does.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Linq
Imports System.Reflection
Imports System.Text
Imports System.Xml.Linq
Imports Microsoft.Office.Core

Namespace OutlookHost

    ''' <summary>The IRibbonUI handed to onLoad; it records what the add-in invalidates.</summary>
    Public Class RibbonUI
        Implements IRibbonUI
        Private ReadOnly Seen As New List(Of String)

        ''' <summary>Control ids passed to InvalidateControl ("*" for Invalidate), oldest first.</summary>
        Public ReadOnly Property Invalidated As List(Of String)
            Get
                SyncLock Seen
                    Return New List(Of String)(Seen)
                End SyncLock
            End Get
        End Property

        Public Sub Invalidate() Implements IRibbonUI.Invalidate
            SyncLock Seen
                Seen.Add("*")
            End SyncLock
        End Sub

        Public Sub InvalidateControl(ControlID As String) Implements IRibbonUI.InvalidateControl
            SyncLock Seen
                Seen.Add(ControlID)
            End SyncLock
        End Sub
    End Class

    Public Class RibbonControl
        Implements IRibbonControl
        Private ReadOnly IdValue As String, ContextValue As Object, TagValue As String

        Public Sub New(id As String, context As Object, Optional tag As String = "")
            IdValue = id
            ContextValue = context
            TagValue = tag
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
            Get
                Return IdValue
            End Get
        End Property

        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
            Get
                Return ContextValue
            End Get
        End Property

        Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
            Get
                Return TagValue
            End Get
        End Property
    End Class

    ''' <summary>One ribbon (explorer, read or compose): its XML, its IRibbonUI, and the callbacks on the add-in object.</summary>
    Public Class Ribbon
        Public ReadOnly Property Kind As String
        Public ReadOnly Property RibbonID As String
        Public ReadOnly Property Xml As XElement
        Public ReadOnly Property UI As New RibbonUI
        Public Property Loaded As Boolean
        Private ReadOnly AddIn As Object

        Public Sub New(kind As String, ribbonID As String, xmlText As String, addIn As Object)
            Me.Kind = kind
            Me.RibbonID = ribbonID
            Me.AddIn = addIn
            If Not String.IsNullOrEmpty(xmlText) Then Xml = XElement.Parse(xmlText)
        End Sub

        ''' <summary>Every element under customUI that has an id, in document order.</summary>
        Public Function Controls() As List(Of XElement)
            If Xml Is Nothing Then Return New List(Of XElement)
            Return Xml.Descendants().Where(Function(e) e.Attribute("id") IsNot Nothing).ToList()
        End Function

        Public Function Find(id As String) As XElement
            Return Controls().FirstOrDefault(Function(e) e.@id = id)
        End Function

        ''' <summary>Calls a callback by name (as Office does, case-insensitively); an exception in it is rethrown as it is.</summary>
        Public Function Invoke(name As String, ParamArray args() As Object) As Object
            Dim m = AddIn.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).
                FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso x.GetParameters().Length = args.Length)
            If m Is Nothing Then Throw New MissingMethodException("The add-in has no callback " & name & " with " & args.Length & " argument(s)")
            Try
                Return m.Invoke(If(m.IsStatic, Nothing, AddIn), args)
            Catch ex As TargetInvocationException
                Throw ex.InnerException
            End Try
        End Function

        ''' <summary>Calls the customUI onLoad callback with this ribbon's IRibbonUI.</summary>
        Public Function Load() As String
            Loaded = True
            If Xml Is Nothing OrElse Xml.@onLoad Is Nothing Then Return "no onLoad"
            Invoke(Xml.@onLoad, UI)
            Return Xml.@onLoad & " called"
        End Function

        ''' <summary>One line per control: label, enabled, pressed, visible, tooltip, supertip and image, each through the
        ''' callback the XML names (or the XML's own attribute).</summary>
        Public Function Describe(context As Object) As String
            Dim sb As New StringBuilder
            For Each e In Controls()
                Dim control As New RibbonControl(e.@id, context, If(e.@tag, ""))
                Dim parts As New List(Of String)
                parts.Add("label=" & Quote(Value(e, "label", control)))
                parts.Add("enabled=" & If(Value(e, "enabled", control), "True"))
                If e.Attribute("getPressed") IsNot Nothing OrElse e.Attribute("pressed") IsNot Nothing Then parts.Add("pressed=" & Value(e, "pressed", control))
                parts.Add("visible=" & If(Value(e, "visible", control), "True"))
                Dim tip = Value(e, "screentip", control)
                If tip IsNot Nothing Then parts.Add("tooltip=" & Quote(tip))
                Dim super = Value(e, "supertip", control)
                If super IsNot Nothing Then parts.Add("supertip=" & Quote(super))
                Dim image = Value(e, "image", control)
                If image IsNot Nothing Then parts.Add("image=" & image)
                sb.AppendLine("  " & e.Name.LocalName & " " & e.@id & ": " & String.Join(" ", parts))
            Next
            Return sb.ToString().TrimEnd()
        End Function

        ''' <summary>A property through its get... callback, else the static attribute, else Nothing; failures are shown.</summary>
        Private Function Value(e As XElement, name As String, control As RibbonControl) As String
            Dim getter = e.Attribute("get" & Char.ToUpperInvariant(name(0)) & name.Substring(1))
            Try
                If getter IsNot Nothing Then
                    Dim v = Invoke(getter.Value, control)
                    If name = "image" Then
                        Dim bmp = TryCast(v, Image)
                        Return If(bmp Is Nothing, If(v Is Nothing, "none", v.GetType().Name), bmp.Width & "x" & bmp.Height)
                    End If
                    Return If(v Is Nothing, "", v.ToString())
                End If
            Catch ex As Exception
                Return "<" & getter.Value & " failed: " & ex.Message & ">"
            End Try
            If name = "image" AndAlso e.Attribute("imageMso") IsNot Nothing Then Return "mso:" & e.@imageMso
            Dim a = e.Attribute(name)
            Return If(a Is Nothing, Nothing, a.Value)
        End Function

        Private Shared Function Quote(s As String) As String
            Return """" & If(s, "") & """"
        End Function

        ''' <summary>Clicks a control: onAction(control) for a button, onAction(control, pressed) for a toggleButton or
        ''' checkBox (pressed: the given state, else the opposite of getPressed).</summary>
        Public Function Click(id As String, context As Object, pressed As Boolean?) As String
            Dim e = Find(id)
            If e Is Nothing Then Return "no control " & id & " in the " & Kind & " ribbon"
            If e.@onAction Is Nothing Then Return id & " has no onAction"
            Dim control As New RibbonControl(id, context, If(e.@tag, ""))
            Dim toggle = e.Name.LocalName = "toggleButton" OrElse e.Name.LocalName = "checkBox"
            If toggle Then
                Dim state = If(pressed, Not String.Equals(Value(e, "pressed", control), "True", StringComparison.OrdinalIgnoreCase))
                Invoke(e.@onAction, control, state)
                Return e.@onAction & "(" & id & ", " & state & ") done"
            End If
            Invoke(e.@onAction, control)
            Return e.@onAction & "(" & id & ") done"
        End Function
    End Class
End Namespace

' Part of the Outlook stand-in host: it answers the add-in's dialogs as a user would.
' A timer thread polls Application.OpenForms every 100 ms. Each new visible modal form (MessageBox, file
' dialog, any ShowDialog form; never a Show form) gets the first queued answer of its kind, else a safe
' default, applied via BeginInvoke on the form's thread; one still open 2 s after its answer gets another.
Imports System
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Windows.Forms

Namespace OutlookHost
    Public Class DialogAnswerer
        Private Const NP As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Private Shared ReadOnly Gate As New Object(), Pending As New List(Of String)(), Seen As New List(Of String)()
        Private Shared ReadOnly Handled As New Dictionary(Of Form, Long())() ' form -> {order seen, ticks answered (0 = pending)}
        Private Shared Seq As Long, Busy As Integer, Poller As System.Threading.Timer

        ''' <summary>If set, gets a line per dialog and its answer (from a timer thread).</summary>
        Public Shared Property Log As Action(Of String)

        ''' <summary>Answer for the next dialog of its kind: a MessageBox button name (Yes, No, OK, Cancel, Retry,
        ''' Ignore, Abort), "file:path" for a file dialog, "form:name=value;...;ButtonText" for another modal form.</summary>
        Public Shared Sub Enqueue(answer As String)
            SyncLock Gate : Pending.Add(answer) : End SyncLock
        End Sub

        ''' <summary>A copy of every dialog seen: "caption|text", "file:title", "form:name" (or text).</summary>
        Public Shared ReadOnly Property Shown As List(Of String)
            Get
                SyncLock Gate : Return New List(Of String)(Seen) : End SyncLock
            End Get
        End Property

        Public Shared Sub Reset()
            SyncLock Gate : Pending.Clear() : Seen.Clear() : End SyncLock
        End Sub

        Public Shared Sub Start()
            Dim n = Application.OpenForms.Count ' touch WinForms on the UI thread first
            SyncLock Gate
                If Poller Is Nothing Then Poller = New System.Threading.Timer(AddressOf Poll, Nothing, 100, 100)
            End SyncLock
        End Sub

        Private Shared Sub Poll(state As Object)
            If System.Threading.Interlocked.Exchange(Busy, 1) = 1 Then Return
            Dim todo As New List(Of Form)()
            Try
                Dim forms As New List(Of Form)()
                Try
                    Dim all = Application.OpenForms
                    For i = 0 To all.Count - 1 : forms.Add(all(i)) : Next
                Catch : Return ' changed under us: next tick
                End Try
                forms = forms.FindAll(Function(f) f IsNot Nothing AndAlso Not f.IsDisposed AndAlso f.Modal AndAlso f.Visible AndAlso f.IsHandleCreated)
                SyncLock Gate
                    For Each f In New List(Of Form)(Handled.Keys)
                        If Not forms.Contains(f) Then Handled.Remove(f)
                    Next
                    For Each f In forms
                        If Not Handled.ContainsKey(f) Then Seq += 1 : Handled(f) = {Seq, 0} : todo.Add(f)
                    Next
                    Dim top = 0L
                    For Each f In forms : top = Math.Max(top, Handled(f)(0)) : Next
                    For Each f In forms ' answered, still open, and nothing newer above it (e.g. its OK failed validation)
                        Dim e = Handled(f)
                        If e(0) = top AndAlso e(1) <> 0 AndAlso Now.Ticks - e(1) > 20000000L Then e(1) = 0 : todo.Add(f)
                    Next
                End SyncLock
                For Each f In todo
                    Try
                        Answer(f)
                    Catch ex As Exception ' never leave a dialog up
                        Say("DialogAnswerer: " & ex.Message & "; cancelling")
                        f.BeginInvoke(New MethodInvoker(Sub() f.DialogResult = DialogResult.Cancel))
                    End Try
                Next
            Catch ex As Exception
                Say("DialogAnswerer: " & ex.Message)
            Finally
                Busy = 0
            End Try
        End Sub

        Private Shared Sub Answer(f As Form)
            Dim t = f.GetType(), kind = "form:", what As String, ans As String = Nothing, act As Action
            Dim fd = TryCast(t.GetField("owner", NP)?.GetValue(f), FileDialog), mb = t.FullName.EndsWith("MessageBoxForm")
            If mb Then
                kind = "" : what = f.Text & "|" & CStr(t.GetField("msgbox_text", NP).GetValue(f))
            ElseIf fd IsNot Nothing Then
                kind = "file:" : what = kind & If(String.IsNullOrEmpty(fd.Title), f.Text, fd.Title)
            Else
                what = kind & If(String.IsNullOrEmpty(f.Name), f.Text, f.Name)
            End If
            Dim e As Long()
            SyncLock Gate
                e = Handled(f) : Seen.Add(what)
                Dim i = Pending.FindIndex(Function(q) If(kind = "", Not q.StartsWith("file:") AndAlso Not q.StartsWith("form:"), q.StartsWith(kind)))
                If i >= 0 Then ans = Pending(i).Substring(kind.Length) : Pending.RemoveAt(i)
            End SyncLock
            If mb Then
                Dim r As DialogResult
                If ans Is Nothing OrElse Not [Enum].TryParse(ans.Trim(), True, r) Then
                    Select Case CType(t.GetField("msgbox_buttons", NP).GetValue(f), MessageBoxButtons)
                        Case MessageBoxButtons.OK : r = DialogResult.OK
                        Case MessageBoxButtons.YesNo : r = DialogResult.No
                        Case MessageBoxButtons.AbortRetryIgnore : r = DialogResult.Abort
                        Case Else : r = DialogResult.Cancel
                    End Select
                End If
                ans = r.ToString() : act = Sub() f.DialogResult = r
            ElseIf fd IsNot Nothing Then
                Dim path = ans
                ans = If(path Is Nothing, "Cancel", "OK " & path)
                act = Sub() PickFile(f, fd, path)
            Else
                If ans Is Nothing Then ans = "Cancel"
                act = Sub() FillForm(f, ans, what)
            End If
            Say("Dialog " & what & " -> " & ans)
            f.BeginInvoke(New MethodInvoker(Sub() Apply(f, act, e)))
        End Sub

        Private Shared Sub PickFile(f As Form, fd As FileDialog, path As String) ' as Mono's own Open/Cancel buttons do
            Dim ft = GetType(FileDialog)
            If path Is Nothing Then ft.GetMethod("OnClickCancelButton", NP).Invoke(fd, {f, EventArgs.Empty}) : Return
            fd.FileName = path
            Dim ce As New System.ComponentModel.CancelEventArgs()
            ft.GetMethod("OnFileOk", NP).Invoke(fd, {ce})
            If ce.Cancel Then Say("DialogAnswerer: FileOk cancelled " & path) : Return
            ft.GetMethod("CleanupOnClose", NP).Invoke(fd, Nothing) ' else closing counts as Cancel
            f.DialogResult = DialogResult.OK
        End Sub

        Private Shared Sub FillForm(f As Form, ans As String, what As String)
            Dim shownText = AllControls(f).OfType(Of TextBox)().Where(Function(c) c.Name <> "")
            Say("  " & what & " shows " & String.Join(", ", shownText.Select(Function(c) c.Name & "=" & If(c.UseSystemPasswordChar, "***", c.Text))))
            Dim parts = ans.Split(";"c), button = parts(parts.Length - 1).Trim()
            For Each p In parts
                Dim k = p.IndexOf("="c), v = p.Substring(k + 1)
                If k <= 0 Then Continue For
                Dim found = f.Controls.Find(p.Substring(0, k).Trim(), True)
                If found.Length = 0 Then Say("DialogAnswerer: no control " & p.Substring(0, k) & " on " & what)
                For Each c In found
                    If TypeOf c Is CheckBox AndAlso (v = "True" OrElse v = "False") Then CType(c, CheckBox).Checked = CBool(v) Else c.Text = v
                Next
            Next
            Dim b = FindButton(f, button)
            If b IsNot Nothing Then b.PerformClick() : Return
            If Not button.Equals("Cancel", StringComparison.OrdinalIgnoreCase) Then Say("DialogAnswerer: no button " & button & " on " & what)
            f.DialogResult = DialogResult.Cancel
        End Sub

        Private Shared Sub Apply(f As Form, act As Action, e As Long())
            Try
                If Not f.IsDisposed AndAlso f.Visible Then act()
            Catch ex As Exception
                Say("DialogAnswerer: " & ex.Message)
            End Try
            e(1) = Now.Ticks
        End Sub

        Private Shared Function FindButton(c As Control, text As String) As Button
            For Each ch As Control In c.Controls
                If TypeOf ch Is Button AndAlso (String.Equals(ch.Text.Replace("&", "").Trim(), text, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(ch.Name, text, StringComparison.OrdinalIgnoreCase)) Then Return ch
                Dim b = FindButton(ch, text)
                If b IsNot Nothing Then Return b
            Next
            Return Nothing
        End Function

        Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
            Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
        End Function

        Private Shared Sub Say(line As String)
            Try
                Log?.Invoke(line)
            Catch
            End Try
        End Sub
    End Class
End Namespace

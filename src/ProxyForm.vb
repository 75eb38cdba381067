Imports System.Runtime.InteropServices

''' <summary>
''' The proxy settings dialog SetProxy opens: proxy, PAC URL, proxy user and password of the
''' toolkit context. OK sets them on the context, which keeps them so that they last.
''' </summary>
<ComVisible(False)>
Public Class ProxyForm
    Inherits Form

    Private txtProxy As New TextBox
    Private txtPacUrl As New TextBox
    Private txtProxyUser As New TextBox
    Private txtProxyPass As New TextBox
    Private WithEvents btnOK As New Button
    Private btnCancel As New Button

    Public Sub New()
        Text = LG(50)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(360, 170)

        ' fields and captions are paired by index, and each row sits 30 px below the one before.
        ' For example, row 2 puts its caption at y=75 and its box at y=72.
        Dim fields() As TextBox = {txtProxy, txtPacUrl, txtProxyUser, txtProxyPass}
        Dim captions() As String = {"Proxy (host:port)", "PAC URL", "Proxy user", "Proxy password"}
        For i As Integer = 0 To 3
            Dim caption As New Label
            caption.Text = captions(i)
            caption.SetBounds(12, 15 + i * 30, 110, 20)
            fields(i).SetBounds(125, 12 + i * 30, 223, 20)
            Controls.Add(caption)
            Controls.Add(fields(i))
        Next
        ' The names let the boxes be found by name, for example with Controls.Find.
        txtProxy.Name = "txtProxy"
        txtPacUrl.Name = "txtPacUrl"
        txtProxyUser.Name = "txtProxyUser"
        txtProxyPass.Name = "txtProxyPass"
        txtProxyPass.UseSystemPasswordChar = True

        btnOK.Text = "OK"
        btnOK.SetBounds(190, 135, 76, 26)
        btnCancel.Text = "Cancel"
        ' Only Cancel carries a DialogResult. OK closes the dialog solely through btnOK_Click,
        ' after all four values have been set, so a failed set leaves the dialog open.
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.SetBounds(272, 135, 76, 26)
        Controls.Add(btnOK)
        Controls.Add(btnCancel)
        AcceptButton = btnOK
        CancelButton = btnCancel

        ' tkContextGet returns "" both when an option is not set and when it is empty, so the
        ' boxes then start blank.
        txtProxy.Text = tkContextGet(ctx, rtkCtxOpt.RTK_PROXY, "")
        txtPacUrl.Text = tkContextGet(ctx, rtkCtxOpt.RTK_PAC_URL, "")
        txtProxyUser.Text = tkContextGet(ctx, rtkCtxOpt.RTK_PROXY_USER, "")
        txtProxyPass.Text = tkContextGet(ctx, rtkCtxOpt.RTK_PROXY_PASS, "")
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        On Error GoTo ErrHandler
        ' The proxy and PAC URL are trimmed, while the user and password are stored exactly as
        ' typed. The chain stops at the first failing set, and options set before it stay changed
        ' on ctx.
        Dim retCode As Integer = tkContextSet(ctx, rtkCtxOpt.RTK_PROXY, Trim(txtProxy.Text))
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkContextSet(ctx, rtkCtxOpt.RTK_PAC_URL, Trim(txtPacUrl.Text))
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkContextSet(ctx, rtkCtxOpt.RTK_PROXY_USER, txtProxyUser.Text)
        If retCode = Return_Codes.RTK_SUCCESS Then retCode = tkContextSet(ctx, rtkCtxOpt.RTK_PROXY_PASS, txtProxyPass.Text)
        If retCode <> Return_Codes.RTK_SUCCESS Then
            saySelnemexError(retCode, Nothing)
            Exit Sub
        End If
        ' The log line carries only the proxy and PAC URL, never the user or password.
        DoLog(LogLevels.INFO, "Proxy settings changed to [" & txtProxy.Text & "] PAC [" & txtPacUrl.Text & "]")
        DialogResult = DialogResult.OK
        Exit Sub
ErrHandler:
        ' Retry re-executes the failing line. Cancel leaves the dialog open without a
        ' DialogResult.
        Dim Response As DialogResult = SayError(Err.Description & vbCr & vbCr & "Error occured in " & System.Reflection.MethodBase.GetCurrentMethod().Name & vbCr & vbCr & "Error-Number: " & Err.Number, MessageBoxButtons.RetryCancel)
        If Response = DialogResult.Retry Then Resume
    End Sub

End Class

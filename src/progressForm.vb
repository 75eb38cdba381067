Imports System.Runtime.InteropServices

''' <summary>
''' The window showProgress opens while a conversion runs. It shows the toolkit's progress
''' events as they pass; Cancel closes the window.
''' </summary>
<ComVisible(False)>
Public Class progressForm
    Inherits Form

    Private lblStep As New Label
    Private WithEvents btnCancel As New Button

    Public Sub New()
        Text = APPNAME
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Drawing.Size(320, 90)
        lblStep.SetBounds(12, 12, 296, 30)
        btnCancel.SetBounds(232, 52, 76, 26)
        btnCancel.Text = "Cancel"
        Controls.Add(lblStep)
        Controls.Add(btnCancel)
    End Sub

    ''' <summary>
    ''' Shows text in every open progress window.
    ''' </summary>
    Public Shared Sub ShowStep(ByVal text As String)
        On Error Resume Next
        For Each openForm As Form In Application.OpenForms
            If TypeOf openForm Is progressForm Then
                CType(openForm, progressForm).lblStep.Text = text
                openForm.Refresh()
            End If
        Next
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DoLog(LogLevels.INFO, "Progress window closed by the user")
        Close()
    End Sub

End Class

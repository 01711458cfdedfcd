Namespace RenleTro.Utility
''' <summary>
''' While Enabled, minimizing the form hides it behind an icon in the system tray; clicking the icon
''' brings the form back.
''' </summary>
Public Class MinToSysTrayMgr
    Private ReadOnly mForm As Form
    Private WithEvents mTrayIcon As NotifyIcon

    Public Property Enabled As Boolean

    Public Sub New(ByVal Form As Form, ByVal Enabled As Boolean)
        mForm = Form
        Me.Enabled = Enabled
        mTrayIcon = New NotifyIcon With {.Icon = Form.Icon, .Text = Form.Text}
        AddHandler mForm.Resize, AddressOf Form_Resize
        AddHandler mForm.FormClosed, Sub(sender, e) mTrayIcon.Dispose()
    End Sub

    Private Sub Form_Resize(ByVal sender As Object, ByVal e As EventArgs)
        If Enabled AndAlso mForm.WindowState = FormWindowState.Minimized Then
            mForm.Hide()
            mTrayIcon.Visible = True
        End If
    End Sub

    Private Sub mTrayIcon_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles mTrayIcon.MouseClick
        mTrayIcon.Visible = False
        mForm.Show()
        mForm.WindowState = FormWindowState.Normal
        mForm.Activate()
    End Sub
End Class
End Namespace

''' <summary>
''' Hides Form2 to the tray icon, or ends the whole program.
''' </summary>
Public Class Form3

    '隐藏到托盘，与保存备份计划后相同
    Private Sub btnHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHide.Click
        Form2.Opacity = 0
        Form2.ShowInTaskbar = False
        Form2.NotifyIcon1.Visible = True
        Me.Close()
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        ' End skips disposing forms, so the tray icon is hidden first.
        Form2.NotifyIcon1.Visible = False
        End
    End Sub
End Class

''' <summary>
''' The forms that hide to the tray (Form1, Form2) set ShowInTaskbar while their window is up.
''' Mono makes a new window for that: Load runs again, Opacity is lost, and the main form's
''' message loop ends. Here the setting only changes the window's style, as on Windows.
''' </summary>
Public Class TaskbarForm
    Inherits System.Windows.Forms.Form

    Dim bShowInTaskbar As Boolean = True

    Public Shadows Property ShowInTaskbar() As Boolean
        Get
            Return bShowInTaskbar
        End Get
        Set(ByVal value As Boolean)
            bShowInTaskbar = value
            If IsHandleCreated Then UpdateStyles() Else MyBase.ShowInTaskbar = value
        End Set
    End Property

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            '无任务栏按钮：去掉 WS_EX_APPWINDOW
            If Not bShowInTaskbar Then cp.ExStyle = cp.ExStyle And Not &H40000
            Return cp
        End Get
    End Property
End Class

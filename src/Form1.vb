Imports System.Diagnostics
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' Key and SubKey are shared by every handler, and each handler reopens them before use, so
    ''' they carry nothing from one handler to the next.
    ''' </summary>
    Dim Key As RegistryKey
    Dim SubKey As RegistryKey
    Dim nTime As DateTime
    ''' <summary>
    ''' startTime is the estimated time the machine booted, set only when a saved login exists;
    ''' Timer1_Tick measures the wait from it, not from program start.
    ''' </summary>
    Dim startTime As DateTime
    Dim nWaitMinutes As Long

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Counting processes with this program's name blocks a second copy: if one is already
        ' running, the message is shown and End stops this one.
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            MsgBox("程序已运行！", MsgBoxStyle.Information, "提示")
            End
        End If

        Key = Registry.LocalMachine
        ' The key is opened read-only just to test that it exists; if it is absent, the program
        ' ends before any controls are set up.
        SubKey = Key.OpenSubKey("SOFTWARE\UFSOFT\UF2000\2.0\Install\CurrentInst", False)
        If IsNothing(SubKey) Then
            MsgBox("请确认安装了T3系列软件", MsgBoxStyle.Information, "提示")
            End
        End If

        cboMode.Items.AddRange(New Object() {"Windows 身份验证", "SQL Server 身份验证"})
        ' Setting index 1 raises cboMode_SelectedIndexChanged at once, so the server name and
        ' saved password are loaded before the box is locked to SQL mode below.
        cboMode.SelectedIndex = 1
        Me.Show()
        Me.txtPwd.Focus()
        cboMode.Enabled = False
        Module1.bMinRun = False

        Key = Registry.LocalMachine
        ' A saved login switches the form into unattended mode: it is made invisible and Timer1
        ' will try the login itself.
        SubKey = Key.OpenSubKey("SOFTWARE\T3AutoBackInfo")
        If Not IsNothing(SubKey) Then
            Me.Opacity = 0
            Me.ShowInTaskbar = False
            '获取等待时间
            nWaitMinutes = SubKey.GetValue("WaitMinutes", 5)
            Me.Timer1.Enabled = True
            '获取开机时间
            startTime = DateTime.Now.AddMilliseconds(-Environment.TickCount)
        End If

        

    End Sub

    Private Sub cboMode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboMode.SelectedIndexChanged
        If Me.cboMode.SelectedIndex = 0 Then
            CheckBox1.Visible = False
            MessageBox.Show("Windows 身份验证只支持在服务器本机操作！", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.txtSerName.Enabled = False
            Me.txtPwd.Enabled = False
            txtPwd.Text = ""
            Me.txtSerName.Text = Environment.MachineName & "\" & Environment.UserName
            Exit Sub
        End If
        CheckBox1.Visible = False
        Me.txtSerName.Enabled = True
        Me.txtPwd.Enabled = True
        Me.txtSerName.Text = "(local)"
        txtPwd.Focus()


        Key = Registry.LocalMachine
        SubKey = Key.OpenSubKey("SOFTWARE\T3AutoBackInfo")
        If Not IsNothing(SubKey) Then
            ' The text already in the box ("(local)") is the default when no ServerName is saved.
            Me.txtSerName.Text = SubKey.GetValue("ServerName", Me.txtSerName.Text)
            '密码按当前用户加密保存；明文的旧值或别的用户保存的值解不开，密码框留空
            Try
                ' A missing Pwd value also fails here and lands in the empty Catch.
                txtPwd.Text = System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(SubKey.GetValue("Pwd", Nothing), Nothing, DataProtectionScope.CurrentUser))
            Catch ex As Exception
            End Try
            SubKey.Close()
        End If

    End Sub

    Private Sub btExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btExit.Click
        End
    End Sub

    Private Sub btLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btLogin.Click
        Try
            ' Both login calls signal failure by throwing, so the saving and form switch below run
            ' only after a successful login.
            Select Case Me.cboMode.SelectedIndex
                Case 0
                    Module1.LoginAsWin("UFSystem")
                Case 1
                    Module1.LoginAsSQL(Me.txtSerName.Text, "UFSystem", Me.txtPwd.Text)
            End Select


            '登陆成功，保存登录信息
            If Me.cboMode.SelectedIndex = 1 Then
                Key = Registry.LocalMachine
                SubKey = Key.OpenSubKey("SOFTWARE\T3AutoBackInfo")
                If Not IsNothing(SubKey) Then
                    ' The old key is always deleted first, so leaving CheckBox1 unchecked clears
                    ' any saved login.
                    Key.DeleteSubKey("SOFTWARE\T3AutoBackInfo")
                End If
                If Me.CheckBox1.CheckState = CheckState.Checked Then
                    SubKey = Key.CreateSubKey("SOFTWARE\T3AutoBackInfo")
                    SubKey.SetValue("ServerName", Me.txtSerName.Text)
                    ' The password is stored as bytes encrypted for the current Windows user,
                    ' matching the Unprotect call in cboMode_SelectedIndexChanged.
                    SubKey.SetValue("Pwd", ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(Me.txtPwd.Text), Nothing, DataProtectionScope.CurrentUser))
                    SubKey.Close()
                End If
            End If

            Me.Hide()
            Form2.Show()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "错误")
        Finally
            ' The module's login objects are released whether the login succeeded or failed.
            dtAccount.Dispose()
            objLogin.Dispose()
        End Try
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        nTime = DateAndTime.Now
        ' Because the wait counts from boot, a machine that has been up longer than nWaitMinutes
        ' logs in on the first tick. For example, with a wait of 5, a machine up 3 minutes waits
        ' about 2 more.
        If DateAndTime.DateDiff(DateInterval.Minute, startTime, nTime) >= nWaitMinutes Then
            Try
                '自动登陆
                Module1.LoginAsSQL(Me.txtSerName.Text, "UFSystem", Me.txtPwd.Text)
                '设置后台运行
                bMinRun = True
                Form2.Opacity = 0
                Form2.ShowInTaskbar = False
                Form2.Show()
                Me.Hide()
                Me.Opacity = 0
                Me.ShowInTaskbar = False
            Catch ex As Exception
                ' On failure, the form is made visible so the user can log in by hand.
                Me.Timer1.Enabled = False
                Me.Opacity = 100
                Me.ShowInTaskbar = True
                MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "错误")
            Finally
                dtAccount.Dispose()
                objLogin.Dispose()
                ' The timer is switched off in every outcome, so the automatic login is tried only
                ' once.
                Me.Timer1.Enabled = False
            End Try
        End If
    End Sub
End Class

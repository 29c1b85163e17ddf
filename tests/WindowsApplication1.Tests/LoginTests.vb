Imports Microsoft.Win32
Imports WindowsApplication1

<Collection("program")>
Public Class LoginTests
    Public Sub New(ByVal p As Program)
        Reset()
    End Sub

    <Fact>
    Public Sub LoginWindowIsFilledAsTheProgramStarts()
        Act(Sub() Forms.Form1.Show())
        Act(Sub()
                Dim f As Form1 = Forms.Form1
                Assert.Equal(New Object() {"Windows 身份验证", "SQL Server 身份验证"}, f.cboMode.Items.Cast(Of Object)().ToArray())
                Assert.Equal("SQL Server 身份验证", f.cboMode.Text)
                Assert.False(f.cboMode.Enabled)
                Assert.Equal("(local)", f.txtSerName.Text)
                Assert.Equal("", f.txtPwd.Text)
                Assert.False(f.Timer1.Enabled)
                Assert.Equal(1.0, f.Opacity)
            End Sub)
    End Sub

    <Fact>
    Public Sub LoginOpensTheMainWindowAndSavesTheLoginInfo()
        Act(Sub()
                Forms.Form1.Show()
                Forms.Form1.txtSerName.Text = "127.0.0.1"
            End Sub)
        LoginToMain()
        Assert.False(OnUi(Function() Forms.Form1.Visible))
        Assert.Equal("127.0.0.1", Saved().GetValue("ServerName"))
        Assert.NotEqual(Program.Pwd, Saved().GetValue("Pwd"))
        'The next start fills the login window from it (and waits to log in by itself).
        Restart()
        Act(Sub()
                Forms.Form1.Show()
                Forms.Form1.Timer1.Enabled = False
                Assert.Equal("127.0.0.1", Forms.Form1.txtSerName.Text)
                Assert.Equal(Program.Pwd, Forms.Form1.txtPwd.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheServersError()
        Dim ended As Func(Of Boolean) = Login("wrong")
        Assert.StartsWith("错误|Login failed for user 'sa'.", Answer())
        WaitFor(ended)
        Assert.True(OnUi(Function() Forms.Form1.Visible))
        Assert.Null(OnUi(Function() Open(Of Form2)()))
    End Sub

    'The mode combo is disabled, so Windows authentication is chosen in code. Under Mono the
    'integrated login needs Kerberos, so it ends in the client's error.
    <Fact>
    Public Sub WindowsAuthenticationLogsInWithIntegratedSecurity()
        Act(Sub() Forms.Form1.Show())
        Dim ended As Func(Of Boolean) = Post(Sub() Forms.Form1.cboMode.SelectedIndex = 0)
        Assert.Equal("提示|Windows 身份验证只支持在服务器本机操作！", Answer())
        WaitFor(ended)
        Act(Sub()
                Assert.Equal(Environment.MachineName & "\" & Environment.UserName, Forms.Form1.txtSerName.Text)
                Assert.False(Forms.Form1.txtPwd.Enabled)
            End Sub)
        ended = Post(Sub() Forms.Form1.btLogin.PerformClick())
        Assert.StartsWith("错误|Cannot authenticate using Kerberos", Answer())
        WaitFor(ended)
        Assert.Null(OnUi(Function() Open(Of Form2)()))
    End Sub

    <Fact>
    Public Sub LoginWithoutSaveRemovesTheSavedInfo()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\T3AutoBackInfo").SetValue("Pwd", "old")
        'The login window as a failed unattended start leaves it: Timer1 stopped.
        Act(Sub()
                Forms.Form1.Show()
                Forms.Form1.Timer1.Enabled = False
                Forms.Form1.CheckBox1.Checked = False
                Forms.Form1.txtPwd.Text = Program.Pwd
            End Sub)
        Post(Sub() Forms.Form1.btLogin.PerformClick())
        WaitFor(Function() Open(Of Form2)() IsNot Nothing)
        Assert.Null(Saved())
    End Sub

    'With saved login info Form1 starts hidden and logs in by itself WaitMinutes after boot.
    <Fact>
    Public Sub UnattendedStartLogsInAndArmsTheSchedule()
        SaveForUnattendedStart()
        Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True).DeleteValue("T3AutoBackup", False)
        Act(Sub() Forms.Form1.Show())
        Assert.Equal(0.0, OnUi(Function() Forms.Form1.Opacity))
        'It counts from the boot's date and time, also when the boot was the day before.
        Dim boot As Object = GetType(Form1).GetField("startTime", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(OnUi(Function() Forms.Form1))
        Assert.Equal(Now.AddMilliseconds(-Environment.TickCount), CDate(boot), TimeSpan.FromSeconds(5))
        WaitFor(Function() Open(Of Form2)() IsNot Nothing AndAlso Open(Of Form2)().Timer2.Enabled, 90)
        Act(Sub()
                Assert.True(Module1.bMinRun)
                Assert.Equal(0.0, Forms.Form2.Opacity)
                Assert.False(Forms.Form2.ShowInTaskbar)
                Assert.True(Forms.Form2.NotifyIcon1.Visible)
                Assert.False(Forms.Form1.Visible)
            End Sub)
        Assert.NotNull(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run").GetValue("T3AutoBackup"))
    End Sub

    'A password saved as plain text (or by another user) is not read back, so it fails the same way.
    <Fact>
    Public Sub UnattendedStartWithAWrongPasswordShowsTheLoginWindow()
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\T3AutoBackInfo")
        key.SetValue("Pwd", "changed")
        key.SetValue("WaitMinutes", 1)
        Act(Sub() Forms.Form1.Show())
        Assert.StartsWith("错误|Login failed for user 'sa'.", Answer())
        WaitFor(Function() Not Forms.Form1.Timer1.Enabled)
        Act(Sub()
                Assert.Equal(1.0, Forms.Form1.Opacity)
                Assert.True(Forms.Form1.ShowInTaskbar)
            End Sub)
        Assert.Null(OnUi(Function() Open(Of Form2)()))
    End Sub
End Class

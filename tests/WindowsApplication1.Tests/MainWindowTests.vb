Imports System.Reflection
Imports Microsoft.Win32
Imports WindowsApplication1

''' <summary>
''' Through the "program" collection, this class shares one Program fixture with the other test
''' classes and runs one test at a time with them.
''' </summary>
<Collection("program")>
Public Class MainWindowTests
    Public Sub New(ByVal p As Program)
        Reset()
        LoginToMain()
    End Sub

    ''' <summary>
    ''' OnKeyDown is protected, so it is called through reflection. The control then handles the key
    ''' as if it had been pressed; it must run on the UI thread, as in Act or Post.
    ''' </summary>
    Shared Sub Press(ByVal c As Control, ByVal keys As Keys)
        c.GetType().GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {New KeyEventArgs(keys)})
    End Sub

    ''' <summary>
    ''' Reads the tick column of each row in row order, i.e. 001 then 002, on the UI thread.
    ''' </summary>
    Shared Function Ticks() As Object()
        Return OnUi(Function() Forms.Form2.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(0).Value).ToArray())
    End Function

    <Fact>
    Public Sub MainWindowListsTheAccountsWithATickColumn()
        Act(Sub()
                Dim f As Form2 = Forms.Form2
                ' The columns are tick (选择), account number, account name and account path.
                Assert.Equal(New String() {"选择", "账套号", "账套名称", "账套路径"}, f.DataGridView1.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText).ToArray())
                Assert.Equal(New Object() {"001", "002"}, f.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells(1).Value).ToArray())
                Assert.True(f.DataGridView1.Columns(1).ReadOnly)
                Assert.False(f.DataGridView1.Columns(0).ReadOnly)
                ' The status strip's second item must read as a time within one minute of now.
                Assert.InRange(CDate(f.StatusStrip1.Items(1).Text), Now.AddMinutes(-1), Now.AddMinutes(1))
            End Sub)
    End Sub

    <Fact>
    Public Sub F2ChoosesTheBackupFolder()
        ' 确定 is disabled first, so the test can see that choosing a folder enables it again.
        Act(Sub() Forms.Form2.btnBackUp.Enabled = False)
        ' The folder dialog is modal and would block Act, so the key press is posted.
        Dim ended As Func(Of Boolean) = Post(Sub() Press(Forms.Form2, Keys.F2))
        ' Mono's folder dialog runs in a form whose type is named DialogForm.
        WaitFor(Function() Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = "DialogForm"))
        Act(Sub()
                Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                Dim form As Form = Application.OpenForms.Cast(Of Form)().First(Function(f) f.GetType().Name = "DialogForm")
                ' Mono's private fields owner, folderBrowserTreeView and okButton are used to pick
                ' the first child of the first node and press OK; that node is expected to be the
                ' Personal folder.
                Dim dlg As FolderBrowserDialog = form.GetType().GetField("owner", flags).GetValue(form)
                Dim tree As TreeView = GetType(FolderBrowserDialog).GetField("folderBrowserTreeView", flags).GetValue(dlg)
                tree.SelectedNode = tree.Nodes(0).Nodes(0)
                CType(GetType(FolderBrowserDialog).GetField("okButton", flags).GetValue(dlg), Button).PerformClick()
            End Sub)
        WaitFor(ended)
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Personal), OnUi(Function() Forms.Form2.txtPath.Text))
        Assert.True(OnUi(Function() Forms.Form2.btnBackUp.Enabled))
    End Sub

    'With no plan saved no row is ticked; Ctrl+A ticks every row and a second Ctrl+A clears them.
    <Fact>
    Public Sub CtrlAFlipsEveryTick()
        ' Dropping UA_BankupInfo removes the saved plan. The program is then started again, so
        ' Form2 loads with nothing ticked.
        BackupTests.Sql("UFSystem", "if exists(select * from sysobjects where name='UA_BankupInfo') drop table UA_BankupInfo").Close()
        Reset()
        LoginToMain()
        ' Each Ctrl+A flips all ticks: from none to every row, then back to none.
        Act(Sub() Press(Forms.Form2.DataGridView1, Keys.Control Or Keys.A))
        Assert.Equal(New Object() {True, True}, Ticks())
        Act(Sub() Press(Forms.Form2.DataGridView1, Keys.Control Or Keys.A))
        Assert.Equal(New Object() {False, False}, Ticks())
    End Sub

    <Fact>
    Public Sub SavingThePlanHidesToTheTrayAndTheNextStartLoadsIt()
        Dim start As DateTime = DateTime.Today.AddHours(2).AddMinutes(30)
        Act(Sub()
                ' Days and wait minutes are set before SavePlan, so they are saved with the plan.
                Forms.Form2.NumDays.Value = 7
                Forms.Form2.numWaitMin.Value = 3
            End Sub)
        ' Only 002 is ticked; the start is 02:30 today.
        SavePlan("\tmp\t3-plan", start, "002")
        Act(Sub()
                Dim f As Form2 = Forms.Form2
                ' Saving hides Form2 to the tray (invisible, out of the taskbar, icon shown) and
                ' arms Timer2.
                Assert.Equal(0.0, f.Opacity)
                Assert.False(f.ShowInTaskbar)
                Assert.True(f.NotifyIcon1.Visible)
                Assert.True(f.Timer2.Enabled)
            End Sub)
        Assert.Equal("3", Saved().GetValue("WaitMinutes").ToString())
        ' The Run value must be a quoted path ending in .exe.
        Assert.Matches("^"".*\.exe""$", Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run").GetValue("T3AutoBackup"))

        ' Reset deletes the T3AutoBackInfo key, yet path, days, time of day and ticks must all
        ' come back after the next login.
        Reset()
        LoginToMain()
        Act(Sub()
                Assert.Equal("\tmp\t3-plan", Forms.Form2.txtPath.Text)
                Assert.Equal(7D, Forms.Form2.NumDays.Value)
                ' Only the time of day is compared, since the date part may differ.
                Assert.Equal(start.TimeOfDay, Forms.Form2.dtpStartTime.Value.TimeOfDay)
                Assert.True(Forms.Form2.btnBackUp.Enabled)
            End Sub)
        Assert.Equal(New Object() {False, True}, Ticks())
    End Sub

    <Fact>
    Public Sub SavingWithNoAccountTickedOrCancelledSavesNothing()
        Act(Sub()
                ' 确定 is enabled by hand so the click reaches its checks.
                Forms.Form2.btnBackUp.Enabled = True
                For Each row As DataGridViewRow In Forms.Form2.DataGridView1.Rows
                    row.Cells(0).Value = False
                Next
            End Sub)
        ' Posted because the message boxes are modal; each Answer presses a button so the click
        ' can go on.
        Dim ended As Func(Of Boolean) = Post(Sub() Forms.Form2.btnBackUp.PerformClick())
        Assert.Equal("提示|请至少选择1个要备份的账套！", Answer())
        WaitFor(ended)
        Act(Sub() Forms.Form2.DataGridView1.Rows(0).Cells(0).Value = True)
        ended = Post(Sub() Forms.Form2.btnBackUp.PerformClick())
        ' Answering No to the question must end in the cancel note.
        Assert.Equal("询问|确定开始设置备份计划吗？", Answer(DialogResult.No))
        Assert.Equal("提示|操作被取消！", Answer())
        WaitFor(ended)
        Assert.False(OnUi(Function() Forms.Form2.Timer2.Enabled))
        ' Saved() is not Nothing here, because the login in the constructor saved its info. Only
        ' WaitMinutes must be missing.
        Assert.Null(Saved().GetValue("WaitMinutes"))
    End Sub

    <Fact>
    Public Sub TrayShowBringsTheWindowBack()
        ' Saving the plan hides Form2 to the tray; the tray menu's tsmShow then restores it.
        SavePlan("\tmp\t3-plan", DateTime.Today.AddHours(2), "001")
        Act(Sub() Forms.Form2.tsmShow.PerformClick())
        Act(Sub()
                Assert.Equal(1.0, Forms.Form2.Opacity)
                Assert.False(Forms.Form2.NotifyIcon1.Visible)
            End Sub)
    End Sub

    'Closing the main window is cancelled and Form3 asks what closing means.
    Shared Sub CloseTheMainWindow(ByVal answer As Action(Of Form3))
        ' The close is posted because it does not return until Form3 is answered; ended then tells
        ' when it has finished.
        Dim ended As Func(Of Boolean) = Post(Sub() Forms.Form2.Close())
        WaitFor(Function() Open(Of Form3)() IsNot Nothing AndAlso Open(Of Form3)().Visible)
        Act(Sub() answer(Open(Of Form3)()))
        WaitFor(ended)
    End Sub

    <Fact>
    Public Sub ClosingTheMainWindowAsksInForm3()
        ' Closing Form3 itself leaves Form2 open and fully shown.
        CloseTheMainWindow(Sub(f) f.Close())
        Assert.Equal(1.0, OnUi(Function() Forms.Form2.Opacity))

        ' btnHide closes Form3 and keeps Form2 alive, hidden to the tray.
        CloseTheMainWindow(Sub(f) f.btnHide.PerformClick())
        Act(Sub()
                Assert.False(Forms.Form2.IsDisposed)
                Assert.Null(Open(Of Form3)())
                Assert.Equal(0.0, Forms.Form2.Opacity)
                Assert.False(Forms.Form2.ShowInTaskbar)
                Assert.True(Forms.Form2.NotifyIcon1.Visible)
            End Sub)
    End Sub
End Class

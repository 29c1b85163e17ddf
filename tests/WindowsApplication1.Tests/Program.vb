Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Win32
Imports WindowsApplication1

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test shares: the SQL Server stand-in on a scratch data folder, a copy of the registry
''' stand-in, and one UI thread, since the program's default form instances (My.Forms) belong to
''' the thread that made them. MONO_IOMAP=all and stubs/ on PATH come from the test command.
''' </summary>
Public Class Program
    Implements IDisposable
    Public Const Pwd As String = "test-sa-pwd"
    Public Shared Root As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared Scratch As String = Path.Combine(Path.GetTempPath(), "t3tests-" & Guid.NewGuid().ToString("N"))
    Dim server As Process

    Public Sub New()
        Do Until Directory.Exists(Path.Combine(Root, "stubs"))
            Root = Path.GetDirectoryName(Root)
        Loop
        FileIO.FileSystem.CopyDirectory(Path.Combine(Root, "stubs", "registry"), Path.Combine(Scratch, "registry"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Scratch, "registry"))
        Dim psi As New ProcessStartInfo("dotnet", """" & Path.Combine(Root, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll") & """ """ & Path.Combine(Scratch, "data") & """ " & Pwd)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        server = Process.Start(psi)
        If server.StandardOutput.ReadLine() Is Nothing Then Throw New Exception("the SQL Server stand-in did not start (is port 1433 taken?)")
        Dim ready As New ManualResetEvent(False)
        'Mono's X11 driver can still send messages to a form that a test has disposed: those are
        'kept for the next timeout message instead of ending the test run.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(s, e) Failure = e.Exception
        Dim ui As New Thread(Sub()
                                 Host = New Form
                                 Host.CreateControl()
                                 Dim h As IntPtr = Host.Handle
                                 ready.Set()
                                 'Mono's message loop lets out what a timer's Tick throws: it is kept too.
                                 Do
                                     Try
                                         Application.Run()
                                     Catch ex As Exception
                                         Failure = ex
                                     End Try
                                 Loop
                             End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.WaitOne()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of Program)
End Class

Friend Module Ui
    Friend Host As Form
    Friend Failure As Exception

    Function Forms() As WindowsApplication1.My.MyProject.MyForms
        Return WindowsApplication1.My.MyProject.Forms
    End Function

    Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        Return DirectCast(Host.Invoke(f), T)
    End Function

    Sub Act(ByVal a As Action)
        Host.Invoke(a)
    End Sub

    'For what opens a modal dialog: the test goes on while it is open. The click goes on after
    'its boxes are answered; what it returns tells when it has ended.
    Function Post(ByVal a As Action) As Func(Of Boolean)
        Dim ended As Boolean = False
        Host.BeginInvoke(Sub()
                             a()
                             ended = True
                         End Sub)
        Return Function() ended
    End Function

    Sub WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 30)
        Dim limit As DateTime = Now.AddSeconds(seconds)
        Do Until OnUi(cond)
            If Now > limit Then Throw New TimeoutException("condition not met in " & seconds & " s; open: " & OnUi(Function() String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.Name & " " & f.Text))), Failure)
            Thread.Sleep(100)
        Loop
    End Sub

    Function Open(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) Not f.IsDisposed)
    End Function

    'Waits for a message box, presses the button that gives result, returns "caption|text".
    Function Answer(Optional ByVal result As DialogResult = DialogResult.OK) As String
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                    Return box IsNot Nothing
                End Function)
        Return OnUi(Function()
                        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                        Dim text As String = CStr(box.GetType().GetField("msgbox_text", flags).GetValue(box))
                        Dim buttons() As Button = CType(box.GetType().GetField("buttons", flags).GetValue(box), Button())
                        buttons.First(Function(b) b IsNot Nothing AndAlso b.Text = result.ToString()).PerformClick()
                        Return box.Text & "|" & text
                    End Function)
    End Function

    'A fresh start: no forms, no saved login info, bMinRun off.
    Sub Reset()
        Restart()
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\T3AutoBackInfo", False)
    End Sub

    'A new start of the program, which finds what was saved before it.
    Sub Restart()
        Act(Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f IsNot Host Then f.Dispose()
                Next
                Forms.Form1 = Nothing
                Forms.Form2 = Nothing
                Forms.Form3 = Nothing
                Module1.bMinRun = False
            End Sub)
    End Sub

    'Logs in as the user does: the login window, the password, 登陆 (login info saved).
    Function Login(ByVal pwd As String) As Func(Of Boolean)
        Act(Sub()
                Forms.Form1.Show()
                Forms.Form1.txtPwd.Text = pwd
            End Sub)
        Return Post(Sub() Forms.Form1.btLogin.PerformClick())
    End Function

    Sub LoginToMain()
        Login(Program.Pwd)
        WaitFor(Function() Open(Of Form2)() IsNot Nothing AndAlso Open(Of Form2)().Visible)
    End Sub

    'Ticks the given accounts, sets the plan and presses 确定, answering both boxes.
    Sub SavePlan(ByVal path As String, ByVal start As DateTime, ByVal ParamArray accounts() As String)
        Act(Sub()
                Dim f As Form2 = Forms.Form2
                f.txtPath.Text = path
                f.btnBackUp.Enabled = True
                f.dtpStartTime.Value = start
                For Each row As DataGridViewRow In f.DataGridView1.Rows
                    row.Cells(0).Value = accounts.Contains(CStr(row.Cells(1).Value))
                Next
            End Sub)
        Dim ended As Func(Of Boolean) = Post(Sub() Forms.Form2.btnBackUp.PerformClick())
        Assert.Equal("询问|确定开始设置备份计划吗？", Answer(DialogResult.Yes))
        Assert.Equal("提示|设置完毕！", Answer())
        WaitFor(ended)
    End Sub

    'Saved login info and a saved plan, as the unattended start finds them (login 1 minute after boot).
    Sub SaveForUnattendedStart()
        LoginToMain()
        SavePlan("\tmp\t3-unattended", DateTime.Today.AddHours(3), "001")
        Restart()
        Registry.LocalMachine.CreateSubKey("SOFTWARE\T3AutoBackInfo").SetValue("WaitMinutes", 1)
    End Sub

    Function Saved() As RegistryKey
        Return Registry.LocalMachine.OpenSubKey("SOFTWARE\T3AutoBackInfo")
    End Function
End Module

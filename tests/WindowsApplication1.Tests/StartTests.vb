Imports System.IO

'What ends the program (End) runs the built program in a process of its own, as the start
'command does; its windows are found and clicked with xdotool.
<Collection("program")>
Public Class StartTests
    Public Sub New(ByVal p As Program)
        Reset()
    End Sub

    Shared Function Start(ByVal registry As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(Program.Root, "src", "bin", "Debug", "net48", "WindowsApplication1.exe") & """")
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        Return Process.Start(psi)
    End Function

    'The X window whose name matches pattern, once it is there (xdotool reads names as Latin-1).
    Shared Function Window(ByVal pattern As String) As String
        Dim limit As DateTime = Now.AddSeconds(30)
        Do
            Dim psi As New ProcessStartInfo("xdotool", "search --name """ & pattern & """")
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            Using x As Process = Process.Start(psi)
                Dim id As String = x.StandardOutput.ReadLine()
                x.WaitForExit()
                If id IsNot Nothing Then Return id
            End Using
            If Now > limit Then Throw New TimeoutException("no window " & pattern)
            Threading.Thread.Sleep(200)
        Loop
    End Function

    'Clicks the window until the program has ended (a click before the window is up is lost).
    Shared Function ClickUntilEnd(ByVal p As Process, ByVal window As String, Optional ByVal clicks As String = " 5 5 click 1") As Boolean
        Dim psi As New ProcessStartInfo("xdotool", "mousemove --window " & window & clicks)
        psi.UseShellExecute = False
        For i As Integer = 1 To 20
            Process.Start(psi).WaitForExit()
            If p.WaitForExit(1000) Then Return True
        Next
        Return False
    End Function

    'Without the suite's install key the program says so and ends.
    <Fact>
    Public Sub WithoutTheSuiteInstalledTheProgramEnds()
        Dim registry As String = Path.Combine(Program.Scratch, "empty-registry")
        Directory.CreateDirectory(registry)
        Using p As Process = Start(registry)
            Assert.True(ClickUntilEnd(p, Window("^OK$")))
        End Using
    End Sub

    '退出 on the login window ends the program.
    <Fact>
    Public Sub ExitOnTheLoginWindowEndsTheProgram()
        Using p As Process = Start(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"))
            Assert.True(ClickUntilEnd(p, Window("\(&E\)$")))
        End Using
    End Sub

    'On a display with a system tray: after the unattended start the icon is docked, and the tray
    'menu's 退出 (right-click the icon, then the menu's second item) ends the program at once,
    'without the icon's finalizer hanging or failing at exit.
    <Fact>
    Public Sub TrayExitAfterTheUnattendedStartEndsTheProgram()
        SaveForUnattendedStart()
        'Mono writes registry changes to disk a few seconds later; the new process reads the disk.
        Saved().Flush()
        Using tray As Process = Process.Start("trayer", "--edge top --align right --widthtype pixel --width 100 --height 24")
            Dim panel As String = Window("^panel$")
            Using p As Process = Start(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"))
                Dim ended As Boolean = ClickUntilEnd(p, panel, " 87 12 click 3 sleep 1 mousemove_relative -- -100 38 click 1")
                tray.Kill()
                If Not ended Then p.Kill()
                Assert.True(ended)
                Assert.Equal(0, p.ExitCode)
            End Using
        End Using
    End Sub
End Class

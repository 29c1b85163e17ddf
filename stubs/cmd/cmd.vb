' Stand-in for Windows' command interpreter, cmd.exe (started by the launcher stubs/cmd.exe, which
' the program finds on PATH): "cmd.exe /c <command line>" runs that command here, with
' the backslashes of its Windows paths as slashes, and returns its exit code.
Module Cmd
    Function Main(ByVal args() As String) As Integer
        Dim i As Integer = Array.FindIndex(args, Function(a) a.Equals("/c", StringComparison.OrdinalIgnoreCase))
        Dim words() As String = args.Skip(i + 1).Select(Function(a) a.Replace("\", "/")).ToArray()
        Dim psi As New ProcessStartInfo(words(0), String.Join(" ", words.Skip(1).Select(Function(a) """" & a & """")))
        psi.UseShellExecute = False
        Dim p As Process = Process.Start(psi)
        p.WaitForExit()
        Return p.ExitCode
    End Function
End Module

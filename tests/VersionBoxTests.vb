Imports System.IO
Imports Xunit

' With no arguments the program shows its version box. It is started as the README starts it,
' with the stand-in stubs/libuser32.so, on the X display of the test run (xvfb-run).
Public Class VersionBoxTests
    <Fact>
    Public Sub VersionBoxEndsTheProgramOnOk()
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim start As New ProcessStartInfo("mono", Path.Combine(here, "s9mailer.exe")) With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("LD_PRELOAD") = Path.GetFullPath(Path.Combine(here, "../../../../stubs/libuser32.so"))
        Using program = Process.Start(start)
            Try
                Dim box = ""
                For tries = 1 To 100
                    box = Xdotool("search --name S9mailer")
                    If box <> "" Then Exit For
                    Threading.Thread.Sleep(200)
                Next
                Xdotool("windowfocus " & box.Split(ControlChars.Lf)(0) & " key Return")
                Assert.True(program.WaitForExit(10000))
                Assert.Equal(0, program.ExitCode)
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    Private Shared Function Xdotool(args As String) As String
        Using run = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Xdotool = run.StandardOutput.ReadToEnd.Trim
            run.WaitForExit()
        End Using
    End Function
End Class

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
                ' Return is pressed on the box until the program ends: the box may not take keys yet.
                Dim shown = False
                For tries = 1 To 60
                    Dim box = Xdotool("search --name S9mailer").Split(ControlChars.Lf)(0)
                    If box <> "" Then shown = True : Xdotool("windowfocus " & box & " key Return")
                    If program.WaitForExit(300) Then Exit For
                Next
                Assert.True(shown)
                Assert.True(program.HasExited)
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

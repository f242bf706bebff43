Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports MimeKit

' Debian's aiosmtpd on a free port of 127.0.0.1, for the sends that netDumbster can't take under
' Mono: it fails on every multipart message (attachments, batches with their alternate views).
' It keeps each message in a maildir, with the envelope recipients in the header X-RcptTo.
Friend Class Mailbox
    Implements IDisposable

    Public ReadOnly Port As Integer = MailerTests.FreePort()
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly server As Process

    Public Sub New()
        server = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{Port} -c aiosmtpd.handlers.Mailbox {folder}") With {.UseShellExecute = False})
        For tries = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ' The messages in the order they came: the maildir counts them in each file name, after "Q".
    Public Function Messages() As MimeMessage()
        Return Directory.GetFiles(Path.Combine(folder, "new")).OrderBy(Function(f) CInt(Regex.Match(f, "P\d+Q(\d+)").Groups(1).Value)).Select(Function(f) MimeMessage.Load(f)).ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        Directory.Delete(folder, True)
    End Sub
End Class

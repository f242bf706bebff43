Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports netDumbster.smtp
Imports Xunit

' The jobs of the program, run through Module1.Main with the switches as a user types them. They
' share the console and the log file, so they stay in this one class, which runs one test at a time.
Public Class MailerTests
    Implements IDisposable

    ''' <summary>
    ''' A loopback netDumbster server on a random port, for the sends checked only by count or by
    ''' the log. xUnit builds a new instance of this class for each test, so each test gets its own
    ''' server and its own ReceivedEmailCount.
    ''' </summary>
    Private ReadOnly server As SimpleSmtpServer = netDumbster.smtp.Configuration.Configure().WithAddress(IPAddress.Loopback).WithRandomPort().Build()
    ''' <summary>
    ''' A fresh GUID folder with an "Adjuntos" subfolder, where Saved writes each test's files; the
    ''' returned FullName is the path of "Adjuntos" itself.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "Adjuntos")).FullName
    ''' <summary>
    ''' The tests compare the whole log text, or its start, right after a send, so they expect each
    ''' run to leave its own report at the top of this file.
    ''' </summary>
    Private ReadOnly logFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\Siabuc9\Logs\s9mailer.log"

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
        ' The parent of "Adjuntos" is the GUID folder, so the whole tree made for this instance is
        ' removed.
        Directory.Delete(Path.GetDirectoryName(folder), True)
    End Sub

    ' Runs the program and returns what it printed.
    Private Function Run(ParamArray args As String()) As String
        ' The real writer is kept so that the Finally block can put it back even when Main throws;
        ' otherwise later tests would print into a dead StringWriter.
        Dim consoleOut = Console.Out
        Dim printed As New StringWriter
        Console.SetOut(printed)
        Try
            Module1.Main(args)
        Finally
            Console.SetOut(consoleOut)
        End Try
        ' TrimEnd drops the trailing line break, so the tests can compare the bare message.
        Return printed.ToString.TrimEnd
    End Function

    ' A send from yo@x.com through a port of this machine.
    Private Function Send(port As Integer, ParamArray args As String()) As String
        ' The fixed sender, password, host and port switches come first, and the test's own
        ' switches follow them.
        Return Run({"/FROM:yo@x.com", "/PWD:clave", "/SMTP:127.0.0.1", "/PORT:" & port}.Concat(args).ToArray)
    End Function

    Private Function Saved(name As String, text As String) As String
        ' Assigning to the function name sets the return value, so the full path is both the file
        ' written and what the caller passes on as a switch value.
        Saved = Path.Combine(folder, name)
        File.WriteAllText(Saved, text)
    End Function

    Friend Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port; stopping the listener releases it, so the
        ' caller gets a port with nothing listening on it yet.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    <Fact>
    Public Sub HelpPrintsTheSyntax()
        Assert.StartsWith("La sintaxis de este comando es:", Run("/?"))
    End Sub

    <Fact>
    Public Sub ArgumentChecksStopBeforeSending()
        ' Each Run below leaves out a single required switch and expects that switch's own
        ' message.
        Dim smtp = "/SMTP:127.0.0.1", port = "/PORT:" & server.Configuration.Port
        Assert.Equal("No especificó la cuenta de usuario remitente", Run("/PWD:clave", smtp, port, "/TO:a@x.com"))
        Assert.Equal("La cuenta del usuario remitente, no es una cuenta válida", Run("/FROM:yo", "/PWD:clave", smtp, port, "/TO:a@x.com"))
        Assert.Equal("No especificó el password de la cuenta yo@x.com", Run("/FROM:yo@x.com", smtp, port, "/TO:a@x.com"))
        Assert.Equal("No especificó el nombre del servidor SMTP", Run("/FROM:yo@x.com", "/PWD:clave", port, "/TO:a@x.com"))
        Assert.Equal("No ha proporcionado un remitente o una lista de correo.", Run("/FROM:yo@x.com", "/PWD:clave", smtp, port))
        ' A count of zero shows that no check let a message through to the server.
        Assert.Equal(0, server.ReceivedEmailCount)
    End Sub

    <Fact>
    Public Sub SendsHtmlToToCcAndBcc()
        ' Mailbox is used here for its X-RcptTo header, which shows the envelope recipients, so
        ' the Bcc address can be checked even though it never appears in the headers.
        Using mailbox As New Mailbox
            Assert.Equal("El mensaje se envió correctamente", Send(mailbox.Port, "/TO:para@x.com", "/CC:copia@x.com", "/BCC:oculta@x.com", "/SUBJECT:Aviso", "/BODY:<b>Hola ñ</b>"))
            Dim message = mailbox.Messages.Single
            Assert.Equal("para@x.com, copia@x.com, oculta@x.com", message.Headers("X-RcptTo"))
            Assert.Equal("para@x.com", message.To.ToString)
            Assert.Equal("copia@x.com", message.Cc.ToString)
            Assert.Empty(message.Bcc)
            Assert.Equal("Aviso", message.Subject)
            Assert.Equal("text/html", message.Body.ContentType.MimeType)
            Assert.Equal("utf-8", message.Body.ContentType.Charset)
            Assert.Equal("<b>Hola ñ</b>", message.HtmlBody)
        End Using
    End Sub

    <Fact>
    Public Sub ReadsListsBodyAndAttachmentsFromFiles()
        Dim informe = Saved("Informe.PDF", "%PDF"), datos = Saved("Datos.csv", "1;2")
        Using mailbox As New Mailbox
            ' The recipients file mixes comma, semicolon and line-break separators, and all four
            ' addresses must come out as separate recipients.
            Send(mailbox.Port, "/TO:" & Saved("destinos.txt", "a@x.com,b@x.com;c@x.com" & vbCrLf & "d@x.com"), "/SUBJECT:s", "/BODY:" & Saved("cuerpo.txt", "<p>Del archivo</p>"), "/ATTACH:" & informe & "," & datos)
            ' This time the attachments are named in a file, one path per line, rather than given
            ' as a comma list.
            Send(mailbox.Port, "/TO:e@x.com", "/SUBJECT:s", "/BODY:b", "/ATTACH:" & Saved("adjuntos.txt", informe & vbCrLf & datos))
            Dim mails = mailbox.Messages
            ' mails(0) is the first send, because Messages sorts the files by the maildir counter.
            Assert.Equal("a@x.com, b@x.com, c@x.com, d@x.com", mails(0).Headers("X-RcptTo"))
            Assert.Contains("<p>Del archivo</p>", mails(0).HtmlBody)
            For Each message In mails
                Assert.Equal({"Informe.PDF", "Datos.csv"}, message.Attachments.Select(Function(a) a.ContentDisposition.FileName))
            Next
            ' A body or an attachment list that only names a .txt file is taken as it is.
            Assert.Equal("El mensaje se envió correctamente", Send(mailbox.Port, "/TO:f@x.com", "/SUBJECT:s", "/BODY:Vea notas.txt", "/ATTACH:" & datos & "," & Saved("notas.txt", "n")))
            Assert.Contains("Vea notas.txt", mailbox.Messages.Last.HtmlBody)
            Assert.Equal({"Datos.csv", "notas.txt"}, mailbox.Messages.Last.Attachments.Select(Function(a) a.ContentDisposition.FileName))
        End Using
    End Sub

    <Fact>
    Public Sub LogSaysWhenTheFullAddressLoggedIn()
        Send(server.Configuration.Port, "/TO:a@x.com", "/SUBJECT:s", "/BODY:b")
        Assert.StartsWith("El mensaje se envió correctamente. Método de Autenticación: Completo" & vbCrLf, File.ReadAllText(logFile))
        ' With /LOGINSHORT the log line ends without the authentication-method suffix that the
        ' full-address login adds.
        Send(server.Configuration.Port, "/LOGINSHORT", "/TO:a@x.com", "/SUBJECT:s", "/BODY:b")
        Assert.StartsWith("El mensaje se envió correctamente." & vbCrLf, File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub SslAsksTheServerForStartTls()
        ' With /SSL:SI the send fails against netDumbster; the zero count and the SmtpException in
        ' the log show that it stopped before any mail was taken.
        Assert.Equal("No se pudo enviar el mensaje.", Send(server.Configuration.Port, "/SSL:SI", "/TO:a@x.com", "/SUBJECT:s", "/BODY:b"))
        Assert.Contains("SmtpException", File.ReadAllText(logFile))
        Assert.Equal(0, server.ReceivedEmailCount)
        ' The same server accepts the plain send, so the earlier failure comes from /SSL alone.
        Assert.Equal("El mensaje se envió correctamente", Send(server.Configuration.Port, "/SSL:NO", "/TO:a@x.com", "/SUBJECT:s", "/BODY:b"))
        Assert.Equal(1, server.ReceivedEmailCount)
    End Sub

    <Fact>
    Public Sub LogHoldsTheReportOrTheFailure()
        Dim informe = Saved("Informe.PDF", "%PDF")
        Using mailbox As New Mailbox
            Send(mailbox.Port, "/TO:" & Saved("para.txt", "a@x.com" & vbCrLf & "b@x.com"), "/CC:c@x.com", "/BCC:d@x.com", "/ATTACH:" & informe, "/SUBJECT:Aviso", "/BODY:<b>Hola</b>")
        End Using
        ' The expected log lists the To addresses from the file joined with ", ", the attachment
        ' by its full path, and the raw body last.
        Assert.Equal("El mensaje se envió correctamente. Método de Autenticación: Completo" & vbCrLf & "   Para: a@x.com, b@x.com" & vbCrLf & "     CC: c@x.com" & vbCrLf & "    CCO: d@x.com" & vbCrLf & "Adjunto: " & informe & vbCrLf & " Asunto: Aviso" & vbCrLf & "<b>Hola</b>" & vbCrLf, File.ReadAllText(logFile))
        ' FreePort returns a port with no listener, so the connection fails and the log starts
        ' with the exception.
        Assert.Equal("No se pudo enviar el mensaje.", Send(FreePort(), "/TO:a@x.com", "/SUBJECT:s", "/BODY:b"))
        Assert.StartsWith("System.Net.Mail.SmtpException", File.ReadAllText(logFile))
    End Sub

    <Fact>
    Public Sub EachSendCarriesOnlyItsOwnBatch()
        Using mailbox As New Mailbox
            ' There are 10 recipients (5 To, 2 Cc, 3 Bcc) with /MSGPERSESSION:2, so 5 sends are
            ' expected; each recipient keeps its role, so t5 and c1 share the third send, and the
            ' Bcc addresses appear only in the envelope.
            Send(mailbox.Port, "/TO:t1@x.com,t2@x.com,t3@x.com,t4@x.com,t5@x.com", "/CC:c1@x.com,c2@x.com", "/BCC:b1@x.com,b2@x.com,b3@x.com", "/MSGPERSESSION:2", "/SUBJECT:s", "/BODY:b")
            ' Each send as: its recipients | To | Cc
            Assert.Equal({"t1@x.com, t2@x.com | t1@x.com, t2@x.com | ",
                          "t3@x.com, t4@x.com | t3@x.com, t4@x.com | ",
                          "t5@x.com, c1@x.com | t5@x.com | c1@x.com",
                          "c2@x.com, b1@x.com |  | c2@x.com",
                          "b2@x.com, b3@x.com |  | "},
                         mailbox.Messages.Select(Function(m) m.Headers("X-RcptTo") & " | " & m.To.ToString & " | " & m.Cc.ToString))
            ' Every part of every send holds the body, with no part left over from an earlier send.
            Assert.All(mailbox.Messages.SelectMany(Function(m) m.BodyParts.OfType(Of MimeKit.TextPart)), Sub(p) Assert.Equal("b", p.Text.Trim))
        End Using
    End Sub
End Class

Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Text

Module Module1
    <DllImport("kernel32.dll", SetLastError:=True)> _
    Private Function GetConsoleWindow() As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Private Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As Integer) As Integer
    End Function

    Const SW_SHOWMINNOACTIVE As Integer = 7
    Const SW_SHOWNORMAL As Integer = 1
    Const SW_HIDE As Integer = 0
    ' para ejecutar en consola SW_SHOWNORMAL. Para que se oculte SW_HIDE
    Private strLogDir As String ' directorio donde se almacena el archivo LOG de las ejecuciones
    Private blnLogAble As Boolean ' permite o no, escribir en el archivo LOG de las ejecuciones
    Private IntPtr As Integer
    
    Sub Main(ByVal CmdArgs() As String)


        ' Argumentos de Entrada
        ' /FROM:correo_remitente, requerido
        ' /PWD:password_remitente, requerido
        ' /SMTP:nombre_servidor_correo, requerido
        ' /SUBJECT:asunto_correo, requerido
        ' /BODY:contenido_correo, requerido
        
        ' /PORT:numero_puerto_servidor_smtp, no requerido
        ' /LOGINSHORT, indica que el login del remitente debe ser el nombre de usuario
        ' /SSL:{SI|NO}, usa conexión cifrada SSL, no requerido
        ' /TO:destinatario1, no requerido
        ' /CC:copia1, no requerido
        ' /BCC:copiaoculta1, no requerido
        ' /ATTACH:adjunto1[, adjunto2...], no requerido
        
        ' /MSGPERSESSION, numero de mensajes a enviar por sesión de autenticación
        
        Dim CmdArg As String ' utilizado para recorrer el arreglo de parámetros de entrada
        'Requeridos
        Dim Sender As String = "" ' correo del remitente
        Dim Pwd As String = "" ' clave del remitente
        Dim Smtp As String = "" ' nombre del servidor de correo
        Dim Subject As String = "" ' asunto
        Dim Body As String = "" ' cuerpo del mensaje
        
        'No requeridos
        Dim Port As String = "" ' puerto
        Dim Login As String = "" ' método de autenticación
        Dim SSL As String = "" ' usa conexión SSL
        Dim Recipient As String = "" ' destinatarios
        Dim CC As String = "" ' copia
        Dim BCC As String = "" ' copia oculta
        Dim Attach As String = "" ' adjunto
        Dim MsgPerSession As String = "" ' numero de mensajes por sesion
        
        ' ---
        ' Se evaluan los permisos de las carpetas dónde se necesita escribir (los LOG)
        ' ---
        
        Try
            ' CommonApplicationData is shared by all users. CreateDirectory does nothing if the
            ' folder exists, so a failure here means the folder cannot be made or reached; logging
            ' is then off for the run.
            strLogDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\Siabuc9"
            ' creamos el directorio Siabuc9 de ser necesario
            Directory.CreateDirectory(strLogDir) ' si existe no se genera ningun error
            ' creamos el directorio LOG de ser necesario
            strLogDir &= "\Logs"
            Directory.CreateDirectory(strLogDir)
            blnLogAble = True ' sin erroes da derechos de  escritura, el usuario autenticado tiene dchos de escritura
        Catch ex As Exception
            blnLogAble = False ' hay errores, se asume que no hay permisosde escritura, la aplicación no guardará un archivo LOG
        End Try
        
        ' ---
        ' Si no hay parámetros, se despliega la versión
        ' ---

        If CmdArgs.Length > 0 Then
            
        ' ---
        ' Se renombran los param de salida para que su lectura sea más predecible
        ' ---

            For Each CmdArg In CmdArgs

                ' The first Case that matches wins, and tags are found with Contains, so an
                ' argument is claimed by the earliest tag that appears anywhere in it. Any
                ' argument containing "/?" shows the help and ends the run.
                Select Case True
                    Case CmdArg.Contains("/?")
                        
                        Console.WriteLine("La sintaxis de este comando es:")
                        Console.WriteLine()
                        
                        Console.WriteLine("S9MAILER /FROM:cuenta@servidor.com /PWD:contraseña /SMTP:nombre_servidor_correo")
                        Console.WriteLine("         [/PORT:número_puerto] [/SSL:{SI | NO}] [/LOGINSHORT]")
                        Console.WriteLine("         {[/TO:{cuenta@servidor.com | lista.txt}]")
                        Console.WriteLine("          [/CC:{cuenta@servidor.com | lista.txt}]")
                        Console.WriteLine("          [/BCC:{cuenta@servidor.com | lista.txt}]")
                        Console.WriteLine("         }")
                        Console.WriteLine("         [/ATTACH:ruta_archivo[, ruta_archivo]]")
                        Console.WriteLine("         /SUBJECT:texto /BODY:{texto_mensaje | mensaje.txt}")
                        Console.WriteLine("         [/MSGPERSESSION:número_mensajes]")
                        Console.WriteLine()
                        Console.WriteLine("Utilice el parámetro /SSL:SI cuando el servidor SMTP requiera de una conexión")
                        Console.WriteLine("segura. El parámetro /LOGINSHORT se utiliza cuando el servidor solo requiere el")
                        Console.WriteLine("nombre de usuario para autenticarse, de lo contrario se intentará autenticar")
                        Console.WriteLine("primeramente con la cuenta de correo completa (usuario@servidor.com).")
                        Console.WriteLine()
                        Console.WriteLine("El valor lista.txt, es un archivo de texto con direcciones de correo válidas")
                        Console.WriteLine("separadas por coma, punto y coma o salto de linea (ENTER). Si su servidor de")
                        Console.WriteLine("correo tiene un limite de mensajes por sesión indíquelo con el parámetro")
                        Console.WriteLine("/MSGPERSESSION, el valor por defecto es 80 mensajes.")
                        
                        Return
                    ' Substring offsets equal the tag length: "/from:" is 6 characters,
                    ' "/msgpersession:" is 15.
                    Case CmdArg.ToLower.Contains("/from:") : Sender = CmdArg.Trim.Substring(6)
                    Case CmdArg.ToLower.Contains("/pwd:") : Pwd = CmdArg.Trim.Substring(5)
                    Case CmdArg.ToLower.Contains("/smtp:") : Smtp = CmdArg.ToLower.Trim.Substring(6)
                    Case CmdArg.ToLower.Contains("/port:") : Port = CmdArg.Trim.Substring(6)
                    ' Lowercased so that SendMsg can compare against "si" however it was typed.
                    Case CmdArg.ToLower.Contains("/ssl:") : SSL = CmdArg.ToLower.Trim.Substring(5)
                    ' Exact match: this switch takes no value.
                    Case CmdArg.ToLower = "/loginshort" : Login = "short"
                    Case CmdArg.ToLower.Contains("/to:") : Recipient = CmdArg.Trim.Substring(4)
                    Case CmdArg.ToLower.Contains("/cc:") : CC = CmdArg.Trim.Substring(4)
                    Case CmdArg.ToLower.Contains("/bcc:") : BCC = CmdArg.Trim.Substring(5)
                    Case CmdArg.ToLower.Contains("/attach:") : Attach = CmdArg.Trim.Substring(8)
                    Case CmdArg.ToLower.Contains("/subject:") : Subject = CmdArg.Trim.Substring(9)
                    Case CmdArg.ToLower.Contains("/body:") : Body = CmdArg.Trim.Substring(6)
                    Case CmdArg.ToLower.Contains("/msgpersession:") : MsgPerSession = CmdArg.Trim.Substring(15)
                End Select

            Next

        Else
            ' With no arguments the console is hidden and only the version box is shown; End stops
            ' the process there.
            ShowWindow(GetConsoleWindow, SW_HIDE)
            MsgBox("Versión 20150731", vbInformation, "S9mailer")
            End
        End If

        ' ---
        ' Se validan los param requeridos
        ' ---

        If Sender <> "" Then
            If Not Sender.Contains("@") Then
                Console.WriteLine("La cuenta del usuario remitente, no es una cuenta válida")
                Return
            End If
        Else
            Console.WriteLine("No especificó la cuenta de usuario remitente")
            Return
        End If

        If Pwd = "" Then
            Console.WriteLine("No especificó el password de la cuenta " & Sender)
            Return
        End If

        If Smtp = "" Then
            Console.WriteLine("No especificó el nombre del servidor SMTP")
            Return
        End If

        ' At least one of To, CC or BCC is needed; any one of them is enough.
        If Recipient = "" AndAlso CC = "" AndAlso BCC = "" Then
            Console.WriteLine("No ha proporcionado un remitente o una lista de correo.")
            Return
        End If

        ' ---
        ' Se validan los param no requeridos
        ' ---

        If Recipient.ToLower.Contains(".txt") Then Recipient = File.ReadAllText(Recipient)
        ' Any value containing ".txt", in any case, is read as a list file and replaced by its
        ' full text, before any send; the attachments and the body only when that file exists, as
        ' they may just name a .txt file among others or in the text.
        If CC.ToLower.Contains(".txt") Then CC = File.ReadAllText(CC)
        If BCC.ToLower.Contains(".txt") Then BCC = File.ReadAllText(BCC)
        If Attach.ToLower.Contains(".txt") AndAlso File.Exists(Attach) Then Attach = File.ReadAllText(Attach) ' los archivos se separan por coma
        If Body.ToLower.Contains(".txt") AndAlso File.Exists(Body) Then Body = File.ReadAllText(Body)

        ' IsNumeric here is the module's own regex test, true for a whole number above zero. The length
        ' limit keeps the value to three characters, so no more than 999 per session; otherwise 80
        ' is used.
        If MsgPerSession = "" Or Not IsNumeric(MsgPerSession) Or MsgPerSession.Length > 3 Then MsgPerSession = "80"

        Recipient = Recipient.Trim ' quitamos espacios al principio y al final
        CC = CC.Trim ' quitamos espacios al principio y al final
        BCC = BCC.Trim ' quitamos espacios al principio y al final
        Attach = Attach.Trim ' quitamos espacios al principio y al final
        Body = Body.Trim ' quitamos espacios al principio y al final
        
        ' ---
        ' Se envía el mensaje
        ' ---

        If SendMsg(Sender, Pwd, Smtp, Subject, Body, Port, Login, SSL, Recipient, CC, BCC, Attach, MsgPerSession) Then

            ' The report is built only after a successful send.
            Dim strLogMsg As String = "" ' consolida un reporte de lo ocurrido.

            Console.WriteLine("El mensaje se envió correctamente")

            If Recipient <> "" Then
                ' Line breaks from list files are shown as commas in the log.
                Recipient = Recipient.Replace(ControlChars.CrLf, ", ")
                strLogMsg = strLogMsg.Insert(strLogMsg.Length, "   Para: " & Recipient & ControlChars.CrLf)
            End If

            If CC <> "" Then
                CC = CC.Replace(ControlChars.CrLf, ", ")
                strLogMsg = strLogMsg.Insert(strLogMsg.Length, "     CC: " & CC & ControlChars.CrLf)
            End If
            If BCC <> "" Then
                BCC = BCC.Replace(ControlChars.CrLf, ", ")
                strLogMsg = strLogMsg.Insert(strLogMsg.Length, "    CCO: " & BCC & ControlChars.CrLf)
            End If

            If Attach <> "" Then strLogMsg = strLogMsg.Insert(strLogMsg.Length, "Adjunto: " & Attach & ControlChars.CrLf)
            If Subject <> "" Then strLogMsg = strLogMsg.Insert(strLogMsg.Length, " Asunto: " & Subject & ControlChars.CrLf)
            If Body <> "" Then strLogMsg = strLogMsg.Insert(strLogMsg.Length, Body & ControlChars.CrLf)

            ' Login came back ByRef from SendMsg holding the user name last used, so it contains
            ' "@" only when the full address was the one used.
            Login = IIf(Login.Contains("@"), " Método de Autenticación: Completo", "")
            If blnLogAble Then
                Try
                    ' WriteAllText replaces the file, so the log only holds the latest run.
                    File.WriteAllText(strLogDir & "\s9mailer.log", "El mensaje se envió correctamente." & Login & ControlChars.CrLf & strLogMsg)
                Catch ex As Exception
                    blnLogAble = False
                End Try
            End If


        Else
            Console.WriteLine("No se pudo enviar el mensaje.")
        End If

    End Sub

    ''' <summary>
    ''' Sends the message in batches of at most MsgPerSession recipients across To, CC and BCC. Any
    ''' exception ends the run, its text is written to the log and False is returned. Login is
    ''' ByRef: on entry "short" or empty, on return the user name last used.
    ''' </summary>
    Private Function SendMsg(ByVal Sender As String, ByVal Pwd As String, ByVal Smtp As String, ByVal Subject As String, ByVal Body As String, ByVal Port As String, ByRef Login As String, ByVal SSL As String, ByVal Recipient As String, ByVal CC As String, ByVal BCC As String, ByVal Attach As String, ByVal MsgPerSession As String) As Boolean

        Dim message As MailMessage ' header del mensaje
        Dim SmtpMail As SmtpClient ' cliente para enviar el mensaje
        Dim SmtpUserInf As NetworkCredential ' objeto para efectuar la autenticacion
        Dim SmtpUserName As String ' almacena un user name corto
        Dim aryAttach() As String ' almacena las rutas de los adjuntos
        Dim i, h, m, n As Integer ' i = resto de destinatarios por enviar, h = mensajes por session, m = posicion en la lista, n = contador de sesiones
        Dim intTo, intCC, intBCC As Integer ' numero de destinatarios, copias y copias ocultas
        Dim BCCCommas, CCCommas, ToCommas As MatchCollection ' las comas de las listas CCO, CC y Para: el indice del siguiente correo para ser enviado al cliente por session
        Dim altView As AlternateView ' contiene el cuerpo del mensaje en modo HTML 

        Try

            ' ---
            ' Se crean los objetos a utilizar
            ' ---

            SmtpMail = New SmtpClient
            message = New MailMessage
            SmtpUserInf = New NetworkCredential

            ' ---
            ' Se definen los atributos del correo
            ' ---

            SmtpUserName = "" ' no bastas con vaciarla la variable, hay que setear un nuevo valor en el hilo

            message.From = New MailAddress(Sender)
            message.BodyEncoding = Encoding.UTF8
            message.IsBodyHtml = True ' indica que el contenido (Body) es HTML
            message.Subject = Subject ' definimos el asunto
            message.Body = Body ' agregamos el cuerpo del mensaje

            ' h is the batch size for every list below.
            h = CInt(MsgPerSession) ' numero de mensajes por session

            ' ---
            ' Verificamos si existen adjuntos
            ' ---

            If Attach <> "" Then

                ReDim aryAttach(0 To 0) ' damos tamaño a nuestro arreglo. Inicialmente se asume que hay un solo adjunto
                aryAttach(0) = Attach ' insertamos el primer adjunto en el primer elemento del arreglo

                ' dividimos los attachments
                Select Case True
                    ' Only the first separator found is used, in the order comma, semicolon, line
                    ' break, so a list mixing them is split on one kind only. Blank pieces are
                    ' skipped below.
                    Case Attach.Contains(",") : aryAttach = Split(Attach, ",") ' jointando por coma
                    Case Attach.Contains(";") : aryAttach = Split(Attach, ";") ' joint por punto y coma
                    Case Attach.Contains(ControlChars.CrLf) : aryAttach = Split(Attach, ControlChars.CrLf) ' joint por CrLf 
                End Select

                ' por cada attach
                For Each Attach In aryAttach
                    ' si no es vacio
                    If Attach.Trim <> "" Then
                        ' lo añadimos al mensaje
                        message.Attachments.Add(New Attachment(Attach.Trim))
                    End If
                Next

            End If

            ' ---
            ' Creamos los usernames a utilizar dependiendo del paramatro Login (para tomarlo como referencia a devolver)
            ' ---

            SmtpUserName = Sender.Substring(Sender.IndexOf("<") + 1)
            SmtpUserName = SmtpUserName.Substring(0, SmtpUserName.IndexOf("@"))

            Sender = Sender.Substring(Sender.IndexOf("<") + 1)
            Sender = Sender.Trim.Replace(">", "")

            Login = IIf(Login = "short", SmtpUserName, Sender) ' preguntamos si el login es compacto o no, 
            SmtpUserInf.UserName = Login ' a la propiedad del objeto le definimos su nombre de usuario
            SmtpUserInf.Password = Pwd ' o password

            ' ---
            ' Atributos finales para el envio del correo
            ' ---

            SmtpMail.EnableSsl = (SSL = "si")

            ' Unless it is a whole number above zero, the Port property is left at the SmtpClient default.
            If Not IsNumeric(Port) Then
                Port = "25"
            Else
                SmtpMail.Port = CInt(Port)
            End If

            SmtpMail.Host = Smtp
            SmtpMail.DeliveryMethod = SmtpDeliveryMethod.Network
            SmtpMail.UseDefaultCredentials = False ' utilizamos la autenticación básica
            SmtpMail.Credentials = SmtpUserInf ' y le pasamos los crendeciales de autenticación


            ' ---
            ' Se analiza la lista de correos
            ' ---

            If Recipient <> "" Then
                Recipient = Recipient.Replace(";", ",") ' unificamos todos los posibles separadores por coma
                Recipient = Recipient.Replace(ControlChars.CrLf, ",") ' hacemos lo mismo por si las moscas
                ToCommas = Regex.Matches(Recipient, Regex.Escape(",")) ' obtenemos las coincidencias: matches
                intTo = ToCommas.Count + 1 ' obtenemos el total de valores encontrados para el array (es un array)
            End If

            If CC <> "" Then
                CC = CC.Replace(";", ",")
                CC = CC.Replace(ControlChars.CrLf, ",")
                CCCommas = Regex.Matches(CC, Regex.Escape(","))
                intCC = CCCommas.Count + 1
            End If
            If BCC <> "" Then
                BCC = BCC.Replace(";", ",")
                BCC = BCC.Replace(ControlChars.CrLf, ",")
                BCCCommas = Regex.Matches(BCC, Regex.Escape(","))
                intBCC = BCCCommas.Count + 1
            End If

            ' inicializamos las variables para el brinco
            i = 0 ' sin resto de destinatarios
            m = 0 ' inicia desde primer elemento del to
            n = 1 ' inicia desde la primera sesion

            ' Each pass adds up to h To addresses and sends them. For example, h = 80 and 200
            ' addresses give sends of 80 and 80, then 40 left for the next lists.
            While intTo > 0

                ' el resto será menor al numero de mensajes por sesión
                If intTo < h Then
                    ' añadimos el restante de correos
                    message.To.Add(Recipient.Substring(m, Recipient.Length - m))
                    ' The leftover To addresses are added but not sent here; i carries their count
                    ' into the CC and BCC batches so they share the next send.
                    i = intTo ' dejamos estable el tamaño de destinatarios para poder agregar el resto de cuentas a meter
                    intTo = 0 ' al quitar el resto, salimos del bucle
                Else
                    ' dividimos la cadena para unificarla al ultimo cero, que solo sucede por el hecho que el resto sea cero
                    If (intTo - h) = 0 Then
                        ' When exactly h addresses remain, the rest of the string is the whole
                        ' batch and no comma lookup is needed; with h = 80 and 160 addresses the
                        ' second pass lands here.
                        message.To.Add(Recipient.Substring(m))
                    Else
                        ' The h*n-th comma ends the n-th batch, counted from the start of the
                        ' string. With h = 80, the first pass cuts at comma index 79 and the
                        ' second at 159; m then moves just past that comma.
                        message.To.Add(Recipient.Substring(m, ToCommas(h * n - 1).Index - m))
                        m = ToCommas(h * n - 1).Index + 1
                    End If
                    intTo = intTo - h
                    n += 1 ' siguiente sesion, mas uno porque va adelantado en la ejecución

                    Try

                        altView = AlternateView.CreateAlternateViewFromString(Body, Nothing, "text/html")
                        message.AlternateViews.Add(altView)
                        SmtpMail.Send(message)

                    Catch ex As Exception ' separó mas destinatarios de las cuentas disponibles y se crea una excepcion
                        ' If the send fails, it is retried once with the other login form, full
                        ' address or short user name. A second failure goes to the outer Catch, so
                        ' SendMsg returns False. Login keeps the form last tried, and Main reads
                        ' it back.
                        Login = IIf(Login = Sender, SmtpUserName, Sender)
                        SmtpUserInf.UserName = Login
                        SmtpMail.Send(message)
                    End Try
                    message.To.Clear() : message.CC.Clear() : message.Bcc.Clear() : message.AlternateViews.Clear() ' el siguiente envío lleva solo su lote

                End If

            End While

            m = 0 ' pasamos el cont destinos al primer elem para iniciar los indices del split method
            n = 1 ' pasamos el cont a la primera sesion
            ' procedemos a añadir los mensajes a copiar
            If intCC > 0 Then ' si el resto estuvo corrido se suma el valor
                ' Addresses carried over from the To list (i) are counted in, so the first CC
                ' batch only takes h - i entries. With h = 80, i = 40 and 60 CC addresses, intCC
                ' becomes 100 and the first cut is at CCCommas(39), after the 40th CC address.
                intCC = intCC + i
            End If
            While intCC > 0
                If intCC < h Then
                    ' añadimos el restante de correos
                    message.CC.Add(CC.Substring(m, CC.Length - m))
                    i = intCC ' dejamos estable el tamaño de destinatarios para poder agregar el resto de cuentas a meter
                    intCC = 0 ' al quitar el resto, salimos del bucle
                Else
                    If (intCC - h) = 0 Then
                        ' aquí se añade el primer envío
                        message.CC.Add(CC.Substring(m))
                    Else
                        ' Subtracting i keeps the comma index aligned with the CC string alone,
                        ' since the carried addresses are not in it.
                        message.CC.Add(CC.Substring(m, CCCommas(h * n - i - 1).Index - m))
                        m = CCCommas(h * n - i - 1).Index + 1
                    End If

                    intCC = intCC - h ' aquí se le quita el tamaño ya copiado

                    ' When CC ran out exactly on a batch, nothing is carried into the BCC count.
                    If intCC <= 0 Then
                        i = 0 ' le quitamos el resto
                    End If

                    n += 1 ' siguiente sesion, mas uno porque va adelantado en la ejecución

                    Try

                        altView = AlternateView.CreateAlternateViewFromString(Body, Nothing, "text/html")
                        message.AlternateViews.Add(altView)
                        SmtpMail.Send(message)

                    Catch ex As Exception ' separó mas destinatarios de las cuentas disponibles y se crea una excepcion
                        Login = IIf(Login = Sender, SmtpUserName, Sender)
                        SmtpUserInf.UserName = Login
                        SmtpMail.Send(message)
                    End Try
                    message.To.Clear() : message.CC.Clear() : message.Bcc.Clear() : message.AlternateViews.Clear() ' el siguiente envío lleva solo su lote

                End If

            End While

            m = 0
            n = 1
            If intBCC > 0 Then ' si el resto estuvo corrido se suma el valor
                intBCC = intBCC + i
            End If

            While intBCC > 0
                If intBCC < h Then
                    ' añadimos el restante de correos
                    message.Bcc.Add(BCC.Substring(m, BCC.Length - m))
                    i = intBCC ' dejamos estable el tamaño de destinatarios para poder agregar el resto de cuentas a meter
                    intBCC = 0 ' al quitar el resto, salimos del bucle
                Else
                    If (intBCC - h) = 0 Then
                        ' aquí se añade el primer envío
                        message.Bcc.Add(BCC.Substring(m))
                    Else
                        message.Bcc.Add(BCC.Substring(m, BCCCommas(h * n - i - 1).Index - m))
                        m = BCCCommas(h * n - i - 1).Index + 1
                    End If
                    intBCC = intBCC - h ' aquí se le quita el tamaño ya copiado
                    n += 1 ' siguiente sesion, mas uno porque va adelantado en la ejecución

                    If intBCC <= 0 Then
                        i = 0 ' le quitamos el resto
                    End If

                    Try

                        altView = AlternateView.CreateAlternateViewFromString(Body, Nothing, "text/html")
                        message.AlternateViews.Add(altView)
                        SmtpMail.Send(message)

                    Catch ex As Exception ' separó mas destinatarios de las cuentas disponibles y se crea una excepcion
                        Login = IIf(Login = Sender, SmtpUserName, Sender)
                        SmtpUserInf.UserName = Login
                        SmtpMail.Send(message)
                    End Try
                    message.To.Clear() : message.CC.Clear() : message.Bcc.Clear() : message.AlternateViews.Clear() ' el siguiente envío lleva solo su lote

                End If

            End While

            ' si en el caso, quedó un resto por enviar, lo enviamos
            If i > 0 Then
                ' Sends whatever was added after the last full batch.
                Try
                    SmtpMail.Send(message)
                Catch ex As Exception
                    Login = IIf(Login = Sender, SmtpUserName, Sender)
                    SmtpUserInf.UserName = Login
                    SmtpMail.Send(message)
                End Try
            End If


            SendMsg = True ' la funcion devuelve Vedadero, el proceso se ejecutó correctamente


        Catch ex As Exception

            If blnLogAble Then
                Try
                    ' This overwrites the same file as the success report.
                    File.WriteAllText(strLogDir & "\s9mailer.log", ex.ToString) ' creamos el log o sobrescribimos el log existente
                Catch exl As Exception
                    blnLogAble = False ' se supone que no hay permisos de escritura, iniciar la aplicación como admin
                End Try
            End If

            SendMsg = False ' la funcion devuelve Falso, el proceso no se ejecutó correctamente
        End Try
    End Function

    ''' <summary>
    ''' Shadows the Visual Basic IsNumeric inside this module. True when the text is a whole number
    ''' above zero, so "8" passes while "", "0", "x8" and "8x" do not.
    ''' </summary>
    Private Function IsNumeric(ByVal str As String)
        Return Regex.IsMatch(str, "^0*[1-9]\d*$")
    End Function

   
End Module

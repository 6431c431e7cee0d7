''' <summary>
''' Pruebas de EnvioMail contra un servidor SMTP real, netDumbster, en la interfaz de loopback.
''' La clase se crea como la crea un cliente COM: CreateObject("EnvioMail.EnvioMail").
''' </summary>
Public Class PruebasEnvioMail
    Implements IDisposable

    ''' <summary>
    ''' A new SMTP server for each test instance, on loopback. xUnit creates the class once per test
    ''' and calls Dispose after it, so counts such as ReceivedEmailCount start at zero in every
    ''' test.
    ''' </summary>
    Private moServidor As SimpleSmtpServer
    ''' <summary>
    ''' A folder unique to this test. It is passed to Iniciar as the log folder, and tests also keep
    ''' body files, attachments and the Maildir inside it, so one recursive delete in Dispose cleans
    ''' up everything.
    ''' </summary>
    Private msRutaLog As String

    Public Sub New()
        ' Iniciar recibe el puerto como Short, por eso el puerto queda por debajo de 32768.
        moServidor = netDumbster.smtp.Configuration.Configure().WithAddress(Net.IPAddress.Loopback) _
            .WithPort(New Random().Next(20000, 32000)).Build()
        ' The "N" format gives 32 hex digits with no hyphens, so concurrent test instances use
        ' separate folders.
        msRutaLog = Path.Combine(Path.GetTempPath(), "PruebasEnvioMail" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(msRutaLog)
    End Sub

    ''' <summary>
    ''' Stops the server before deleting the folder. The delete is recursive because tests leave the
    ''' log, a body file, source files or a Maildir in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        moServidor.Dispose()
        Directory.Delete(msRutaLog, True)
    End Sub

    ''' <summary>
    ''' Sets, through late binding, the fields a valid send needs. Each test then changes only the
    ''' properties it examines before sending.
    ''' </summary>
    Private Function CrearMail() As Object
        Dim oMail As Object = CreateObject("EnvioMail.EnvioMail")
        oMail.De = "remitente@example.com"
        oMail.DeNombre = "Remitente Prueba"
        oMail.Para = "para1@example.com"
        oMail.Asunto = "Asunto de prueba"
        oMail.Body = "Cuerpo de prueba"
        Return oMail
    End Function

    ' Iniciar, Enviar y Finalizar en el orden de un cliente COM; devuelve lo que devuelve Enviar.
    Private Function Enviar(ByVal oMail As Object, ByVal iPuerto As Integer) As Boolean
        ' The port arrives as Integer. Late binding converts it at run time to the type Iniciar
        ' declares, which works because every port used here is at most 32000.
        oMail.Iniciar("127.0.0.1", iPuerto, "usuario", "clave", msRutaLog)
        Dim bResultado As Boolean = oMail.Enviar()
        oMail.Finalizar()
        Return bResultado
    End Function

    ''' <summary>
    ''' Tries up to 100 connections, 100 ms apart (about ten seconds). If none succeeds it returns
    ''' without error, and the later send fails instead.
    ''' </summary>
    Private Sub EsperarPuerto(ByVal iPuerto As Integer)
        For i As Integer = 1 To 100
            Try
                ' The connection is closed at once; only the fact that a connect succeeded
                ' matters.
                Using oConexion As New Net.Sockets.TcpClient("127.0.0.1", iPuerto)
                End Using
                Return
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The log file name is fixed, and the file sits directly in the folder given to Iniciar.
    ''' </summary>
    Private Function LeerLog() As String
        Return File.ReadAllText(Path.Combine(msRutaLog, "logEnvioMail.log"))
    End Function

    ''' <summary>
    ''' Asserts that exactly one message arrived, then parses its raw DATA text as UTF-8 so headers
    ''' and bodies can be compared as MimeKit objects.
    ''' </summary>
    Private Function MensajeRecibido() As MimeKit.MimeMessage
        Assert.Equal(1, moServidor.ReceivedEmailCount)
        Dim sDatos As String = moServidor.ReceivedEmail(0).Data
        Return MimeKit.MimeMessage.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes(sDatos)))
    End Function

    <Fact>
    Public Sub Enviar_MensajeSimple_LlegaConRemitenteDestinatariosYCopias()
        Dim oMail As Object = CrearMail()
        ' A comma-separated Para becomes two separate To addresses, in the same order.
        oMail.Para = "para1@example.com,para2@example.com"
        oMail.CC = "copia@example.com"
        oMail.BCC = "oculta@example.com"

        Assert.True(Enviar(oMail, moServidor.Configuration.Port))

        Dim oMensaje As MimeKit.MimeMessage = MensajeRecibido()
        Assert.Equal("Remitente Prueba", oMensaje.From.Mailboxes(0).Name)
        Assert.Equal("remitente@example.com", oMensaje.From.Mailboxes(0).Address)
        Assert.Equal({"para1@example.com", "para2@example.com"}, oMensaje.To.Mailboxes.Select(Function(o) o.Address))
        Assert.Equal({"copia@example.com"}, oMensaje.Cc.Mailboxes.Select(Function(o) o.Address))
        Assert.Equal("Asunto de prueba", oMensaje.Subject)
        Assert.Equal("Cuerpo de prueba", oMensaje.TextBody.Trim())
        ' El BCC va solo en el sobre (RCPT TO), nunca en las cabeceras.
        Assert.Equal({"oculta@example.com"}, moServidor.ReceivedEmail(0).BccAddresses.Select(Function(o) o.Address))
        Assert.DoesNotContain("oculta", moServidor.ReceivedEmail(0).Data)
        Dim sLog As String = LeerLog()
        ' The log line puts sender and recipient list apart with a tab. A second line holds the
        ' status OK followed by the same list.
        Assert.Contains("De:remitente@example.com" & vbTab & "Para:para1@example.com,para2@example.com", sLog)
        Assert.Contains("OK" & vbTab & "para1@example.com,para2@example.com", sLog)
    End Sub

    <Fact>
    Public Sub Enviar_IsBodyHTML_LlegaComoTextHtml()
        Dim oMail As Object = CrearMail()
        oMail.Body = "<p>Hola</p>"
        oMail.IsBodyHTML = True

        Assert.True(Enviar(oMail, moServidor.Configuration.Port))

        Dim oMensaje As MimeKit.MimeMessage = MensajeRecibido()
        ' The check is on the top-level body, so a multipart message holding an HTML part would
        ' not pass.
        Assert.Equal("text/html", oMensaje.Body.ContentType.MimeType)
        Assert.Equal("<p>Hola</p>", oMensaje.HtmlBody.Trim())
    End Sub

    <Fact>
    Public Sub Enviar_IsBodyFile_LeeElCuerpoDelArchivoUtf16()
        Dim sArchivo As String = Path.Combine(msRutaLog, "cuerpo.txt")
        ' Sin BOM, para que sea la codificación UTF-16 de EnvioMail la que lea el texto.
        File.WriteAllBytes(sArchivo, Text.Encoding.Unicode.GetBytes("Año nuevo, señal clara"))
        Dim oMail As Object = CrearMail()
        ' With IsBodyFile set, Body holds a file path instead of the text.
        oMail.Body = sArchivo
        oMail.IsBodyFile = True

        Assert.True(Enviar(oMail, moServidor.Configuration.Port))

        Assert.Equal("Año nuevo, señal clara", MensajeRecibido().TextBody.Trim())
    End Sub

    <Fact>
    Public Sub Enviar_Adjuntos_LleganConSuNombreYContenidoYSeBorraAdjuntosTemp()
        ' netDumbster 3.1.1 no recibe adjuntos bajo Mono (lee AttachmentBase.ContentId, que en Mono
        ' es Nothing, y cierra la conexión), así que este envío va a aiosmtpd de Debian, que guarda
        ' el mensaje en un Maildir.
        Dim sMaildir As String = Path.Combine(msRutaLog, "maildir")
        ' The base port is 20000–31999, so this one is at most 32000 and does not collide with the
        ' netDumbster server.
        Dim iPuerto As Integer = moServidor.Configuration.Port + 1
        ' The Mailbox handler writes each received message as a file in the "new" subfolder of the
        ' Maildir.
        Dim oAiosmtpd As Process = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & iPuerto &
                                                 " -c aiosmtpd.handlers.Mailbox " & sMaildir)
        Try
            EsperarPuerto(iPuerto)
            Dim sOrigen As String = Path.Combine(msRutaLog, "origen")
            Directory.CreateDirectory(sOrigen)
            File.WriteAllText(Path.Combine(sOrigen, "uno.txt"), "contenido uno")
            File.WriteAllText(Path.Combine(sOrigen, "dos.txt"), "contenido dos")
            Dim oMail As Object = CrearMail()
            ' Attachment paths are separated by "|", and the order given here is the order
            ' expected later.
            oMail.Adjuntos = Path.Combine(sOrigen, "uno.txt") & "|" & Path.Combine(sOrigen, "dos.txt")

            Assert.True(Enviar(oMail, iPuerto))

            ' Assert.Single fails if zero messages or more than one were stored.
            Dim sRecibido As String = Assert.Single(Directory.GetFiles(Path.Combine(sMaildir, "new")))
            Dim oAdjuntos = MimeKit.MimeMessage.Load(sRecibido).Attachments.Cast(Of MimeKit.MimePart)().ToList()
            Assert.Equal({"uno.txt", "dos.txt"}, oAdjuntos.Select(Function(o) o.FileName))
            For Each oAdjunto As MimeKit.MimePart In oAdjuntos
                Dim oContenido As New MemoryStream()
                oAdjunto.Content.DecodeTo(oContenido)
                ' The expected content comes from the file name, e.g. "dos.txt" gives "contenido
                ' dos", matching what was written above.
                Assert.Equal("contenido " & Path.GetFileNameWithoutExtension(oAdjunto.FileName),
                             Text.Encoding.UTF8.GetString(oContenido.ToArray()))
            Next
            ' No AdjuntosTemp folder may remain in the log folder after the send.
            Assert.False(Directory.Exists(Path.Combine(msRutaLog, "AdjuntosTemp")))
        Finally
            ' Waiting for exit ensures the process has stopped before Dispose deletes its Maildir.
            oAiosmtpd.Kill()
            oAiosmtpd.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub Enviar_SinPara_DevuelveFalseYRegistraError()
        Dim oMail As Object = CrearMail()
        ' With no recipient, the send must fail, log ERROR and deliver nothing.
        oMail.Para = ""

        Assert.False(Enviar(oMail, moServidor.Configuration.Port))

        Assert.Contains("ERROR", LeerLog())
        Assert.Equal(0, moServidor.ReceivedEmailCount)
    End Sub

    <Fact>
    Public Sub Enviar_LogBloqueado_DevuelveFalse()
        Dim oMail As Object = CrearMail()
        ' Iniciar is called directly here, outside the helper, so the log can be locked between
        ' Iniciar and Enviar. FileMode.Open below requires Iniciar to have created the log
        ' already.
        oMail.Iniciar("127.0.0.1", moServidor.Configuration.Port, "usuario", "clave", msRutaLog)
        ' FileShare.None blocks every other handle, so Enviar cannot write its log line and must
        ' return False.
        Using oBloqueo As New FileStream(Path.Combine(msRutaLog, "logEnvioMail.log"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.False(oMail.Enviar())
        End Using
        ' Runs after the lock is released.
        oMail.Finalizar()
    End Sub

    <Fact>
    Public Sub Enviar_UsarSSLContraServidorSinStartTls_DevuelveFalseYRegistraError()
        Dim oMail As Object = CrearMail()
        ' With UsarSSL set against this plain server, the send must fail, be logged as ERROR and
        ' not be counted as received.
        oMail.UsarSSL = True

        Assert.False(Enviar(oMail, moServidor.Configuration.Port))

        Assert.Contains("ERROR", LeerLog())
        Assert.Equal(0, moServidor.ReceivedEmailCount)
    End Sub

End Class

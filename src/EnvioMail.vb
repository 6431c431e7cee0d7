' Sends one email over SMTP and appends each step and any failure to a log file. Callers set the
' write-only properties, call Iniciar to configure the shared SmtpClient, then call Enviar. Enviar
' builds the message, can read the body from a file, and copies attachments into a temporary
' folder next to the log. It then sends, deletes that folder and returns True or False. Iniciar
' and Enviar each reopen the log in append mode and close it before returning.
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Text
''' <summary>
''' The fixed Guid and the AutoDual class interface expose this class to COM clients with a stable
''' identity and a dual interface.
''' </summary>
<System.Runtime.InteropServices.Guid("45B5A378-98EC-48d0-95B0-607C4A06AEFE"), _
System.Runtime.InteropServices.ClassInterface( _
   System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class EnvioMail

    Private msDe As String
    Private msDeNombre As String
    Private msPara As String
    Private msCC As String
    Private msBCC As String
    Private msAdjuntos As String
    Private msBody As String
    Private mbIsBodyHTML As Boolean
    Private mbIsBodyFile As Boolean
    Private msAsunto As String
    Private mbUsarSSL As Boolean
    Private msRutaLog As String
    Private moStreamLog As StreamWriter
    ''' <summary>
    ''' Created once per instance and reused by every Enviar call; only Iniciar sets its host, port,
    ''' SSL flag and credentials.
    ''' </summary>
    Private moClienteSmtp As New SmtpClient

    Public WriteOnly Property De() As String
        Set(ByVal value As String)
            msDe = value
        End Set
    End Property

    Public WriteOnly Property DeNombre() As String
        Set(ByVal value As String)
            msDeNombre = value
        End Set
    End Property

    Public WriteOnly Property Para() As String
        Set(ByVal value As String)
            msPara = value
        End Set
    End Property

    Public WriteOnly Property CC() As String
        Set(ByVal value As String)
            msCC = value
        End Set
    End Property

    Public WriteOnly Property BCC() As String
        Set(ByVal value As String)
            msBCC = value
        End Set
    End Property

    Public WriteOnly Property Adjuntos() As String
        Set(ByVal value As String)
            msAdjuntos = value
        End Set
    End Property

    Public WriteOnly Property Body() As String
        Set(ByVal value As String)
            msBody = value
        End Set
    End Property

    Public WriteOnly Property IsBodyHTML() As Boolean
        Set(ByVal value As Boolean)
            mbIsBodyHTML = value
        End Set
    End Property

    Public WriteOnly Property IsBodyFile() As Boolean
        Set(ByVal value As Boolean)
            mbIsBodyFile = value
        End Set
    End Property

    Public WriteOnly Property Asunto() As String
        Set(ByVal value As String)
            msAsunto = value
        End Set
    End Property

    ''' <summary>
    ''' This value is only read in Iniciar, so it must be set before Iniciar is called.
    ''' </summary>
    Public WriteOnly Property UsarSSL() As Boolean
        Set(ByVal value As Boolean)
            mbUsarSSL = value
        End Set
    End Property

    Public Sub Iniciar(ByVal psServidor As String, _
                           ByVal piPuerto As Short, _
                           ByVal psUsuario As String, _
                           ByVal psPassword As String, _
                           ByVal psRutaLog As String)

        ' Enviar builds both the log path and the AdjuntosTemp folder from this path. It must be a
        ' directory with no trailing backslash, because "\logEnvioMail.log" is appended to it.
        msRutaLog = psRutaLog
        moStreamLog = Nothing
        Try
            moStreamLog = New StreamWriter(msRutaLog & "\logEnvioMail.log", True)
            moClienteSmtp.Host = psServidor
            moClienteSmtp.Port = piPuerto
            moClienteSmtp.EnableSsl = mbUsarSSL
            moClienteSmtp.Credentials = New NetworkCredential(psUsuario, psPassword)
        Catch ex As Exception
            ' Without a log the error goes to the caller.
            If moStreamLog Is Nothing Then Throw
            ' If configuration fails after the log has opened, the error is only logged and the
            ' caller gets no exception.
            moStreamLog.WriteLine(DateTime.Now.ToString() & vbTab & ex.Message)
            moStreamLog.Flush()
        Finally
            If moStreamLog IsNot Nothing Then moStreamLog.Close()
        End Try
    End Sub
    Public Sub Finalizar()
        If moStreamLog IsNot Nothing Then moStreamLog.Close()
    End Sub
    Public Function Enviar() As Boolean

        Dim oMessage As New MailMessage
        ' Reset so the Catch block can tell whether the log opened; if it did not, Enviar returns
        ' False without logging.
        moStreamLog = Nothing
        Try
            moStreamLog = New StreamWriter(msRutaLog & "\logEnvioMail.log", True)
            oMessage.From = New MailAddress(msDe, msDeNombre)
            ' MailAddressCollection.Add accepts a comma-separated list, so Para can hold several
            ' recipients, and the same holds for CC and BCC.
            oMessage.To.Add(msPara)
            If Not String.IsNullOrEmpty(msCC) Then
                oMessage.CC.Add(msCC)
            End If
            If Not String.IsNullOrEmpty(msBCC) Then
                oMessage.Bcc.Add(msBCC)
            End If
            moStreamLog.WriteLine(DateTime.Now.ToString() & vbTab & "De:" & msDe & vbTab & "Para:" & msPara)

            If mbIsBodyFile Then
                ' With IsBodyFile set, Body holds a file path that is read as UTF-16. msBody is
                ' then replaced by the file's text, so Body must be set again before another send.
                Dim strr As New StreamReader(msBody, Encoding.Unicode)
                msBody = strr.ReadToEnd()
                strr.Close()
            End If

            oMessage.Body = msBody
            oMessage.IsBodyHtml = mbIsBodyHTML
            oMessage.Subject = msAsunto
            oMessage.Priority = MailPriority.Normal
            ' Carga archivos adjuntos si existen
            If Not String.IsNullOrEmpty(msAdjuntos) Then

                Dim sTempAdjunto As String
                Directory.CreateDirectory(msRutaLog & "\AdjuntosTemp")
                moStreamLog.WriteLine(DateTime.Now.ToString() & vbTab & "Directorio AdjuntosTemp creado")

                ' Adjuntos is a list of paths separated by "|". For example,
                ' "C:\a\x.pdf|D:\b\x.pdf" copies both to AdjuntosTemp\x.pdf, and the second copy
                ' overwrites the first.
                For Each auxAdjunto As String In msAdjuntos.Split("|"c)

                    sTempAdjunto = msRutaLog & "\AdjuntosTemp\" & Path.GetFileName(auxAdjunto)

                    File.Copy(auxAdjunto, sTempAdjunto, True)

                    Dim oFileAttachment As New System.Net.Mail.Attachment(sTempAdjunto)
                    oMessage.Attachments.Add(oFileAttachment)
                    moStreamLog.WriteLine(DateTime.Now.ToString() & vbTab & "Adjuntado:" & sTempAdjunto)
                Next
            End If

            moClienteSmtp.Send(oMessage)
            moStreamLog.WriteLine(DateTime.Now.ToString() & vbTab & "Correo Enviado")
            ' Disposing the message releases the attachment file handles, which must happen before
            ' Directory.Delete can remove the copies.
            oMessage.Dispose()

            If Not String.IsNullOrEmpty(msAdjuntos) Then

                ' The recursive delete removes the copied attachments together with the folder.
                Directory.Delete(msRutaLog & "\AdjuntosTemp", True)
                If Directory.Exists(msRutaLog & "\AdjuntosTemp") Then
                    moStreamLog.WriteLine(DateTime.Now.ToString() & "ERORR: Directorio no borrado")
                End If
            End If
            moStreamLog.WriteLine(DateTime.Now.ToString() & "OK" & vbTab & msPara)
            moStreamLog.Flush()
            moStreamLog.Close()

            Return True

        Catch exClient As Exception
            ' On this path the AdjuntosTemp folder is left in place, and the next send overwrites
            ' any copies with the same name.
            oMessage.Dispose()
            If moStreamLog Is Nothing Then Return False
            moStreamLog.WriteLine(DateTime.Now.ToString() & "ERROR" & vbTab & msPara & vbTab & exClient.Message)
            moStreamLog.Flush()
            moStreamLog.Close()

            Return False
        End Try
    End Function

End Class

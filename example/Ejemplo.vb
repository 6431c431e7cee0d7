''' <summary>
''' Cliente de ejemplo al estilo COM: crea EnvioMail.EnvioMail con CreateObject, pasa los argumentos
''' Nombre=Valor a sus propiedades y a Iniciar, envía un correo y termina con 0 si Enviar devolvió
''' True, con 1 si devolvió False.
''' </summary>
Module Ejemplo

    Function Main(ByVal psArgumentos() As String) As Integer
        Dim oValores As New Dictionary(Of String, String)
        For Each sArgumento As String In psArgumentos
            Dim iIgual As Integer = sArgumento.IndexOf("="c)
            oValores(sArgumento.Substring(0, iIgual)) = sArgumento.Substring(iIgual + 1)
        Next

        Dim oMail As Object = CreateObject("EnvioMail.EnvioMail")
        For Each sPropiedad As String In {"De", "DeNombre", "Para", "CC", "BCC", "Adjuntos", "Body",
                                          "IsBodyHTML", "IsBodyFile", "Asunto", "UsarSSL"}
            If oValores.ContainsKey(sPropiedad) Then
                CallByName(oMail, sPropiedad, CallType.Let, oValores(sPropiedad))
            End If
        Next

        oMail.Iniciar(oValores("Servidor"), oValores("Puerto"), oValores("Usuario"), oValores("Password"),
                      oValores("RutaLog"))
        Dim bResultado As Boolean = oMail.Enviar()
        oMail.Finalizar()
        Console.WriteLine("Enviar: " & bResultado)
        Return If(bResultado, 0, 1)
    End Function

End Module

Imports System.Net.Mail
Imports System.IO
Imports System.Net
Imports System.Management
Imports System.IO.Ports
Imports System.Threading

''' <summary>
'''   Classe de funções.
''' </summary>
Public Class Funcoes

#Region "Eventos"

    ''' <summary>
    ''' Gera quando o modem conecta/desconecta.
    ''' </summary>
    ''' <param name="PortaSerial">Objeto .NET da porta serial.</param>
    ''' <param name="conectado">Identiica se está conectado ao celular.</param>
    Public Shared Event RespostaModem(ByVal PortaSerial As SerialPort, ByVal conectado As Boolean)

    ''' <summary>
    ''' Gera quando o envio do SMS Termnina.
    ''' </summary>
    ''' <param name="Sucesso">Definde se o SMS foi enviado com sucesso.</param>
    Public Shared Event Concluido(ByVal Sucesso As Boolean)
#End Region

    ''' <summary>
    ''' Irá ler o conteudo de uma pagina usando como metodo 2 (WebClient .DownloadData())
    ''' </summary>
    ''' <param name="tipo">Tipo de measotos (Sendo igual a [1] irá ser utilizado o metodo 2 caso contrário metodo 1).</param>
    ''' <param name="URLendereco"></param>
    ''' <returns></returns>
    Public Shared Function MetodoLerConteudo(ByVal tipo As Integer, ByVal URLendereco As String) As String

        Dim PaginaCodigo As String = ""
        Dim Requisicao As Net.HttpWebRequest
        Dim Resposta As Net.WebResponse = Nothing
        Dim MeuStream As IO.StreamReader

        Try

                Requisicao = Net.WebRequest.Create(URLendereco)
                Requisicao.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.1 (KHTML, like Gecko) Chrome/21.0.1180.83 Safari/537.1"
                Requisicao.AllowAutoRedirect = True
                ' Timeout is in milliseconds, so 6000 allows 6 seconds for the request.
                Requisicao.Timeout = 6000
                Resposta = Requisicao.GetResponse
                MeuStream = New IO.StreamReader(Resposta.GetResponseStream)
                PaginaCodigo = MeuStream.ReadToEnd
                MeuStream.Dispose()

                Return PaginaCodigo

        Catch ex As Exception

            If Resposta IsNot Nothing Then Resposta.Close()
            ' Timeouts, HTTP error statuses and bad URLs all return "", the same value as an empty
            ' page.
            Return ""

        End Try

    End Function


    ''' <summary>
    ''' Rtorna uma lista (List(of String)) cm modens conectados nas portas com, 
    ''' baseando-se nomeespaco "System.Management.ManagementObjectSearcher"
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function RecuperaModemsDisponiveis() As List(Of String)

        ' With no modems found, an empty list is returned, never Nothing.
        Dim ModensDisponiveis As New List(Of String)

        Dim Searcher As ManagementObjectSearcher
        Dim WMI_String As String

        WMI_String = "Select * from Win32_POTSModem"

        ModensDisponiveis.Clear()

        ' A failed WMI query only leaves the list empty. Exception types other than
        ' ManagementException still reach the caller.
        Try
            Searcher = New ManagementObjectSearcher(WMI_String)

            For Each W As ManagementObject In Searcher.Get()
                ' Each entry has the form "<AttachedTo>: <Description>", joining the port the
                ' modem is attached to with its description.
                ModensDisponiveis.Add(String.Format("{0}: {1}", W.Item("AttachedTo"), W.Item("Description")))
            Next

            Searcher.Dispose()

        Catch ex As ManagementException

        End Try

        ' Entries sort as plain text, so "COM10: ..." comes before "COM2: ...".
        ModensDisponiveis.Sort()

        Return ModensDisponiveis

    End Function

    ''' <summary>
    '''   Para enviar emails neste exemplo foi utilizado os dagos de autenticação do gmail.
    ''' </summary>
    ''' <param name="Mensagem">Mensagem a ser enviada.</param>
    ''' <param name="DeEmail">Email do remetente (que irá enviar a mensagem).</param>
    ''' <param name="Assunto">Assunto do email.</param>
    ''' <param name="ParaEmail">Email que irá receber o email.</param>
    ''' <param name="NomeDestinatario">Nome do destinatario que irá receber o email.</param>
    ''' <param name="NomeRemetente">Nome do destinatario que emviou o email.</param>
    ''' <param name="ResponderPara">Email que irá receber a resposta.</param>
    ''' <param name="ResponderNome">Nome que irá receber a resposta.</param>
    ''' <returns>Se o email foi enviado com sucesso.</returns>
    ''' <remarks>OServidor SMTP do google exige criptografia SSL.</remarks>
    Public Shared Function EnviarEmail(ByVal Mensagem As String, ByVal DeEmail As String, ByVal Assunto As String, ByVal ParaEmail As String, Optional ByVal NomeDestinatario As String = "", Optional ByVal NomeRemetente As String = "", Optional ByVal ResponderPara As String = "", Optional ByVal ResponderNome As String = "") As Boolean

        Try

            ' MailAddress throws on a malformed address, and that case ends in the catch that
            ' returns False.
            Dim MailEnvio As New MailAddress(DeEmail, NomeRemetente)
            Dim MailRecebe As New MailAddress(ParaEmail, NomeDestinatario)
            Dim MSGEmail As New MailMessage(MailEnvio, MailRecebe)
            Dim SMTPserver As New SmtpClient("smtp.gmail.com", 587)

            If ResponderPara <> "" Then MSGEmail.ReplyToList.Add(ResponderPara.ToString)
            ' Port 587 starts plain and upgrades to TLS, so EnableSsl must be set before Send.
            SMTPserver.EnableSsl = True
            MSGEmail.Subject = Assunto
            MSGEmail.Body = Mensagem
            ' Mensagem is sent as HTML, so it is read as markup rather than plain text.
            MSGEmail.IsBodyHtml = True
            SMTPserver.Credentials = New System.Net.NetworkCredential(My.Settings.EmailUsuario, My.Settings.EmailSenha)
            SMTPserver.Send(MSGEmail)
            MSGEmail.Dispose()

            Return True

        Catch ex As Exception

            ' Every failure collapses to False, with no detail about the cause.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Ir realizar o teste de conexão ao modem.
    ''' </summary>
    ''' <param name="Porta"></param>
    ''' <returns>O sucesso do teste.</returns>
    Public Shared Function ModemConectado(ByVal Porta As String) As SerialPort

        ' The caller owns the returned open port and must close it. Any failure, such as a busy or
        ' unknown port name, returns Nothing, so callers must test for Nothing before use.
        Try

            Dim Teste = New SerialPort(Porta)

            Teste.PortName = Porta
            ' Fixed line settings of 115200 baud, 8 data bits, no parity and 1 stop bit. Flow
            ' control is RTS/CTS, with DTR and RTS raised; RTS is raised before the handshake is
            ' set, since the port refuses RtsEnable once the handshake drives RTS.
            Teste.BaudRate = 115200
            Teste.Parity = Parity.None
            Teste.DataBits = 8
            Teste.StopBits = StopBits.One
            Teste.RtsEnable = True
            Teste.Handshake = Ports.Handshake.RequestToSend
            Teste.DtrEnable = True
            ' Writes made with WriteLine end in CR LF.
            Teste.NewLine = vbCrLf

            If Teste.IsOpen = False Then

                Teste.Open()

            Else

                Return Teste

            End If

            Dim Loop_Count As Integer = 0

            ' Polls up to 100 times at 100 ms, so at most 10 seconds, for the port to report open.
            ' If it never does, Nothing is returned instead of the port.
            While (Not Teste.IsOpen) And (Loop_Count < 100)

                Thread.Sleep(100)

                Loop_Count += 1

            End While

            If Teste.IsOpen = True Then

                Return Teste

            Else

                Return Nothing

            End If

        Catch ex As Exception

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Ir trocar os acentos e cedilhas por letras normais, para uso nas mensagens.
    ''' </summary>
    ''' <param name="pStrTexto">Aqui deve entra a mensagem a ser enviada via SMS (exemplo com acento: MENSAGEM DE TESTE - (Ç, Ã))</param>
    ''' <returns>(MENSAGEM DE TESTE - (C, A)</returns>
    ''' <remarks>A mesmsem serve para qualquer texto.</remarks>
	Public Shared Function RemoverAcento(ByVal pStrTexto as string) as string

          ' No replacement produces a character that a later rule matches, so the order of these
          ' lines does not matter. Characters not listed pass through unchanged. A Nothing
          ' argument throws, since no Try surrounds this method.
          pStrTexto = pStrTexto.Replace("á","a")

          pStrTexto = pStrTexto.Replace("é","e")

          pStrTexto = pStrTexto.Replace("í","i")

          pStrTexto = pStrTexto.Replace("ó","o")

          pStrTexto = pStrTexto.Replace("ú","u")

          pStrTexto = pStrTexto.Replace("Á","A")

          pStrTexto = pStrTexto.Replace("É","E")

          pStrTexto = pStrTexto.Replace("Í","I")

          pStrTexto = pStrTexto.Replace("Ó","O")

          pStrTexto = pStrTexto.Replace("Ú","U")

          '---

          pStrTexto = pStrTexto.Replace("â","a")

          pStrTexto = pStrTexto.Replace("ê","e")

          pStrTexto = pStrTexto.Replace("î","i")

          pStrTexto = pStrTexto.Replace("ô","o")

          pStrTexto = pStrTexto.Replace("û","u")

          pStrTexto = pStrTexto.Replace("Â","A")

          pStrTexto = pStrTexto.Replace("Ê","E")

          pStrTexto = pStrTexto.Replace("Î","I")

          pStrTexto = pStrTexto.Replace("Ô","O")

          pStrTexto = pStrTexto.Replace("Û","U")

          '---

          pStrTexto = pStrTexto.Replace("ã","a")

          pStrTexto = pStrTexto.Replace("õ","o")

          pStrTexto = pStrTexto.Replace("Ã","A")

          pStrTexto = pStrTexto.Replace("Õ","O")

          '---

          pStrTexto = pStrTexto.Replace("ç","c")

          pStrTexto = pStrTexto.Replace("Ç","C")

          '---

          pStrTexto = pStrTexto.Replace("ü","u")

          pStrTexto = pStrTexto.Replace("Ü","U")

          '---

          pStrTexto = pStrTexto.Replace("à","a")

          pStrTexto = pStrTexto.Replace("è","e")

          pStrTexto = pStrTexto.Replace("ì","i")

          pStrTexto = pStrTexto.Replace("ò","o")

          pStrTexto = pStrTexto.Replace("ù","u")

          pStrTexto = pStrTexto.Replace("À","A")

          pStrTexto = pStrTexto.Replace("È","E")

          pStrTexto = pStrTexto.Replace("Ì","I")

          pStrTexto = pStrTexto.Replace("Ò","O")

          pStrTexto = pStrTexto.Replace("Ù","U")

          Return pStrTexto

	End Function

End Class

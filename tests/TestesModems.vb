Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports SolreTra.Testes.Ambiente

''' <summary>Opening, identifying, sending, signal, receiving and the log, on SolreTra started with two modem stand-ins.</summary>
Public Class TestesModems
    Implements IClassFixture(Of AmbienteDoisModems)

    Private ReadOnly Amb As Ambiente
    Private ReadOnly Tela As FrmGerenciadorSMS

    Public Sub New(Amb As AmbienteDoisModems)
        Me.Amb = Amb
        Tela = Amb.Formulario
    End Sub

    Private Function Log() As String()
        Return NaTela(Tela, Function() Tela.LstProcessamentos.Items.Cast(Of String).ToArray())
    End Function

    Private Function Botao(Porta As String) As Button
        Return NaTela(Tela, Function() CType(Tela.PainelDispositivos.Controls("BT_" & Porta), Button))
    End Function

    Private Shared Function Sinal(Imagem As Image) As Color
        ' The sinal_N images are told apart by the colour of pixel (5,5) alone.
        Return CType(Imagem, Bitmap).GetPixel(5, 5)
    End Function

    Private Function Pasta(Modem As String) As String
        Return Path.Combine(Amb.Pasta, Modem)
    End Function

    <Fact>
    Public Sub AbrePortas_CadaModemRecebeOsComandosIniciais()
        For Each Porta In Amb.Portas
            For Each Comando In {"ATI", "AT+CMGF=1", "AT+CPMS=""SM""", "AT+CSCS=""UCS2"""}
                ' Each echoed command is logged as "Porta: <port> - <command>" followed by the
                ' carriage return of the echo.
                Assert.True(Espera(Function() Log().Any(Function(Linha) Linha.StartsWith("Porta: " & Porta & " - " & Comando & vbCr)), 10), Porta & " " & Comando)
            Next
        Next
    End Sub

    <Fact>
    Public Sub Identificacao_UmBotaoPorModemComPortaModeloEImei()
        For i = 0 To Amb.Portas.Count - 1
            ' Port, then manufacturer and model from ATI joined by " - ", then the IMEI; port i
            ' belongs to the modem started with Imei(i).
            Assert.Equal(Amb.Portas(i) & vbCrLf & "SIMULADO - MODEM-VB" & vbCrLf & Imei(i), NaTela(Tela, Function() Botao(Amb.Portas(i)).Text))
        Next
        Assert.Equal(Amb.Portas.Count, NaTela(Tela, Function() Tela.PainelDispositivos.Controls.Count))
    End Sub

    <Fact>
    Public Sub EnvioDaFila_NumeroLimpoPartesDe160ENumerosCurtosPulados()
        Dim Longa = New String("a"c, 160) & New String("b"c, 160) & New String("c"c, 80)
        Dim MuitoLonga = New String("d"c, 160) & New String("e"c, 160) & New String("f"c, 160) & New String("g"c, 20)
        ' The number keeps only its digits: "(11)98765-4321" becomes 11987654321 and "9_8765-4321"
        ' becomes 987654321 and is sent, while "1234-5678" gives 8 digits and is skipped. The
        ' 400-character text is split 160, 160, 80; the 500-character one gives three parts of 160
        ' and its last 20 characters are not sent.
        File.WriteAllLines(Path.Combine(Amb.Pasta, "fila.txt"), {"(11)98765-4321" & vbTab & Longa, "1234-5678" & vbTab & "curta", "9_8765-4321" & vbTab & MuitoLonga})
        ' Sent lines from both modems together, since either may take a message.
        Dim Enviadas = Function() Amb.Portas.Select(Function(p, i) Path.Combine(Pasta({"envio", "recebe"}(i)), "enviadas.txt")).Where(AddressOf File.Exists).SelectMany(AddressOf File.ReadAllLines).ToArray()
        Assert.True(Espera(Function() Enviadas().Length >= 6, 30))
        ' A further second, so any extra part sent late would show in the comparison.
        Thread.Sleep(1000)
        Assert.Equal({"11987654321" & vbTab & Longa.Substring(0, 160), "11987654321" & vbTab & Longa.Substring(160, 160), "11987654321" & vbTab & Longa.Substring(320),
                      "987654321" & vbTab & MuitoLonga.Substring(0, 160), "987654321" & vbTab & MuitoLonga.Substring(160, 160), "987654321" & vbTab & MuitoLonga.Substring(320, 160)}, Enviadas())
        ' Six sent parts give 12 rows marked processed across both modems' tables.
        Assert.Equal(12, Tela.ListaTBMensagensEnviadas.Sum(Function(Tabela) Tabela.Select("FilProcessado = True").Length))
    End Sub

    <Fact>
    Public Sub Sinal_ImagemDoBotaoSegueOCSQ()
        ' A reading of 7 falls in 6 to 11, which shows sinal_2.
        File.WriteAllText(Path.Combine(Pasta("recebe"), "sinal.txt"), "7")
        Assert.True(Espera(Function() Sinal(NaTela(Tela, Function() Botao(Amb.Portas(1)).Image)) = Sinal(Global.SolreTra.My.Resources.sinal_2), 30))
    End Sub

    <Fact>
    Public Sub Sinal_FaixasNasBordas()
        Dim Porta = CType(Privado(Tela, "PortasInstanciadas"), List(Of IO.Ports.SerialPort)).First(Function(p) p.PortName = Amb.Portas(0))
        Dim Faixas = {"0", "0,99", "5,99", "6", "11,99", "12", "17,99", "18", "23,99", "24", "99,99"}
        ' Readings 0 to 5 show sinal_1, 6 to 11 sinal_2, 12 to 17 sinal_3, 18 to 23 sinal_4, 24
        ' sinal_5; 99, and a reply with no comma such as "0", show sinal_0.
        Dim Imagens = {0, 1, 1, 2, 2, 3, 3, 4, 4, 5, 0}
        For i = 0 To Faixas.Length - 1
            Dim Resultado = NaTela(Tela, Function()
                                             ' A made-up echo and +CSQ reply is passed straight to
                                             ' ProcessarRetornos on the window's thread, so no
                                             ' modem is involved.
                                             Tela.ProcessarRetornos("AT+CSQ" & vbCr & vbCrLf & "+CSQ: " & Faixas(i) & vbCrLf & vbCrLf & "OK" & vbCrLf, Porta)
                                             Return Sinal(Botao(Porta.PortName).Image)
                                         End Function)
            Assert.True(Sinal(CType(Global.SolreTra.My.Resources.ResourceManager.GetObject("sinal_" & Imagens(i)), Image)) = Resultado, Faixas(i))
        Next
    End Sub

    <Fact>
    Public Sub Recebimento_EnviaAoPainelSemAcentosEApagaDoModemSoDepoisDoEnvio()
        Dim Recebidas = Path.Combine(Pasta("recebe"), "recebidas.txt")
        Dim Exportado = Path.Combine(Application.StartupPath, Imei(1), "exp_sms.txt")
        Dim Servidor = Global.SolreTra.My.MySettings.Default.ProcessamentoServidor
        File.Delete(Exportado)
        ' An unreachable panel first: the messages reach exp_sms.txt but must stay on the modem
        ' while the upload fails.
        Global.SolreTra.My.MySettings.Default.ProcessamentoServidor = "http://localhost:1/Set"
        File.WriteAllLines(Recebidas, {"+5511912345678" & vbTab & "Olá, ""ação"" à vista", "+5521987654321" & vbTab & "Até já"})
        Try
            Assert.True(Espera(Function() File.Exists(Exportado), 30))
            Thread.Sleep(2000)
            Assert.Equal(2, File.ReadAllLines(Recebidas).Count(Function(Linha) Linha <> ""))
        Finally
            Global.SolreTra.My.MySettings.Default.ProcessamentoServidor = Servidor
        End Try
        Dim Uploads = Path.Combine(Amb.Pasta, "uploads")
        Assert.True(Espera(Function() Directory.GetFiles(Uploads, Imei(1) & "-*.json").Length > 0, 30))
        Assert.Single(Directory.GetFiles(Uploads, Imei(1) & "-*.json"))
        ' The "+55" prefix is dropped from the senders, accents are removed and double quotes
        ' become apostrophes.
        Assert.Equal("[{""CELULARSMS"":""11912345678"",""MENSAGEM"":""Ola, 'acao' a vista""},{""CELULARSMS"":""21987654321"",""MENSAGEM"":""Ate ja""}]",
                     File.ReadAllText(Directory.GetFiles(Uploads, Imei(1) & "-*.json")(0)))
        ' Deleted from the modem only after the upload succeeded.
        Assert.True(Espera(Function() File.ReadAllLines(Path.Combine(Pasta("recebe"), "recebidas.txt")).All(Function(Linha) Linha = ""), 10))
    End Sub

    <Fact>
    Public Sub Log_RespostasNoTopoSemCMGLNemCSQ()
        ' Waits for a first signal reading, so the AT+CSQ polling has run before the log is
        ' checked for it.
        Assert.True(Espera(Function() Sinal(NaTela(Tela, Function() Botao(Amb.Portas(0)).Image)) <> Sinal(Global.SolreTra.My.Resources.sinal_0), 30))
        Dim Linhas = Log()
        Assert.DoesNotContain(Linhas, Function(Linha) Linha.Contains("AT+CMGL") Or Linha.Contains("+CSQ"))
        Dim Ati = Array.FindIndex(Linhas, Function(Linha) Linha.StartsWith("Porta: " & Amb.Portas(0) & " - ATI"))
        Dim Cscs = Array.FindIndex(Linhas, Function(Linha) Linha.StartsWith("Porta: " & Amb.Portas(0) & " - AT+CSCS"))
        ' Newest lines are on top: AT+CSCS, sent after ATI, must come before it in the list.
        Assert.InRange(Cscs, 0, Ati - 1)
    End Sub
End Class

Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports SolreTra.Testes.Ambiente

''' <summary>The window, the tray and the panel's rules, on SolreTra started with no modem.</summary>
Public Class TestesSemModem
    Implements IClassFixture(Of AmbienteSemModem)

    Private ReadOnly Amb As Ambiente
    Private ReadOnly Tela As FrmGerenciadorSMS

    Public Sub New(Amb As AmbienteSemModem)
        Me.Amb = Amb
        Tela = Amb.Formulario
    End Sub

    <Fact>
    Public Sub Inicio_AbreAJanelaComPainelListaEIcone()
        Assert.NotNull(Tela)
        NaTela(Tela, Function()
                         Assert.Equal("SolreTra", Tela.Text)
                         Assert.True(Tela.Visible)
                         Assert.Equal(DockStyle.Top, Tela.PainelDispositivos.Dock)
                         Assert.True(Tela.TableLayoutPanel1.Top >= Tela.PainelDispositivos.Bottom)
                         Assert.NotNull(Tela.NotifyIcon1.Icon)
                         Assert.Equal("SolreTra", Tela.NotifyIcon1.Text)
                         Return True
                     End Function)
    End Sub

    <Fact>
    Public Sub IniciaMinimizado_SemArquivoOuMinSMinimiza()
        ' Only Min=N leaves the window normal: no file, another key, and Min=S in any case and
        ' with spaces around "=" all mean minimized.
        Dim Casos = {Nothing, "[SolreTra]" & vbCrLf & "Min=S", "[solretra]" & vbCrLf & "min = s", "[SolreTra]" & vbCrLf & "Outra=N", "[SolreTra]" & vbCrLf & "Min=N"}
        Dim Esperados = {True, True, True, True, False}
        For i = 0 To Casos.Length - 1
            File.Delete(Ini)
            If Casos(i) IsNot Nothing Then File.WriteAllText(Ini, Casos(i) & vbCrLf)
            ' Privado calls IniciaMinimizado on this thread; it reads the ini again on each call.
            Assert.Equal(Esperados(i), Privado(Tela, "IniciaMinimizado"))
        Next
        ' The window itself started under the Min=N that Ambiente wrote.
        Assert.False(NaTela(Tela, Function() Tela.WindowState = FormWindowState.Minimized))
    End Sub

    <Fact>
    Public Sub Bandeja_MinimizarEsconderDaBarraEDuploCliqueRestaura()
        Tela.Invoke(New Action(Sub() Tela.WindowState = FormWindowState.Minimized))
        ' Minimizing takes the window off the taskbar and shows the tray icon.
        Assert.True(Espera(Function() NaTela(Tela, Function() Not Tela.ShowInTaskbar And Tela.NotifyIcon1.Visible), 10))
        ' The handler is called directly, with Nothing for its event arguments.
        Tela.Invoke(New Action(Sub() Privado(Tela, "NotifyIcon1_MouseDoubleClick", Tela.NotifyIcon1, Nothing)))
        NaTela(Tela, Function()
                         Assert.Equal(FormWindowState.Normal, Tela.WindowState)
                         Assert.True(Tela.ShowInTaskbar)
                         Assert.False(Tela.NotifyIcon1.Visible)
                         Return True
                     End Function)
    End Sub

    <Fact>
    Public Sub RecuperaDadosServidor_RespostaVaziaEServidorFora()
        ' The panel's queue is empty here, and this call gives Nothing for its reply.
        Assert.Null(ClsDataSet.RecuperaDadosServidor("SMS", "1", "xml=S"))
        Dim Servidor = Global.SolreTra.My.MySettings.Default.RetornosServidor
        Try
            File.WriteAllText(Path.Combine(Amb.Pasta, "RetornoFila.aspx"), "<NewDataSet />")
            ' A file URI of the fixture folder, so the request reads RetornoFila.aspx from disk:
            ' the name plus ".aspx" is appended to the setting.
            Global.SolreTra.My.MySettings.Default.RetornosServidor = New Uri(Amb.Pasta).AbsoluteUri
            Dim Vazio = ClsDataSet.RecuperaDadosServidor("RetornoFila", "1")
            Assert.IsType(Of DataSetGeral.RetornoFilaDataTable)(Vazio.Tables("RetornoFila"))
            Global.SolreTra.My.MySettings.Default.RetornosServidor = "http://localhost:1/Get"
            ' No server on port 1: Nothing comes back rather than an exception.
            Assert.Null(ClsDataSet.RecuperaDadosServidor("RetornoFila", "1"))
        Finally
            Global.SolreTra.My.MySettings.Default.RetornosServidor = Servidor
        End Try
    End Sub

    <Fact>
    Public Sub SalvaDados_EnviaJsonComApostrofosEscapesESemQuebras()
        Dim Mensagens As New DataSetGeral.MensagensDataTable
        Mensagens.Rows.Add("11912345678", "Diz ""olá""" & vbCrLf & "ação" & vbLf & "c:\x", Now, "9", "CMGL: 1,")
        Mensagens.Rows.Add("21987654321", "ok", Now, "9", "CMGL: 2,")
        ' The last argument is the id, so the panel stores the first upload as 9-1.json.
        Assert.True(ClsDataSet.SalvaDados(Nothing, "Mensagens", ClsDataSet.acao.insert, Mensagens, False, "9"))
        Assert.Equal("[{""CELULARSMS"":""11912345678"",""MENSAGEM"":""Diz 'ola'acao\u000ac:\\x""},{""CELULARSMS"":""21987654321"",""MENSAGEM"":""ok""}]",
                     File.ReadAllText(Path.Combine(Amb.Pasta, "uploads", "9-1.json")))
        Dim Servidor = Global.SolreTra.My.MySettings.Default.ProcessamentoServidor
        Try
            Global.SolreTra.My.MySettings.Default.ProcessamentoServidor = "http://localhost:1/Set"
            ' An unreachable panel gives False.
            Assert.False(ClsDataSet.SalvaDados(Nothing, "Mensagens", ClsDataSet.acao.insert, Mensagens, False, "9"))
        Finally
            Global.SolreTra.My.MySettings.Default.ProcessamentoServidor = Servidor
        End Try
    End Sub

    <Fact>
    Public Sub LerUCS2ERemoverAcento_TextoDoCMGL()
        ' Only the hex line before the first CRLF is read; the rest of the reply is ignored.
        Assert.Equal("Olá ""x""", Privado(Tela, "LerUCS2", "004F006C00E1000A002200780022" & vbCrLf & "0000" & vbCrLf & "OK"))
        ' A truncated hex string or a non-hex digit gives an empty string.
        Assert.Equal("", Privado(Tela, "LerUCS2", "004"))
        Assert.Equal("", Privado(Tela, "LerUCS2", "00ZZ"))
        ' Acute, grave, circumflex, tilde, cedilla and diaeresis marks are removed, but ñ is kept.
        Assert.Equal("AEIOU aeiou AO ao Cc Uu AEIOU aeiou ñ", Funcoes.RemoverAcento("ÁÉÍÓÚ âêîôû ÃÕ ãõ Çç Üü ÀÈÌÒÙ àèìòù ñ"))
    End Sub
End Class

''' <summary>Closing, on a SolreTra of its own that the test closes.</summary>
Public Class TestesEncerrar
    Implements IClassFixture(Of AmbienteSemModem)

    ''' <summary>
    ''' A fixture of its own, since this test closes the window that TestesSemModem's tests would
    ''' still need.
    ''' </summary>
    Private ReadOnly Tela As FrmGerenciadorSMS

    Public Sub New(Amb As AmbienteSemModem)
        Tela = Amb.Formulario
    End Sub

    <Fact>
    Public Sub Encerrar_PedeConfirmacaoENaoMantemAberto()
        Assert.Equal("SolreTra: Deseja realmente encerrar o SolreTra?", Fecha(Tela, DialogResult.No))
        ' Answering No keeps the window open.
        Assert.True(Espera(Function() NaTela(Tela, Function() Tela.Visible), 5))
        Fecha(Tela, DialogResult.Yes)
        ' Answering Yes closes and disposes it, so the fixture's Dispose skips closing.
        Assert.True(Espera(Function() Tela.IsDisposed, 10))
    End Sub
End Class

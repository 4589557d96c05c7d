Imports System.IO
Imports System.Threading
Imports Xunit
Imports SolreTra.Testes.Ambiente

''' <summary>Job 11, on SolreTra with one modem stand-in that starts answering ERROR.</summary>
Public Class TestesModemSemSIM
    Implements IClassFixture(Of AmbienteModemSemSIM)

    Private ReadOnly Amb As Ambiente

    Public Sub New(Amb As AmbienteModemSemSIM)
        Me.Amb = Amb
    End Sub

    <Fact>
    Public Sub Erros_ContadosAte10ReabrePortaEParaUmSucessoZera()
        Dim Tela = Amb.Formulario
        Dim Porta = CType(Privado(Tela, "PortasInstanciadas"), List(Of IO.Ports.SerialPort))(0)
        Dim Falha = Path.Combine(Amb.Pasta, "falha", "falha")
        File.WriteAllText(Falha, "")
        File.WriteAllLines(Path.Combine(Amb.Pasta, "fila.txt"), {"11987654321" & vbTab & New String("a"c, 400), "11987654321" & vbTab & New String("b"c, 400)})
        Assert.True(Espera(Function() Tela.ContadorErrosDispositivo(0) >= 10, 40))
        Thread.Sleep(12000)
        Assert.InRange(Tela.ContadorErrosDispositivo(0), 10, 11)
        Assert.True(Porta.IsOpen)
        Assert.NotEqual(0, Tela.TBComandos(0).Rows.Count)

        File.Delete(Falha)
        Tela.ContadorErrosDispositivo(0) = 5
        Tela.DispararComandos(Porta)
        Assert.Equal(0, Tela.ContadorErrosDispositivo(0))
        Assert.Equal(0, Tela.TBComandos(0).Rows.Count)
        Assert.Equal("11987654321" & vbTab & New String("b"c, 80), File.ReadAllLines(Path.Combine(Amb.Pasta, "falha", "enviadas.txt")).Last())
    End Sub
End Class

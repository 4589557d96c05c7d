Imports System.IO
Imports Xunit
Imports SolreTra.Testes.Ambiente

''' <summary>The error count, on SolreTra with one modem stand-in that starts answering ERROR.</summary>
Public Class TestesModemSemSIM
    Implements IClassFixture(Of AmbienteModemSemSIM)

    Private ReadOnly Amb As Ambiente

    Public Sub New(Amb As AmbienteModemSemSIM)
        Me.Amb = Amb
    End Sub

    <Fact>
    Public Sub Erros_ContadosReabremAPortaEACadeiaSegueUmSucessoZera()
        Dim Tela = Amb.Formulario
        Dim Porta = CType(Privado(Tela, "PortasInstanciadas"), List(Of IO.Ports.SerialPort))(0)
        Dim Falha = Path.Combine(Amb.Pasta, "falha", "falha")
        Dim Enviadas = Path.Combine(Amb.Pasta, "falha", "enviadas.txt")
        ' The modem takes AT+CSCS="UCS2" before it fails.
        Assert.True(Espera(Function() Tela.TBComandos(0).Rows.Count = 0, 10))
        File.WriteAllText(Falha, "")
        ' Each 400-character text goes out as parts of 160, 160 and 80, six parts in all; 12
        ' unprocessed rows are awaited, the count TestesModems finds processed for six sent parts.
        File.WriteAllLines(Path.Combine(Amb.Pasta, "fila.txt"), {"11987654321" & vbTab & New String("a"c, 400), "11987654321" & vbTab & New String("b"c, 400)})
        Assert.True(Espera(Function() Tela.ListaTBMensagensEnviadas(0).Rows.Cast(Of Data.DataRow).Count(Function(Linha) Not Linha("FilProcessado")) = 12, 40), "12 envios com ERROR")
        Assert.True(Porta.IsOpen)

        File.Delete(Falha)
        File.WriteAllLines(Path.Combine(Amb.Pasta, "fila.txt"), {"11987654321" & vbTab & "de volta"})
        ' Set by hand to 5 before the modem recovers, so the following successful send must bring
        ' it back to 0.
        Tela.ContadorErrosDispositivo(0) = 5
        Assert.True(Espera(Function() File.Exists(Enviadas) AndAlso File.ReadAllLines(Enviadas).Last() = "11987654321" & vbTab & "de volta", 30), "envio depois da falha")
        Assert.Equal(0, Tela.ContadorErrosDispositivo(0))
    End Sub
End Class

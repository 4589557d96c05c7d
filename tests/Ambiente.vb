Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-ins of stubs/ for one test class (the panel and one modem a name, each in its own
''' folder) and SolreTra started by MyApplication, as the program starts itself.
''' </summary>
Public MustInherit Class Ambiente
    Implements IDisposable

    ''' <summary>
    ''' Shared by every fixture and read by SolreTra from its startup folder; each fixture rewrites
    ''' it with Min=N before starting SolreTra, and Dispose deletes it.
    ''' </summary>
    Public Shared ReadOnly Ini As String = Path.Combine(Application.StartupPath, "SolreTra.ini")
    Private Shared ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' A new folder per fixture under the temp path, holding the panel's fila.txt, entregues.txt
    ''' and uploads, one data folder per modem and the wmi folder.
    ''' </summary>
    Public ReadOnly Pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "solretra-" & Guid.NewGuid().ToString("N"))).FullName
    ''' <summary>
    ''' The ".a" ends of the pty pairs, in the order of Modems; index i matches the data folder
    ''' Modems(i) and Imei(i).
    ''' </summary>
    Public ReadOnly Portas As New List(Of String)
    Public ReadOnly Formulario As FrmGerenciadorSMS
    Private ReadOnly Processos As New List(Of Process)

    Protected Sub New(ParamArray Modems As String())
        Dim Escuta As New TcpListener(IPAddress.Loopback, 0)
        Escuta.Start()
        Dim PortaPainel = CType(Escuta.LocalEndpoint, IPEndPoint).Port
        Escuta.Stop()
        Inicia("mono", Stub("Painel") & " " & PortaPainel & " " & Pasta)
        Global.SolreTra.My.MySettings.Default.RetornosServidor = "http://localhost:" & PortaPainel & "/Get"
        Global.SolreTra.My.MySettings.Default.ProcessamentoServidor = "http://localhost:" & PortaPainel & "/Set"
        Dim Wmi = Directory.CreateDirectory(Path.Combine(Pasta, "wmi")).FullName
        For i = 0 To Modems.Length - 1
            Dim Dados = Directory.CreateDirectory(Path.Combine(Pasta, Modems(i))).FullName
            ' socat links two pseudo-terminals as <folder>.a and <folder>.b; what one end writes
            ' the other reads, so SolreTra on .a talks to the modem on .b.
            Inicia("socat", String.Format("pty,raw,echo=0,link={0}.a pty,raw,echo=0,link={0}.b", Dados))
            Espera(Function() File.Exists(Dados & ".b"), 5)
            Inicia("mono", String.Format("{0} {1}.b {1} {2}", Stub("Modem"), Dados, Imei(i)))
            File.AppendAllText(Path.Combine(Wmi, "Win32_POTSModem.txt"), "AttachedTo=" & Dados & ".a" & vbTab & "Description=Modem " & Modems(i) & vbLf)
            Portas.Add(Dados & ".a")
        Next
        ' Any HTTP answer counts as up, even the 404 the panel gives for "/", since [Get] returns
        ' True on a WebException that carries a response.
        Espera(Function() [Get]("http://localhost:" & PortaPainel & "/"), 10)
        File.WriteAllText(Ini, "[SolreTra]" & vbCrLf & "Min=N" & vbCrLf)
        Formulario = AbreSolreTra(Wmi)
        Espera(Function() NaTela(Formulario, Function() Formulario.PainelDispositivos.Controls.Count) = Modems.Length, 30)
    End Sub

    Public Shared Function Imei(Posicao As Integer) As String
        ' 14 digits plus the position: Imei(1) is "350000000000001".
        Return "35000000000000" & Posicao
    End Function

    Private Shared Function Stub(Nome As String) As String
        Return Path.Combine(Raiz, "stubs", Nome, "bin", "Debug", "net48", Nome & ".exe")
    End Function

    Private Sub Inicia(Programa As String, Argumentos As String)
        Processos.Add(Process.Start(New ProcessStartInfo(Programa, Argumentos) With {.UseShellExecute = False}))
    End Sub

    Private Shared Function [Get](Url As String) As Boolean
        Try
            Using Cliente As New WebClient
                Cliente.DownloadString(Url)
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>Starts SolreTra on its own thread, as My.Application runs it, and returns its main form.</summary>
    Public Shared Function AbreSolreTra(Wmi As String) As FrmGerenciadorSMS
        Environment.SetEnvironmentVariable("WMI_REPOSITORY", Wmi)
        ' Forms already open, such as one from an earlier fixture, are excluded so the new window
        ' is the one returned.
        Dim Abertos = Application.OpenForms.Cast(Of Form).ToList()
        ' A background STA thread gives SolreTra its own message loop as in the program, leaves
        ' this thread free to poll, and does not keep the test process alive.
        Dim Tela As New Thread(Sub() Global.SolreTra.My.MyProject.Application.Run(New String() {}))
        Tela.SetApartmentState(ApartmentState.STA)
        Tela.IsBackground = True
        Tela.Start()
        Dim Novo As FrmGerenciadorSMS = Nothing
        Espera(Function()
                   ' Shown: Mono ignores a Close that comes while the form is still being shown.
                   Novo = Application.OpenForms.OfType(Of FrmGerenciadorSMS).FirstOrDefault(Function(f) Not Abertos.Contains(f) AndAlso CBool(GetType(Form).GetField("shown_raised", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                   Return Novo IsNot Nothing
               End Function, 30)
        Assert.NotNull(Novo)
        Return Novo
    End Function

    ''' <summary>Closes the window and answers its confirmation box; returns the box's caption and text.</summary>
    Public Shared Function Fecha(Tela As Form, Resposta As DialogResult) As String
        ' As a user's click on it would, the window is activated first: Mono ignores a Close while
        ' another (modal) window is the active one.
        Tela.Invoke(New Action(AddressOf Tela.Activate))
        Espera(Function() NaTela(Tela, Function() Form.ActiveForm Is Tela), 5)
        ' BeginInvoke, since Close shows a modal confirmation box and Invoke would not return
        ' until it is answered.
        Tela.BeginInvoke(New Action(AddressOf Tela.Close))
        Dim Caixa As Form = Nothing
        Espera(Function()
                   Caixa = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                   Return Caixa IsNot Nothing
               End Function, 10)
        Assert.True(Caixa IsNot Nothing, String.Join(",", Application.OpenForms.Cast(Of Form).Select(Function(f) f.GetType().Name & "/" & f.Visible)))
        Dim Texto = Caixa.Text & ": " & CStr(Privado(Caixa, "msgbox_text"))
        ' Setting DialogResult ends the modal box with that answer.
        Caixa.Invoke(New Action(Sub() Caixa.DialogResult = Resposta))
        Return Texto
    End Function

    ''' <summary>
    ''' Polls every 100 ms until the condition holds or the time runs out; an exception counts as
    ''' not yet, and the condition is tried at least once even with zero seconds.
    ''' </summary>
    Public Shared Function Espera(Condicao As Func(Of Boolean), Segundos As Integer) As Boolean
        Dim Limite = Now.AddSeconds(Segundos)
        Do
            Try
                If Condicao() Then Return True
            Catch
            End Try
            Thread.Sleep(100)
        Loop While Now < Limite
        Return False
    End Function

    Public Shared Function NaTela(Of T)(Tela As Control, Funcao As Func(Of T)) As T
        Return CType(Tela.Invoke(Funcao), T)
    End Function

    Public Shared Function Privado(Objeto As Object, Nome As String, ParamArray Argumentos As Object()) As Object
        ' Takes the first member GetMember returns with that name; a name with no member throws
        ' IndexOutOfRangeException.
        Dim Membro = Objeto.GetType().GetMember(Nome, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)(0)
        If TypeOf Membro Is FieldInfo Then Return DirectCast(Membro, FieldInfo).GetValue(Objeto)
        Return DirectCast(Membro, MethodInfo).Invoke(Objeto, Argumentos)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Temporizador As Threading.Timer In CType(Privado(Formulario, "ListaTimer"), IEnumerable)
            Temporizador.Dispose()
        Next
        ' A window a test has already closed, as in TestesEncerrar, is not closed again.
        If Not Formulario.IsDisposed Then Fecha(Formulario, DialogResult.Yes)
        For Each Porta As IO.Ports.SerialPort In CType(Privado(Formulario, "PortasInstanciadas"), IEnumerable)
            Porta.Close()
        Next
        For Each Processo In Processos
            Processo.Kill()
        Next
        File.Delete(Ini)
    End Sub
End Class

Public Class AmbienteSemModem
    Inherits Ambiente
End Class

Public Class AmbienteDoisModems
    Inherits Ambiente

    Public Sub New()
        MyBase.New("envio", "recebe")
    End Sub
End Class

Public Class AmbienteModemSemSIM
    Inherits Ambiente

    Public Sub New()
        ' The folder is named falha; the modem fails only while a file falha exists inside it,
        ' which the test creates.
        MyBase.New("falha")
    End Sub
End Class

''' <summary>
''' Finds serial modems, opens each one on its own worker thread and drives it with AT commands: it
''' sends SMS fetched from a server for that modem's IMEI and uploads the messages it receives. Each
''' opened modem gets a position, and every per-modem list in the class is appended at that same
''' position inside the SyncLock in AbrePortas. A 10-second timer per position queues a server
''' fetch, a signal query and a message listing, then calls DispararComandos. DispararComandos runs
''' the head of the position's command queue through ExecutaComando, classifies the reply with
''' ProcessarRetornos, deletes the row and recurses until the queue is empty. UI updates from worker
''' threads go through Invoke.
''' </summary>
Public Class FrmGerenciadorSMS
    ''' <summary>
    ''' Opened ports. Entries are appended together with the per-position lists below, so a port's
    ''' index is its position in them.
    ''' </summary>
    Private PortasInstanciadas As New List(Of IO.Ports.SerialPort)
    ''' <summary>
    ''' Filled by RecuperaModemsDisponiveis. AbrePortas reads each entry as "name:text": the part
    ''' before the colon is the port name and the part after it goes to column 1 of the device row.
    ''' </summary>
    Private NomesPortasSeriais As New List(Of String)

    Private ThreadDispositivos As Threading.Thread
    Private ThreadComandos As Threading.Thread

Public Structure MSGComandosSMS
        Const MSGRecebidas As String = "AT+CMGL=""ALL""" & vbCr
        Const MSGTodasRecebidas As String = "AT+CMGL=""ALL""" & vbCr
        Const MSGFormatoSMS As String = "AT+CMGF=1" & vbCr
        Const MSGRecuperaInformacoes As String = "ATI" & vbCr
    End Structure


    ''' <summary>
    ''' ProcessarRetornos produces the Comando values. MSGEnviada and MSGERRO are the outcomes
    ''' recorded for queued message rows.
    ''' </summary>
    Public Enum RespostasPossiveis
        MSGEnviada
        MSGERRO
        ComandoSucesso
        ComandoErro
        ComandoNaoIdentificado
    End Enum

    ''' <summary>
    ''' One table per modem position; each holds the pending commands for that modem, and row 0 is
    ''' always the next one sent.
    ''' </summary>
    Public TBComandos As New List(Of DataSetGeral.FilaComandosDataTable)
    ''' <summary>
    ''' One single-row table per position holding port, IMEI, position, manufacturer and model.
    ''' </summary>
    Public TBDispositivos As New List(Of DataSetGeral.DispositivosDataTable)
    Public ListaTBMensagensEnviadas As New List(Of DataSetGeral.FilaEnvioDataTable)
    Public ListaMensagensRecebidas As New List(Of DataSetGeral.MensagensDataTable)
    ''' <summary>
    ''' Consecutive failed commands per position. A success resets it to 0, and each ComandoErro
    ''' adds 1.
    ''' </summary>
    Public ContadorErrosDispositivo As New List(Of Integer)
    ''' <summary>
    ''' Keeps every Threading.Timer referenced, so it is not collected and keeps firing.
    ''' </summary>
    Private ListaTimer As New List(Of Threading.Timer)


    ''' <summary>
    ''' Last server result per position. AbrePortas adds an empty DataSet first, so assigning by
    ''' index in RecuperaFilaMensagens has a slot to write to.
    ''' </summary>
    Private DataSetFilaMensagens As New List(Of DataSet)

    Private Sub FormPrincipal_Load(sender As Object, e As EventArgs) Handles MyBase.Load


        If IniciaMinimizado() Then
            Me.WindowState = FormWindowState.Minimized
        Else
            ' Called with Nothing arguments only to reuse its restore logic: normal window,
            ' taskbar button, tray icon hidden.
            NotifyIcon1_MouseDoubleClick(Nothing, Nothing)
        End If

        ' Unhandled exceptions on any thread, including the modem worker threads, reach
        ' UnhandledException_Handler.
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException_Handler
        TBDispositivos.Clear()
        VerificaNovosDispositivos()
    End Sub
    Private Sub UnhandledException_Handler(ByVal sender As Object, ByVal args As UnhandledExceptionEventArgs)
        ' Suspends the thread on which the unhandled exception was raised, so that thread runs no
        ' further code.
        Threading.Thread.CurrentThread.Suspend()
    End Sub

    ''' <summary>
    ''' Starts one background thread per discovered entry, each running AbrePortas with the raw
    ''' "name:text" string. Background threads do not keep the process alive on exit. Only the last
    ''' thread stays referenced by the field.
    ''' </summary>
    Public Sub VerificaNovosDispositivos()
        NomesPortasSeriais.Clear()
        NomesPortasSeriais = RecuperaModemsDisponiveis()

        For iFor As Integer = 0 To NomesPortasSeriais.Count - 1
            ThreadDispositivos = New Threading.Thread(AddressOf AbrePortas)
            ThreadDispositivos.IsBackground = True
            ThreadDispositivos.Start(NomesPortasSeriais(iFor))
        Next
    End Sub
    ''' <summary>
    ''' Needs the device row's IMEI, which the ATI reply fills. For each pending row with a long
    ''' enough number, it queues an AT+CMGS header and a body, both in UCS2 hex, for each of up to
    ''' three parts. FilCodigo and CelCodigo are queued as 0, so the outcome rows also record 0.
    ''' </summary>
    Public Sub RecuperaFilaMensagens(Posicao As Integer)

        DataSetFilaMensagens(Posicao) = ClsDataSet.RecuperaDadosServidor("SMS", TBDispositivos(Posicao).Rows(0).Item("imei"), "xml=S", False)
        If DataSetFilaMensagens(Posicao) IsNot Nothing Then
            For ifor As Integer = 0 To DataSetFilaMensagens(Posicao).Tables(0).Rows.Count - 1
                With TBDispositivos(Posicao).Rows(0)

                    Dim Celular = DataSetFilaMensagens(Posicao).Tables(0).Rows(ifor).Item("SmsCelularDestino")
                    ' Removes only "_", "-", "(" and ")". For example, "(11) 9876-5432" becomes
                    ' "11 98765432" (11 characters, space kept).
                    Celular = Replace(Replace(Replace(Replace(CStr(Celular), "_", ""), "-", ""), "(", ""), ")", "")

                    ' Numbers of 8 characters or fewer after cleaning are skipped and nothing is
                    ' queued for that row.
                    If Len(Celular) > 8 Then
                        ' The modem is set to the UCS2 character set, so the number and the text go as
                        ' UCS2 hex.
                        Celular = EscreverUCS2(Celular)
                        Dim MsgOriginal = Trim(DataSetFilaMensagens(Posicao).Tables(0).Rows(ifor).Item("SmsMensagem"))
                        Dim Mensagem1 As String = MsgOriginal
                        Dim Mensagem2 As String = ""
                        Dim Mensagem3 As String = ""

                        ' Splits into at most three 160-character parts. A 400-character text
                        ' gives 160, 160 and 80. For 500 characters the third block trims the
                        ' 180-character remainder to 160, so the last 20 are not sent.
                        If Len(MsgOriginal) > 160 Then
                            Mensagem1 = MsgOriginal.Substring(0, 160)
                            MsgOriginal = MsgOriginal.Substring(160)
                            Mensagem2 = MsgOriginal
                        End If

                        If Len(MsgOriginal) > 160 Then
                            Mensagem2 = MsgOriginal.Substring(0, 160)
                            MsgOriginal = MsgOriginal.Substring(160)
                            Mensagem3 = MsgOriginal
                        End If

                        If Len(MsgOriginal) > 160 Then
                            Mensagem3 = MsgOriginal.Substring(0, 160)
                        End If


                        ' The modem answers the header with the "> " prompt. ExecutaComando stops
                        ' reading on that prompt and ProcessarRetornos counts it as success.
                        AdicionaFila(Posicao, .Item("porta"), "AT+CMGS=""" & Celular & """" & vbCr, .Item("imei"), 0, 0, "MSG")


                        Randomize()
                        ' Chr(26) (Ctrl-Z) ends the message body. ExecutaComando appends the
                        ' carriage return after it.
                        AdicionaFila(Posicao, .Item("porta"), EscreverUCS2(Mensagem1) & Chr(26), TBDispositivos(Posicao).Rows(0).Item("imei"), 0, 0, "MSG")


                        If Mensagem2 <> "" Then
                            AdicionaFila(Posicao, .Item("porta"), "AT+CMGS=""" & Celular & """" & vbCr, .Item("imei"), 0, 0, "MSG")
                            Randomize()
                            AdicionaFila(Posicao, .Item("porta"), EscreverUCS2(Mensagem2) & Chr(26), TBDispositivos(Posicao).Rows(0).Item("imei"), 0, 0, "MSG")
                        End If

                        If Mensagem3 <> "" Then
                            AdicionaFila(Posicao, .Item("porta"), "AT+CMGS=""" & Celular & """" & vbCr, .Item("imei"), 0, 0, "MSG")
                            Randomize()
                            AdicionaFila(Posicao, .Item("porta"), EscreverUCS2(Mensagem3) & Chr(26), TBDispositivos(Posicao).Rows(0).Item("imei"), 0, 0, "MSG")
                        End If
                    End If

                End With
            Next
        End If
    End Sub
    ''' <summary>
    ''' Runs on a worker thread. A non-Nothing result from ModemConectado registers the port at a
    ''' new position, starts its timer, queues the setup commands and drains the queue. Nothing
    ''' removes earlier registrations with the same port name.
    ''' </summary>
    Private Sub AbrePortas(Porta As String)

        Dim NomePorta As String = Split(Porta, ":")(0)
        Dim aporta As IO.Ports.SerialPort = ModemConectado(NomePorta)

        If aporta IsNot Nothing Then

            ' Concurrent AbrePortas threads each get a distinct position, and all lists grow in
            ' step. With two modems, one thread gets position 0 and the other gets 1.
            SyncLock PortasInstanciadas
                AddHandler aporta.DataReceived, AddressOf DadosRecebidosNaPorta
                PortasInstanciadas.Add(aporta)

                Dim Posicao As Integer = PortasInstanciadas.Count - 1

                TBDispositivos.Add(New DataSetGeral.DispositivosDataTable)
                TBComandos.Add(New DataSetGeral.FilaComandosDataTable)
                ListaMensagensRecebidas.Add(New DataSetGeral.MensagensDataTable)

                Dim LinhaDispositivo As DataRow = TBDispositivos(Posicao).NewRow
                LinhaDispositivo(0) = aporta.PortName
                ' Requires the entry to contain ":"; otherwise index 1 is out of range.
                LinhaDispositivo(1) = Split(Porta, ":")(1)
                LinhaDispositivo(3) = Posicao

                TBDispositivos(Posicao).Rows.Add(LinhaDispositivo)

                ContadorErrosDispositivo.Add(0)

                ' The first tick comes 10 seconds after registration, then every 10 seconds, with
                ' the position passed as state.
                ListaTimer.Add(New Threading.Timer(AddressOf timerDisparado, Posicao, 10000, 10000))

                ListaTBMensagensEnviadas.Add(New DataSetGeral.FilaEnvioDataTable)

                ' ATI goes first because its reply fills the IMEI that timerDisparado checks and
                ' RecuperaFilaMensagens sends to the server. The UCS2 character set is why message
                ' numbers and bodies are hex-encoded.
                AdicionaFila(Posicao, NomePorta, "ATI" & vbCr, "")
                AdicionaFila(Posicao, NomePorta, "AT+CMGF=1" & vbCr, "")
                AdicionaFila(Posicao, NomePorta, "AT+CPMS=""SM""" & vbCr, "")
                AdicionaFila(Posicao, NomePorta, "AT+CSCS=""UCS2""" & vbCr, "")

                DataSetFilaMensagens.Add(New DataSet)
            End SyncLock
            ' Called outside the lock, so this port's serial I/O does not block other threads
            ' registering their ports.
            DispararComandos(aporta)
        Else
            Dim ListaDispositivos As New List(Of Integer)
            ' For each registered port with this name, records the index of the first device row
            ' whose "porta" matches.
            For Each portainstanciada In PortasInstanciadas
                If NomePorta = portainstanciada.PortName Then
                    For iFor2 As Integer = 0 To TBDispositivos.Count - 1
                        If TBDispositivos(iFor2).Rows(0).Item("porta") = NomePorta Then
                            ListaDispositivos.Add(iFor2)
                            Exit For
                        End If
                    Next
                End If
            Next

            ' Detaches the handler from the entry at the loop counter's index and removes the
            ' entry at the recorded index. Only PortasInstanciadas shrinks; the other per-position
            ' lists keep their entries.
            For iFor2 As Integer = 0 To ListaDispositivos.Count - 1
                RemoveHandler PortasInstanciadas(iFor2).DataReceived, AddressOf DadosRecebidosNaPorta
                PortasInstanciadas.RemoveAt(ListaDispositivos(iFor2))
            Next


        End If
    End Sub
    ''' <summary>
    ''' Strips newlines and "OK", turns each pair of hex digits into a byte and decodes the bytes as
    ''' big-endian UTF-16. For example, "00480069" gives "Hi". Odd-length or non-hex text throws
    ''' inside the Try, and the function returns "".
    ''' </summary>
    Private Function LerUCS2(ByVal Texto As String) As String
        Dim Bytes As New List(Of Byte)
        Dim Retorno As String = ""
        Try

            Texto = Texto.Replace(vbNewLine, "").Replace("OK", "")

            For f As Integer = 0 To Texto.Length - 1 Step 2
                Bytes.Add(Byte.Parse(Texto.Substring(f, 2), Globalization.NumberStyles.HexNumber))
            Next
            ' NUL characters are dropped and line feeds become spaces, so the stored text stays on
            ' one line.
            Retorno = System.Text.Encoding.BigEndianUnicode.GetString(Bytes.ToArray()).Replace(vbNullChar, "").Replace(vbLf, " ")
        Catch ex As Exception
        End Try
        Return Retorno
    End Function
    ''' <summary>
    ''' The inverse of LerUCS2: "Hi" becomes bytes 00 48 00 69, BitConverter.ToString gives
    ''' "00-48-00-69", and the dashes are removed.
    ''' </summary>
    Private Function EscreverUCS2(ByVal Texto As String) As String
        Return BitConverter.ToString(System.Text.Encoding.BigEndianUnicode.GetBytes(Texto)).Replace("-", "")
    End Function
    ''' <summary>
    ''' Thread-pool callback for one position. It only acts when the port is open, the queue is
    ''' empty and the IMEI is known, so a tick is skipped while earlier commands are still queued.
    ''' Any exception is swallowed and the timer keeps firing.
    ''' </summary>
    Sub timerDisparado(state As Object)
        Try
            ' And evaluates both operands. A Nothing entry therefore throws on IsOpen, and the
            ' Catch ends the tick.
            If Not IsNothing(PortasInstanciadas(state)) And PortasInstanciadas(state).IsOpen Then

                Dim Posicao As Integer = state
                If TBDispositivos.Count > 0 Then
                    If TBComandos(Posicao).Rows.Count = 0 And Not IsDBNull(TBDispositivos(Posicao).Rows(0).Item("imei")) Then
                        If ListaTBMensagensEnviadas(Posicao).Rows.Count > 0 Then

                            Dim Processados As String = ""
                            For iFor As Integer = 0 To ListaTBMensagensEnviadas(Posicao).Rows.Count - 1 Step 1
                                ' Each result row adds "FilCodigo;CelCodigo;FilProcessado}{", for
                                ' example "12;3;True}{".
                                Processados = Processados & ListaTBMensagensEnviadas(Posicao).Rows(iFor).Item("FilCodigo") & ";" & ListaTBMensagensEnviadas(Posicao).Rows(iFor).Item("CelCodigo") & ";" & ListaTBMensagensEnviadas(Posicao).Rows(iFor).Item("FilProcessado") & "}{"
                            Next

                        End If
                        RecuperaFilaMensagens(Posicao)

                        ' Signal query. Its reply updates the button icon, and
                        ' ExibeRetornosComandos keeps it out of the log.
                        AdicionaFila(Posicao, TBDispositivos(Posicao).Rows(0).Item("porta"), "AT+CSQ" & vbCr, TBDispositivos(Posicao).Rows(0).Item("imei"))


                        ' Lists every stored message. The +CMGL branch of ProcessarRetornos
                        ' uploads the messages and queues their deletion.
                        AdicionaFila(Posicao, TBDispositivos(Posicao).Rows(0).Item("porta"), "AT+CMGL=""ALL""" & vbCr, TBDispositivos(Posicao).Rows(0).Item("imei"))


                        DispararComandos(PortasInstanciadas(Posicao))
                    End If
                End If

            Else

                ExibeRetornosComandos("Porta: " & PortasInstanciadas(state).PortName & " - Aberta: " & PortasInstanciadas(state).IsOpen)

            End If

        Catch ex As Exception

        End Try
    End Sub
    Private Delegate Sub ProcessaBotoesDispositivosInvoke()
    ''' <summary>
    ''' Rebuilds the device buttons on the UI thread. The name "BT_" plus the port is how
    ''' ProcessarRetornos finds the button whose signal icon it updates.
    ''' </summary>
    Private Sub ProcessaBotoesDispositivos()

        If PainelDispositivos.InvokeRequired Then
            PainelDispositivos.Invoke(New ProcessaBotoesDispositivosInvoke(AddressOf ProcessaBotoesDispositivos))
        Else
            For Each botao In PainelDispositivos.Controls.Cast(Of Control).ToList()
                PainelDispositivos.Controls.Remove(botao)
                botao.Dispose()
            Next

            For ifor As Integer = 0 To TBDispositivos.Count - 1
                Dim NovoBotao As New Button

                With TBDispositivos(ifor).Rows(0)
                    ' The panel was just emptied, so this test only stops two devices with the
                    ' same port name from adding a second button.
                    If IsNothing(PainelDispositivos.Controls.Item("BT_" & .Item("porta"))) Then
                        NovoBotao.FlatStyle = FlatStyle.Flat
                        NovoBotao.Image = My.Resources.sinal_0
                        NovoBotao.ImageAlign = ContentAlignment.TopCenter

                        NovoBotao.Location = New System.Drawing.Point(651, 3)
                        NovoBotao.Padding = New System.Windows.Forms.Padding(3)
                        NovoBotao.Size = New System.Drawing.Size(133, 92)
                        NovoBotao.Name = "BT_" & .Item("porta")

                        NovoBotao.TabIndex = 10
                        NovoBotao.Text = .Item("porta") & vbCrLf & .Item("fabricante") & " - " & .Item("modelo") & vbCrLf & .Item("imei")
                        NovoBotao.TextAlign = ContentAlignment.BottomCenter
                        NovoBotao.UseVisualStyleBackColor = True
                        PainelDispositivos.Controls.Add(NovoBotao)
                    End If
                End With

            Next
        End If
    End Sub
    ''' <summary>
    ''' Columns in order: port, command, IMEI, FilCodigo, CelCodigo, type. Rows of type "MSG" make
    ''' DispararComandos record a send outcome.
    ''' </summary>
    Public Sub AdicionaFila(Posicao As Integer, Porta As String, Comando As String, Imei As String, Optional FilCodigo As Integer = 0, Optional CelCodigo As Integer = 0, Optional Tipo As String = "")

        Dim Linha As DataRow = TBComandos(Posicao).NewRow
        Linha(0) = Porta
        Linha(1) = Comando
        Linha(2) = Imei
        Linha(3) = FilCodigo
        Linha(4) = CelCodigo
        Linha(5) = Tipo

        TBComandos(Posicao).Rows.Add(Linha)

    End Sub
    ''' <summary>
    ''' Clears both buffers, writes the command plus a carriage return, and polls ReadExisting about
    ''' every 10 ms. The 2000 passed by DispararComandos allows up to 2001 rounds, at least 20
    ''' seconds. An exception returns Nothing, which ProcessarRetornos classifies as ComandoErro
    ''' because InStr on Nothing returns 0.
    ''' </summary>
    Public Function ExecutaComando(APorta As System.IO.Ports.SerialPort, command As String, responseTimeout As Integer, errorMessage As String, posicaoporta As Integer) As String
        Try

            APorta.DiscardOutBuffer()
            APorta.DiscardInBuffer()

            APorta.Write(command & vbCr)
            Dim input As String = ""

            Dim contadorTempo As Integer = 0
            Do
                input &= APorta.ReadExisting
                Application.DoEvents()
                System.Threading.Thread.Sleep(10)
                contadorTempo = contadorTempo + 1
            Loop While contadorTempo <= responseTimeout And InStr(input, "OK") = 0 And InStr(input, "> ") = 0 And InStr(input, "ERROR") = 0

            Return input

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Attached to every registered port but has no body; replies are read by polling in
    ''' ExecutaComando.
    ''' </summary>
    Private Sub DadosRecebidosNaPorta(sender As Object, e As IO.Ports.SerialDataReceivedEventArgs)

    End Sub
    Public Sub DispararComandos(ByVal Aporta As IO.Ports.SerialPort)
        ' The port is found by reference. A port that is not registered gives -1, and the
        ' TBComandos index then throws.
        Dim PosicaoBD As Integer = PortasInstanciadas.FindIndex(Function(porta As IO.Ports.SerialPort) porta.Equals(Aporta))

        If TBComandos(PosicaoBD).Rows.Count > 0 Then
            Dim Retorno As String = ExecutaComando(Aporta, TBComandos(PosicaoBD).Rows(0).Item("Comando"), 2000, "erro ao processar comando", PosicaoBD)
            ExibeRetornosComandos("Porta: " & Aporta.PortName & " - " & Retorno)

            Select Case ProcessarRetornos(Retorno, Aporta)
                Case RespostasPossiveis.ComandoSucesso
                    ' Both the AT+CMGS header and the body are queued as "MSG", so each part of a
                    ' message adds two outcome rows.
                    If TBComandos(PosicaoBD).Rows(0).Item("Tipo") = "MSG" Then
                        TabelasRetornosFilaProcessamento(PosicaoBD, TBComandos(PosicaoBD).Rows(0).Item("FilCodigo"), TBComandos(PosicaoBD).Rows(0).Item("CelCodigo"), RespostasPossiveis.MSGEnviada)
                    End If
                    ContadorErrosDispositivo.Item(PosicaoBD) = 0

                Case RespostasPossiveis.ComandoErro
                    If TBComandos(PosicaoBD).Rows(0).Item("Tipo") = "MSG" Then
                        TabelasRetornosFilaProcessamento(PosicaoBD, TBComandos(PosicaoBD).Rows(0).Item("FilCodigo"), TBComandos(PosicaoBD).Rows(0).Item("CelCodigo"), RespostasPossiveis.MSGERRO)
                    End If
                    ContadorErrosDispositivo.Item(PosicaoBD) = ContadorErrosDispositivo.Item(PosicaoBD) + 1
            End Select

            ' The row was added and never accepted, so Delete removes it from Rows at once.
            ' Rows(0) is then the next queued command.
            TBComandos(PosicaoBD).Rows(0).Delete()
            ' Each queued command recurses once, so the call depth grows with the queue length.
            ' The port is closed and reopened at exactly 10 and 20 consecutive errors, and from 30
            ' on every further error sends the alert email; the chain goes on in every case.
            If ContadorErrosDispositivo.Item(PosicaoBD) < 10 Then
                DispararComandos(Aporta)
            Else
                If ContadorErrosDispositivo.Item(PosicaoBD) Mod 10 = 0 And ContadorErrosDispositivo.Item(PosicaoBD) < 30 Then
                    Aporta.Close()
                    Aporta.Open()
                ElseIf ContadorErrosDispositivo.Item(PosicaoBD) >= 30 Then
                    EnviarEmail("Dispositivo sem resposta em 10 tentativas, Imei: " & TBDispositivos(PosicaoBD).Rows(0).Item("Imei") & ", Porta: " & Aporta.PortName & "<br>Data/Hora:" & Now, "desenvolvimento@empresa.example", "Dispositivo sem resposta", "desenvolvimento@empresa.example", "SolreTra", "SolreTra", "desenvolvimento@empresa.example", "SolreTra")
                End If
                DispararComandos(Aporta)
            End If

        ElseIf ListaTBMensagensEnviadas(PosicaoBD).Rows.Count > 0 Then

            Dim Processados As String = ""
            For iFor As Integer = 0 To ListaTBMensagensEnviadas(PosicaoBD).Rows.Count - 1 Step 1
                ' Same "FilCodigo;CelCodigo;FilProcessado}{" format as in timerDisparado.
                Processados = Processados & ListaTBMensagensEnviadas(PosicaoBD).Rows(iFor).Item("FilCodigo") & ";" & ListaTBMensagensEnviadas(PosicaoBD).Rows(iFor).Item("CelCodigo") & ";" & ListaTBMensagensEnviadas(PosicaoBD).Rows(iFor).Item("FilProcessado") & "}{"
            Next


        End If
    End Sub
    ''' <summary>
    ''' Column 2 is always 0. Columns 3 and 4 get the success flag and the current time, and stay
    ''' unset for any other tipo.
    ''' </summary>
    Public Sub TabelasRetornosFilaProcessamento(Posicao As Integer, FilCodigo As Integer, CelCodigo As Integer, tipo As RespostasPossiveis)

        Dim Linha As DataRow = ListaTBMensagensEnviadas(Posicao).NewRow

        Linha(0) = FilCodigo
        Linha(1) = CelCodigo
        Linha(2) = 0 'filtgcodigoreposta

        If tipo = RespostasPossiveis.MSGEnviada Then
            Linha(3) = True
            Linha(4) = Now
        ElseIf tipo = RespostasPossiveis.MSGERRO Then
            Linha(3) = False
            Linha(4) = Now
        End If

        ListaTBMensagensEnviadas(Posicao).Rows.Add(Linha)
    End Sub

    Private Delegate Sub ExibeRetornosComandosinvoker(comando As String)
    ''' <summary>
    ''' Marshals to the UI thread and inserts at the top, so the newest reply is listed first.
    ''' Message listings and signal replies are filtered out, and any exception, such as a disposed
    ''' form, is ignored.
    ''' </summary>
    Private Sub ExibeRetornosComandos(comando As String)

        Try
            If LstProcessamentos.InvokeRequired Then
                LstProcessamentos.Invoke(New ExibeRetornosComandosinvoker(AddressOf ExibeRetornosComandos), comando)
            Else
                If Not comando.Contains("AT+CMGL=""ALL""") And Not comando.Contains("+CSQ") Then
                    LstProcessamentos.Items.Insert(0, comando)
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Tests the reply in a fixed order and the first match wins. A send reply that also contains
    ''' "OK" is therefore judged only by the +CMGS/+CMS branch.
    ''' </summary>
    Public Function ProcessarRetornos(Retorno As String, porta As IO.Ports.SerialPort) As RespostasPossiveis

        Dim PosicaoBD As Integer = PortasInstanciadas.FindIndex(Function(aporta As IO.Ports.SerialPort) aporta.Equals(porta))
        ' "+CMGS: 45\r\n\r\nOK" is a success, and "+CMS ERROR: 500" is an error.
        If InStr(Retorno, "+CMGS") > 0 Or InStr(Retorno, "+CMS") > 0 Then
            If InStr(Retorno, "ERROR") > 0 Then
                Return RespostasPossiveis.ComandoErro
            Else
                Return RespostasPossiveis.ComandoSucesso
            End If
        ElseIf InStr(Retorno, "Manufacturer") > 0 Then
            Dim Fabricante As String = Trim(Split(Split(Retorno, vbNewLine)(1), ":")(1))
            Dim Modelo As String = Trim(Split(Split(Retorno, vbNewLine)(2), ":")(1))
            Dim IMEI As String = Trim(Split(Split(Retorno, vbNewLine)(4), ":")(1))

            With TBDispositivos(PosicaoBD).Rows(0)
                .Item(2) = IMEI
                .Item(4) = Fabricante
                .Item(5) = Modelo
            End With

            ' The IMEI is now known, so the first server fetch happens here without waiting for
            ' the timer.
            RecuperaFilaMensagens(PosicaoBD)
            ProcessaBotoesDispositivos()
            If InStr(Retorno, "OK") > 0 And InStr(Retorno, "ERROR") = 0 Then
                Return RespostasPossiveis.ComandoSucesso
            Else
                Return RespostasPossiveis.ComandoErro
            End If
        ElseIf InStr(Retorno, "+CMGL") > 0 Then

            Dim vetorMensagens() As String
            Dim vetormensagens2() As String
            ' "+55" is removed from numbers and each "+CMGL:" record becomes one chunk. Chunks of
            ' 30 characters or fewer, such as the echoed command, are skipped.
            vetorMensagens = Replace(Retorno, "+55", "").Split("+")
            For iFor As Integer = 0 To vetorMensagens.Length - 1

                If vetorMensagens(iFor).Length > 30 Then
                    ' Splitting a record on quotes gives index 0 "CMGL: 3,", index 3 the sender
                    ' and index 6 the line break plus the hex body.
                    vetormensagens2 = vetorMensagens(iFor).Split("""")


                    Dim Linha As DataRow = ListaMensagensRecebidas(PosicaoBD).NewRow

                    Linha.Item("Remetente") = vetormensagens2(3)
                    Linha.Item("Mensagem") = RemoverAcento(Replace(LerUCS2(vetormensagens2(6)), vbNewLine & "OK", ""))
                    Linha.Item("DataHora") = Now
                    Linha.Item("Imei") = TBDispositivos(PosicaoBD).Rows(0).Item("Imei")
                    ' Keeps the raw "CMGL: 3," text, which becomes the delete command below.
                    Linha.Item("Posicao") = vetormensagens2(0)

                    ListaMensagensRecebidas(PosicaoBD).Rows.Add(Linha)

                End If

            Next

            ' An empty listing skips this block and the function returns its default, MSGEnviada.
            ' DispararComandos then treats the reply as neither success nor error, so the error
            ' counter stays as it is.
            If ListaMensagensRecebidas(PosicaoBD).Rows.Count > 0 Then

                Try
                    ' Delete commands are queued only after the upload went through. If it fails
                    ' or throws, nothing is deleted from the modem and the next listing brings
                    ' the messages again, so the rows are cleared in any case.
                    If ClsDataSet.SalvaDados(Nothing, "Mensagens", ClsDataSet.acao.insert, ListaMensagensRecebidas(PosicaoBD), False, TBDispositivos(PosicaoBD).Rows(0).Item("Imei"), "") Then
                        For iFor As Integer = 0 To ListaMensagensRecebidas(PosicaoBD).Rows.Count - 1
                            ' "CMGL: 3," loses "CMGL:" and the comma and is trimmed to "3", giving
                            ' "AT+CMGD=3".
                            Dim Comando As String = "AT+CMGD=" & Replace(Replace(ListaMensagensRecebidas(PosicaoBD).Rows(iFor).Item("Posicao"), "CMGL:", ""), ",", "").Trim
                            AdicionaFila(PosicaoBD, TBDispositivos(PosicaoBD).Rows(0).Item("porta"), Comando, TBDispositivos(PosicaoBD).Rows(0).Item("Imei"))
                        Next
                    End If

                Catch ex As Exception

                End Try
                ListaMensagensRecebidas(PosicaoBD).Clear()

                Return RespostasPossiveis.ComandoSucesso
            End If

        ElseIf InStr(Retorno, "+CSQ") > 0 Then
            Try
                Dim Sinal As String

                Try
                    ' With the echoed command the reply splits as "AT", "CSQ\r\r\n", "CSQ:
                    ' 20,99...", so index 2 holds the values. Without the echo index 2 throws and
                    ' index 1 is used.
                    Sinal = Retorno.Split("+")(2)
                Catch ex As Exception
                    Sinal = Retorno.Split("+")(1)
                End Try

                ' "CSQ: 20,99\r\n\r\nOK" becomes "20,99". CDbl reads it with the current culture,
                ' so where the comma is the decimal separator it becomes 20.99.
                Sinal = Trim(Replace(Replace(Replace(Sinal, "CSQ:", ""), "OK", ""), vbNewLine, ""))

                Dim botao As Button = PainelDispositivos.Controls.Find("BT_" & TBDispositivos(PosicaoBD).Rows(0).Item("porta"), True)(0)

                ' The bands are 0, below 6, below 12, below 18, below 24, then every higher value
                ' but 99 (unknown), which shows no signal. A parse or lookup failure leaves the icon
                ' unchanged and still returns success.
                Select Case CDbl(Sinal)
                    Case 0
                        botao.Image = My.Resources.sinal_0
                    Case Is < 6
                        botao.Image = My.Resources.sinal_1
                    Case Is < 12
                        botao.Image = My.Resources.sinal_2
                    Case Is < 18
                        botao.Image = My.Resources.sinal_3
                    Case Is < 24
                        botao.Image = My.Resources.sinal_4
                    Case Is >= 99
                        botao.Image = My.Resources.sinal_0
                    Case Else
                        botao.Image = My.Resources.sinal_5
                End Select
            Catch ex As Exception

            End Try

            Return RespostasPossiveis.ComandoSucesso
        ElseIf (InStr(Retorno, "OK") > 0 And InStr(Retorno, "ERROR") = 0) Or InStr(Retorno, ">") > 0 Then
            Return RespostasPossiveis.ComandoSucesso
        Else
            Return RespostasPossiveis.ComandoErro
        End If

    End Function

    Private Sub TimerNovosDispositivos_Tick(sender As Object, e As EventArgs) Handles TimerNovosDispositivos.Tick
    End Sub

    Private Sub PainelDispositivos_Paint(sender As Object, e As PaintEventArgs) Handles PainelDispositivos.Paint

    End Sub
    Private Sub FrmGerenciadorSMS_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' Minimizing hides the taskbar button and shows the tray icon, and double-clicking the
        ' icon reverses both.
        If (Me.WindowState = FormWindowState.Minimized) Then
            Me.ShowInTaskbar = False
            NotifyIcon1.Visible = True
        End If
    End Sub
    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
        NotifyIcon1.Visible = False
    End Sub
    Private Sub FrmGerenciadorSMS_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Answering No cancels the close, so the modem threads and timers keep running.
        e.Cancel = (MsgBox("Deseja realmente encerrar o SolreTra?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "SolreTra") = MsgBoxResult.No)
    End Sub

    ''' <summary>
    ''' Reads key "Min" of the ini file in the startup folder. A missing or empty value, or "S" in
    ''' any case, starts minimized, and any exception returns False.
    ''' </summary>
    Private Function IniciaMinimizado() As Boolean

        Try
            Dim sRetorno As New System.Text.StringBuilder(500)
            GetPrivateProfileString("SolreTra", "Min", "", sRetorno, sRetorno.Capacity, Application.StartupPath & "\SolreTra.ini")

            Return String.IsNullOrEmpty(sRetorno.ToString) Or sRetorno.ToString.ToUpper = "S"

        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Win32 ini reader. It writes at most nSize characters into the StringBuilder and returns
    ''' lpDefault ("") when the key is missing.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer


End Class

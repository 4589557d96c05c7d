' Stand-in for a GSM modem on its end of a socat pseudo-terminal pair (run with mono).
' Arguments: its device, its data folder, its IMEI. Data folder: enviadas.txt (sent SMS,
' "number<TAB>text"), recebidas.txt (stored SMS, "sender<TAB>text", index = line number),
' sinal.txt (rssi, 17 when absent), falha (while it exists every command answers ERROR).
' With AT+CSCS="UCS2" the numbers and texts it is given and the texts it lists are UCS2 hex.
Imports System.IO
Imports System.Text

Module Modem
    Private Entrada, Saida As FileStream
    Private Pasta As String
    Private Imei As String
    Private ConjuntoUCS2 As Boolean
    Private NumeroCMGS As String
    Private ContadorEnviadas As Integer

    Sub Main(Args As String())
        Entrada = New FileStream(Args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Saida = New FileStream(Args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Pasta = Args(1)
        Imei = Args(2)
        Dim Linha As New StringBuilder
        Dim Caractere As Integer = Entrada.ReadByte()
        While Caractere >= 0
            If NumeroCMGS IsNot Nothing Then
                If Caractere = 26 Then
                    Dim Texto = Linha.ToString().TrimStart(ControlChars.Cr, ControlChars.Lf)
                    If ConjuntoUCS2 Then Texto = LerHex(Texto)
                    If Texto Is Nothing Then
                        Responde(vbCrLf & "+CMS ERROR: 304" & vbCrLf)
                    Else
                        File.AppendAllText(Arquivo("enviadas.txt"), NumeroCMGS & vbTab & Texto & vbLf)
                        ContadorEnviadas += 1
                        Responde(vbCrLf & "+CMGS: " & ContadorEnviadas & vbCrLf & vbCrLf & "OK" & vbCrLf)
                    End If
                    NumeroCMGS = Nothing
                    Linha.Clear()
                Else
                    Linha.Append(ChrW(Caractere))
                End If
            ElseIf Caractere = 13 Then
                If Linha.ToString().Trim() <> "" Then
                    Responde(Linha.ToString() & vbCr)
                    Responde(Executa(Linha.ToString().Trim()))
                End If
                Linha.Clear()
            ElseIf Caractere <> 10 Then
                Linha.Append(ChrW(Caractere))
            End If
            Caractere = Entrada.ReadByte()
        End While
    End Sub

    Private Function Arquivo(Nome As String) As String
        Return Path.Combine(Pasta, Nome)
    End Function

    Private Sub Responde(Texto As String)
        Dim Bytes = Encoding.UTF8.GetBytes(Texto)
        Saida.Write(Bytes, 0, Bytes.Length)
        Saida.Flush()
    End Sub

    Private Function Executa(Comando As String) As String
        Const OK As String = vbCrLf & "OK" & vbCrLf
        If File.Exists(Arquivo("falha")) Then Return vbCrLf & "ERROR" & vbCrLf
        Select Case True
            Case Comando = "ATI"
                Return vbCrLf & "Manufacturer: SIMULADO" & vbCrLf & "Model: MODEM-VB" & vbCrLf & "Revision: 1.0" & vbCrLf & "IMEI: " & Imei & vbCrLf & OK
            Case Comando = "AT+CMGF=1", Comando = "AT+CPMS=""SM"""
                Return OK
            Case Comando.StartsWith("AT+CSCS=""")
                ConjuntoUCS2 = Comando = "AT+CSCS=""UCS2"""
                Return OK
            Case Comando.StartsWith("AT+CMGS=""") And Comando.EndsWith("""")
                NumeroCMGS = Comando.Substring(9, Comando.Length - 10)
                If ConjuntoUCS2 Then NumeroCMGS = LerHex(NumeroCMGS)
                Return If(NumeroCMGS Is Nothing, vbCrLf & "ERROR" & vbCrLf, vbCrLf & "> ")
            Case Comando = "AT+CSQ"
                Dim Sinal = If(File.Exists(Arquivo("sinal.txt")), File.ReadAllText(Arquivo("sinal.txt")).Trim(), "17")
                Return vbCrLf & "+CSQ: " & Sinal & ",99" & vbCrLf & OK
            Case Comando = "AT+CMGL=""ALL"""
                Dim Resposta As New StringBuilder
                Dim Linhas = LerRecebidas()
                For i = 0 To Linhas.Length - 1
                    Dim Campos = Linhas(i).Split(ControlChars.Tab)
                    If Campos.Length < 2 Then Continue For
                    Dim Texto = Campos(1)
                    If ConjuntoUCS2 Then Texto = BitConverter.ToString(Encoding.BigEndianUnicode.GetBytes(Texto)).Replace("-", "")
                    ' Each message is listed as "REC UNREAD" with the current time as its
                    ' timestamp, and listing never changes that status, whereas a real modem marks
                    ' listed unread messages as read.
                    Resposta.Append(vbCrLf & "+CMGL: " & (i + 1) & ",""REC UNREAD"",""" & Campos(0) & """,,""" & Now.ToString("yy\/MM\/dd,HH:mm:ss") & "-12""" & vbCrLf & Texto)
                Next
                Return Resposta.ToString() & vbCrLf & OK
            Case Comando.StartsWith("AT+CMGD=")
                Dim Linhas = LerRecebidas()
                Dim Indice As Integer
                If Not Integer.TryParse(Comando.Substring(8), Indice) OrElse Indice < 1 OrElse Indice > Linhas.Length Then Return vbCrLf & "ERROR" & vbCrLf
                Linhas(Indice - 1) = ""
                File.WriteAllLines(Arquivo("recebidas.txt"), Linhas)
                Return OK
        End Select
        ' Any command not matched above answers ERROR here, even a bare AT or ATE0, which a real
        ' modem answers with OK.
        Return vbCrLf & "ERROR" & vbCrLf
    End Function

    Private Function LerHex(Texto As String) As String
        If Texto.Length Mod 4 <> 0 Then Return Nothing
        Dim Bytes(Texto.Length \ 2 - 1) As Byte
        For i = 0 To Bytes.Length - 1
            If Not Byte.TryParse(Texto.Substring(2 * i, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, Bytes(i)) Then Return Nothing
        Next
        Return Encoding.BigEndianUnicode.GetString(Bytes)
    End Function

    Private Function LerRecebidas() As String()
        If Not File.Exists(Arquivo("recebidas.txt")) Then Return New String() {}
        Return File.ReadAllLines(Arquivo("recebidas.txt"))
    End Function
End Module

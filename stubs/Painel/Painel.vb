' Stand-in for the web panel's server (run with mono), HttpListener on localhost.
' Arguments: its port, its data folder. GET /Get/SMS.aspx?imei=<imei> hands out the queue of
' fila.txt ("number<TAB>text") as DataSet XML and moves it to entregues.txt; POST
' /Set/Uploads.aspx?id=<imei> stores the uploaded file as uploads/<imei>-<n>.json.
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text

Module Painel
    Private Pasta As String

    Sub Main(Args As String())
        Pasta = Args(1)
        Dim Servidor As New HttpListener
        Servidor.Prefixes.Add("http://localhost:" & Args(0) & "/")
        Servidor.Start()
        While True
            Dim Contexto = Servidor.GetContext()
            Try
                Atende(Contexto)
            Catch ex As Exception
                Console.Error.WriteLine(ex)
                Contexto.Response.StatusCode = 500
            End Try
            Contexto.Response.Close()
        End While
    End Sub

    Private Sub Atende(Contexto As HttpListenerContext)
        Dim Pedido = Contexto.Request
        Dim Caminho = Pedido.Url.AbsolutePath.ToLower()
        If Pedido.HttpMethod = "GET" And Caminho = "/get/sms.aspx" Then
            Dim Fila = Path.Combine(Pasta, "fila.txt")
            Dim Linhas = If(File.Exists(Fila), File.ReadAllLines(Fila), New String() {})
            Dim Dados As New DataSet
            If Linhas.Length > 0 Then
                Dim Tabela = Dados.Tables.Add("SMS")
                Tabela.Columns.Add("SmsCelularDestino")
                Tabela.Columns.Add("SmsMensagem")
                For Each Linha In Linhas
                    Dim Campos = Linha.Split(ControlChars.Tab)
                    If Campos.Length >= 2 Then Tabela.Rows.Add(Campos(0), Campos(1))
                Next
                File.AppendAllLines(Path.Combine(Pasta, "entregues.txt"), Array.ConvertAll(Linhas, Function(Linha) Pedido.QueryString("imei") & vbTab & Linha))
                File.WriteAllText(Fila, "")
            End If
            Dados.WriteXml(Contexto.Response.OutputStream)
        ElseIf Pedido.HttpMethod = "POST" And Caminho = "/set/uploads.aspx" Then
            Dim Corpo As New MemoryStream
            Pedido.InputStream.CopyTo(Corpo)
            Dim Bytes = Corpo.ToArray()
            Dim Texto = Encoding.GetEncoding(28591).GetString(Bytes)
            Dim Limite = "--" & Pedido.ContentType.Substring(Pedido.ContentType.IndexOf("boundary=") + 9).Trim(""""c)
            Dim Inicio = Texto.IndexOf(vbCrLf & vbCrLf, Texto.IndexOf(Limite)) + 4
            Dim Fim = Texto.IndexOf(vbCrLf & Limite, Inicio)
            Dim Uploads = Directory.CreateDirectory(Path.Combine(Pasta, "uploads")).FullName
            Dim Imei = Pedido.QueryString("id")
            Dim Numero = Directory.GetFiles(Uploads, Imei & "-*.json").Length + 1
            File.WriteAllBytes(Path.Combine(Uploads, Imei & "-" & Numero & ".json"), Bytes.Skip(Inicio).Take(Fim - Inicio).ToArray())
        Else
            Contexto.Response.StatusCode = 404
        End If
    End Sub
End Module

' Fetches server data as XML into DataSets, exports SMS rows as a JSON file and uploads it, and
' parses downloaded XML strings into DataSets. The shared events Processando and Processado
' bracket the blocking server read. ProgressoDownload and DownloadCompleto take WebClient
' download-progress and string-completed arguments. They pass progress and the parsed result on
' through the instance events LendoXML and XMLProcessado.
Imports System.IO
Imports System.Net

Public Class ClsDataSet
    Public Shared Event Processando()
    Public Shared Event Processado()
    Public Event XMLProcessado(VdataSet As DataSet)
    Public Event LendoXML(Percentual As Integer)

    Public Enum acao
        insert
    End Enum

    ''' <summary>
    ''' The URL is the configured base, Nome, the imei and Parametros after "&amp;", e.g. Nome
    ''' "RetornoFila", Imei "123", no Parametros gives ".../RetornoFila.aspx?imei=123&amp;". Any
    ''' failure returns Nothing, with a message box only when ExibeErro is set.
    ''' </summary>
    Public Shared Function RecuperaDadosServidor(Nome As String, Imei As String, Optional Parametros As String = "", Optional ExibeErro As Boolean = False) As DataSet
        Dim VDataSet As New DataSet

        VDataSet.Reset()

        Try
            RaiseEvent Processando()
            VDataSet.ReadXml(My.Settings.RetornosServidor & "/" & Nome & ".aspx?imei=" & Imei & "&" & Parametros)
            RaiseEvent Processado()

            ' Only "RetornoFila" gets an empty typed table here; for other names Tables(0) is
            ' absent, so the rename throws and the function returns Nothing.
            If VDataSet.Tables.Count = 0 Then
                Select Case Nome
                    Case "RetornoFila"
                        Dim VTabela As New DataSetGeral.RetornoFilaDataTable
                        VDataSet.Tables.Add(VTabela)
                End Select
                VDataSet.Tables(0).TableName = Nome
            End If

            Return VDataSet
        Catch ex As Exception
            If ExibeErro Then
                MsgBox(ex.Message & ", verifique a sua conexão com a internet e tente novamente", MsgBoxStyle.Critical, "Envio de E-mails")
            End If
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tabela is read only when VDataSet is Nothing; otherwise rows come from VDataSet's first
    ''' table, and either source needs "Remetente" and "Mensagem" columns. Returns True only when
    ''' the upload completes.
    ''' </summary>
    Public Shared Function SalvaDados(VDataSet As DataSet, Nome As String, Codigo As Integer, Optional Tabela As DataTable = Nothing, Optional ExibeMensagem As Boolean = True, Optional VImei As String = "", Optional VEnderecoServidor As String = "") As Boolean
        If Not Directory.Exists(Application.StartupPath & "\" & VImei) Then
            Directory.CreateDirectory(Application.StartupPath & "\" & VImei)
        End If

        Dim VConteudo = "["

        If VDataSet Is Nothing Then
            For i = 0 To Tabela.Rows.Count - 1
                ' A comma goes before every entry but the first, so two rows give [{...},{...}]
                ' and zero rows give [].
                If VConteudo <> "[" Then VConteudo &= ","
                VConteudo &= "{""CELULARSMS"":""" & Tabela.Rows(i)("Remetente").ToString & ""","
                ' Double quotes in the message become single quotes so they cannot close the JSON
                ' string early.
                VConteudo &= """MENSAGEM"":""" & Funcoes.RemoverAcento(Replace(Tabela.Rows(i)("Mensagem").ToString, """", "'")) & """}"
            Next
        Else
            For i = 0 To VDataSet.Tables(0).Rows.Count - 1
                If VConteudo <> "[" Then VConteudo &= ","
                VConteudo &= "{""CELULARSMS"":""" & VDataSet.Tables(0).Rows(i)("Remetente").ToString & ""","
                VConteudo &= """MENSAGEM"":""" & Funcoes.RemoverAcento(Replace(VDataSet.Tables(0).Rows(i)("Mensagem").ToString, """", "'")) & """}"
            Next
        End If

        VConteudo &= "]"
        ' This strips CR+LF pairs everywhere, including inside messages; backslashes and the
        ' other control characters are escaped, as JSON strings require.
        VConteudo = VConteudo.Replace(vbCrLf, "").Replace("\", "\\")
        VConteudo = Text.RegularExpressions.Regex.Replace(VConteudo, "[\x00-\x1F]", Function(m) "\u" & AscW(m.Value).ToString("x4"))

        ' The same per-IMEI file is overwritten on every call and is then the upload source.
        Dim sw As New StreamWriter(Application.StartupPath & "\" & VImei & "\exp_sms.txt")
        sw.Write(VConteudo): sw.Close()

        Try
            Dim VUpload As New WebClient

            VUpload.UploadFile(My.Settings.ProcessamentoServidor & "/Uploads.aspx?id=" & VImei & "&tipo=SMS", Application.StartupPath & "\" & VImei & "\exp_sms.txt")

            If ExibeMensagem Then
                MsgBox("Dados processados com sucesso", MsgBoxStyle.Information, "Envio de E-mails")
            End If
            Return True
        Catch ex As Exception
            If ExibeMensagem Then
                MsgBox("Erro: " & ex.Message & ", tente novamente", MsgBoxStyle.Critical, "Envio de E-mails")
            End If

            Return False
        End Try
    End Function

    Public Sub ProgressoDownload(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        RaiseEvent LendoXML(e.ProgressPercentage)
    End Sub

    ''' <summary>
    ''' Reading e.Result throws when the download failed or was cancelled, so those cases raise
    ''' XMLProcessado with Nothing.
    ''' </summary>
    Public Sub DownloadCompleto(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs, Optional VDataSet As DataSet = Nothing)
        Try
            Dim VXMLDataSet As New DataSet

            VXMLDataSet.Reset()

            Dim VStringReader As New System.IO.StringReader(e.Result)

            VXMLDataSet.ReadXml(VStringReader)

            RaiseEvent XMLProcessado(VXMLDataSet)
        Catch ex As Exception
            RaiseEvent XMLProcessado(Nothing)
        End Try
    End Sub
End Class

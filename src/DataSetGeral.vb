''' <summary>
''' Typed tables of the per-modem state; columns stand in the positions the code writes by index.
''' </summary>
Public Class DataSetGeral
    Inherits DataSet

    Public Class DispositivosDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("Dispositivos")
            ' Columns added without a type hold strings; in this table only posicao is typed, as
            ' Integer.
            Columns.Add("porta")
            Columns.Add("descricao")
            Columns.Add("imei")
            Columns.Add("posicao", GetType(Integer))
            Columns.Add("fabricante")
            Columns.Add("modelo")
        End Sub
    End Class

    Public Class FilaComandosDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("FilaComandos")
            Columns.Add("porta")
            Columns.Add("Comando")
            Columns.Add("Imei")
            Columns.Add("FilCodigo", GetType(Integer))
            Columns.Add("CelCodigo", GetType(Integer))
            Columns.Add("Tipo")
        End Sub
    End Class

    Public Class FilaEnvioDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("FilaEnvio")
            Columns.Add("FilCodigo", GetType(Integer))
            Columns.Add("CelCodigo", GetType(Integer))
            Columns.Add("filtgcodigoreposta", GetType(Integer))
            ' Boolean, so rows can be filtered with "FilProcessado = True" or tested with Not, as
            ' the tests count sent and pending parts by it.
            Columns.Add("FilProcessado", GetType(Boolean))
            Columns.Add("FilDataHora", GetType(Date))
        End Sub
    End Class

    Public Class MensagensDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("Mensagens")
            Columns.Add("Remetente")
            Columns.Add("Mensagem")
            Columns.Add("DataHora", GetType(Date))
            Columns.Add("Imei")
            ' Posicao holds a string here, unlike the Integer posicao of Dispositivos; tests fill
            ' it with text such as "CMGL: 1,".
            Columns.Add("Posicao")
        End Sub
    End Class

    ''' <summary>
    ''' Has no columns of its own: a server reply is read into it, and an empty reply such as
    ''' &lt;NewDataSet /&gt; must still leave this type in place, as TestesSemModem checks.
    ''' </summary>
    Public Class RetornoFilaDataTable
        Inherits DataTable

        Public Sub New()
            MyBase.New("RetornoFila")
        End Sub
    End Class
End Class

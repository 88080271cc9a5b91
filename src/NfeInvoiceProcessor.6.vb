Imports Ninject
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Cadastros
Imports Mivorio.Empresarial.Repositorio.Faturamentos
Imports Mivorio.Empresarial.Repositorio.Financeiro
Imports NotaFiscalFaturamento = Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal

Partial Public Class NfeInvoiceProcessor

    Public Sub New(uf As String, versaoNfe As String, notaFiscal As NotaFiscalFaturamento)
        _uf = uf
        _versaoNfe = versaoNfe
        _notaFiscal = notaFiscal
        _codigoUsuario = notaFiscal.CodigoUsuario
        _buscaLogServico = New BuscaLogServico(IoC.Kernel.Get(Of BancoContexto)(), ConexaoBd.nomeBancoDeDados)
        _financeiroRepositorio = New FinanceiroRepositorio(RepositorioBaseEmpresarial.ObterInstancia())
        _faturamentoRepositorio = New FaturamentoRepositorio()
    End Sub

    ''' <summary>Writes NFe\Geradas\&lt;chave&gt;-nfe.xml from the note and returns its key in chave.</summary>
    Public Sub CriaXmlNfeFaturamento(ByRef chave As String, codigoLancamento As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Sub WS_EnviarNFE_3_10(nomeCertificado As String, url As String, chave As String)
        Throw New NotImplementedException()
    End Sub

    Public Sub WS_Retorno_NFE_3_10(nomeCertificado As String, url As String, chave As String, nrTelaNFe As Long, atualizaHistorico As Boolean)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>"1" production, "2" homologation.</summary>
    Public Function Ambiente_NFE() As String
        Throw New NotImplementedException()
    End Function

    Public Function DigitoModulo11(chave As String) As String
        Throw New NotImplementedException()
    End Function

    Public Function Versao_Dados(servico As String) As String
        Throw New NotImplementedException()
    End Function

End Class

Namespace Mivorio.Empresarial.Entities.Faturamento.NotaFiscal

    ''' <summary>A billing note (TBL_NOTAS_FATURAMENTO) with its client.</summary>
    Public Class NotaFiscal
        Implements ILancamentoFiscal

        Public Property Codigo As Integer
        Public Property CodigoEmpresa As Integer
        Public Property CodigoFilial As Integer
        Public Property CodigoUsuario As Integer
        Public Property CodigoEntidade As Integer
        Public Property CodigoSerieNotaFiscal As Integer
        ''' <summary>
        ''' Also exposed through ILancamentoFiscal, so code that takes any fiscal entry reads the
        ''' note's payment method and value the same way.
        ''' </summary>
        Public Property CodigoFormaPagamento As Integer Implements ILancamentoFiscal.CodigoFormaPagamento
        Public Property CodigoCarteira As Integer
        Public Property NumeroDocumento As String
        Public Property Observacao As String
        Public Property Status As Utilitarios.Enums.Faturamento.EStatusLancamento
        ''' <summary>
        ''' The note's total as seen through ILancamentoFiscal.Valor.
        ''' </summary>
        Public Property Valor As Decimal Implements ILancamentoFiscal.Valor
        Public Property PercentualDescontoFinanceiro As Decimal
        Public Property ValorRetencoesServicos As Decimal
        Public Property ValorRetencoesProdutos As Decimal
        Public Property DataEmissao As Date
        Public Property DataCadastro As Date
        Public Property Cliente As Entidades.Entidade
        Public Property ChaveEletronica As String
        ''' <summary>
        ''' Nullable, so a note with no return code stored carries Nothing rather than 0.
        ''' </summary>
        Public Property CodigoStatusNfeRetorno As Integer?
        Public Property StatusRetornoNFe As String
        Public Property IntermediadorMarketPlace As Boolean
        ''' <summary>
        ''' Nullable: a note without an intermediary entity holds Nothing, which cannot be mistaken
        ''' for a code 0.
        ''' </summary>
        Public Property CodigoEntidadeIntermediador As Integer?
    End Class

    ''' <summary>An item of a billing note, as the stock check reads it.</summary>
    Public Class NotaFiscalItem
        ''' <summary>
        ''' Long codes, unlike the Integer codes of NotaFiscal, so assigning between them needs a
        ''' conversion.
        ''' </summary>
        Public Property CodigoCme As Long
        Public Property CodigoMaterial As Long
        Public Property Quantidade As Decimal
        Public Property CodigoLote As String
        Public Property CodigoAlmoxarifado As String
        Public Property MovimentaLimiteCredito As Boolean
        Public Property Exportacao As Boolean
    End Class

End Namespace

Namespace Mivorio.Empresarial.Entities.Faturamento

    ''' <summary>
    ''' The payment method and value any fiscal entry shares; NotaFiscal implements both through its
    ''' own properties.
    ''' </summary>
    Public Interface ILancamentoFiscal
        Property CodigoFormaPagamento As Integer
        Property Valor As Decimal
    End Interface

    ''' <summary>
    ''' Explicit values starting at 1, so an unset value 0 matches no member.
    ''' </summary>
    Public Enum OrigemPagamento
        Pedido = 1
        NotaFiscal = 2
    End Enum

    Public Class FaturamentoConfiguracao
        Public Property DeduzirPercentualDescontoFinanceiro As Boolean
    End Class

End Namespace

Namespace Mivorio.Empresarial.Entities.Faturamento.Enumeradores

    ''' <summary>The NF-e indPag values.</summary>
    Public Enum TipoPagamento
        ''' <summary>
        ''' The numbers are the codes themselves, so casting to Integer gives the value to write;
        ''' renumbering the members would change what is written.
        ''' </summary>
        Vista = 0
        Parcelado = 1
        Outros = 2
    End Enum

End Namespace

Namespace Mivorio.Empresarial.Entities.Financeiro

    Public Class FormaPagamento
        Public Property Descricao As String
        Public Property TipoPagamento As Faturamento.Enumeradores.TipoPagamento
        Public Property FormaPagamentoNfe As Enumeradores.ETipoPagamentoTefNfe
        Public Property VerificarParcelas As Boolean
    End Class

    Public Class Pagamento
        Public Property CodigoFormaPagamento As Integer
        Public Property Valor As Decimal
    End Class

    Public Class PagamentoParcela
        Public Property Valor As Decimal
    End Class

    Public Class Carteira
        Public Property CodigoConvenio As String
    End Class

    Public Class Convenio
        Public Property NossoNumeroIni As String
    End Class

End Namespace

Namespace Mivorio.Empresarial.Entities.Financeiro.Enumeradores

    ''' <summary>The NF-e tPag codes.</summary>
    Public Enum ETipoPagamentoTefNfe
        ''' <summary>
        ''' The values jump from 4 to 90, so an Integer cast to this type can hold numbers that
        ''' match no member; the numbers must stay as they are, being the codes written.
        ''' </summary>
        Dinheiro = 1
        Cheque = 2
        CartaoCredito = 3
        CartaoDebito = 4
        SemPagamento = 90
        Outros = 99
    End Enum

End Namespace

Namespace Mivorio.Empresarial.Entities.Entidades

    Public Class Entidade
        Public Property Codigo As Integer
        Public Property Nome As String
        Public Property NumeroCPFCNPJ As String
    End Class

End Namespace

Namespace Mivorio.Empresarial.Entities.Excecoes

    ''' <summary>A receivable already paid off can't be removed.</summary>
    Public Class TituloBaixadoExcecao
        Inherits Exception

        ''' <summary>
        ''' Carries only a message, with no inner exception.
        ''' </summary>
        Public Sub New(mensagem As String)
            MyBase.New(mensagem)
        End Sub
    End Class

End Namespace

Namespace Mivorio.Empresarial.Entities.Filial

    Public Class SerieNota
        Public Property Codigo As Integer
        Public Property Especie As String
    End Class

End Namespace

Namespace Mivorio.Empresarial.Entities.Estoque.RecalculoEstoque

    ''' <summary>
    ''' Progress of a stock recalculation as reported to whoever shows it: a text, the record being
    ''' processed and a count.
    ''' </summary>
    Public Class DadosProgressoRecalculo
        Public Property DescricaoProgesso As String
        Public Property CodigoRegistroAtual As String
        Public Property QuantidadeRegistro As Integer
        Public Property DescricaoRegistro As String
    End Class

End Namespace

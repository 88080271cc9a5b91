Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Namespace Mivorio.Empresarial.Utilitarios

    ''' <summary>Marks a class whose interfaces the program binds in its IoC kernel by itself.</summary>
    Public Interface IAutoInjecao
    End Interface

    Public Class UtilitarioLogger

        ''' <summary>Appends a timestamped line to LogDev.txt beside the program.</summary>
        Public Shared Sub GerarLogDev(mensagem As String)
            Throw New NotImplementedException()
        End Sub

    End Class

    Public Class UtilitarioTexto

        Public Shared Function AtualizarValorEmTextoDeCampoEspecifico(valor As Double, texto As String, rotulo As String) As String
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Utilitarios.DadosConexao

    ''' <summary>Where the reports connect: server, database and login.</summary>
    Public Class ConexaoDados
        Public Property Servidor As String
        Public Property BancoDados As String
        Public Property Usuario As String
        Public Property Senha As String
    End Class

End Namespace

Namespace Mivorio.Empresarial.Utilitarios.Enums.Faturamento

    Public Enum EStatusLancamento
        Liberado = 1
        Faturado = 2
        FaturadoComErros = 3
        Importado = 5
    End Enum

End Namespace

Namespace Mivorio.Empresarial.Utilitarios.Seguranca

    Public Class UtilitarioCertificadoDigital

        ''' <summary>The certificates of the current user's store that have this serial number.</summary>
        Public Shared Function AcharCertificado(numeroSerie As String, loja As StoreName) As X509Certificate2Collection
            Throw New NotImplementedException()
        End Function

        ''' <summary>Lets the user pick a certificate of the current user's store; Nothing when cancelled.</summary>
        Public Shared Function ObterCertificado(ByRef erro As String, somenteValidos As Boolean) As X509Certificate2
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace

Namespace Mivorio.Empresarial.Bibliotecas.Geral.Utils

    Public Enum PeriodicidadeIntegracao
        Diaria = 1
        Horaria = 2
    End Enum

End Namespace

Namespace Mivorio.Empresarial.IntegracaoTributario

    ''' <summary>Writes the framework's messages to TBL_LOG.</summary>
    Public Class Log

        Public Shared Sub GravarLog(texto As String)
            DBO.RepositorioBaseEmpresarial.ObterInstancia().ExecutarComando(
                "INSERT INTO TBL_LOG (CD_USUARIO, CD_CHAVE_TABELA, CD_FORMULARIO, DS_FORMULARIO, DS_NOMEFORM, DT_LOG, DS_CAMPO, DS_DADOS_ATUAIS, DS_DADOS_ANTERIORES, DS_TABELA) " &
                "VALUES (0, 0, 0, 'ServerAPP', '', GETDATE(), '', ?, '', '')", texto)
        End Sub

    End Class

    ''' <summary>Sends the documents waiting for the tax integration to the integration partner.</summary>
    Public Class GerenciadorIntegracaoAutomatizada
        Private ReadOnly _codigoUsuario As Integer
        Private ReadOnly _origem As String

        Public Sub New(codigoUsuario As Integer, origem As String)
            _codigoUsuario = codigoUsuario
            _origem = origem
        End Sub

        Public Sub IniciarIntegracao()
            Throw New NotImplementedException()
        End Sub

    End Class

End Namespace

Namespace Mivorio.Empresarial.IntegracaoTributario.Enumerador

    Public Enum TipoLancamentoImpostoServico
        Pedido = 1
        NotaFiscal = 2
    End Enum

End Namespace

Namespace Mivorio.Empresarial.IntegracaoTributario.Servico.RegrasImpostoServico

    ''' <summary>The tax base of the services of an order or note.</summary>
    Public Class LancamentoImpostoServico
        Private ReadOnly _tipo As Enumerador.TipoLancamentoImpostoServico

        Public Sub New(tipo As Enumerador.TipoLancamentoImpostoServico)
            _tipo = tipo
        End Sub

        ' The ISS base of the order's service items: their value.
        Public Sub GerarBaseCalculoImpostosServicos(codigoLancamento As Integer)
            DBO.RepositorioBaseEmpresarial.ObterInstancia().ExecutarComando(
                "UPDATE TBL_PEDIDOS_ITENS SET VL_BASE_ISS = CASE WHEN (SELECT X_SERVICO FROM TBL_MATERIAIS M WHERE M.CD_MATERIAL = TBL_PEDIDOS_ITENS.CD_MATERIAL) = 1 THEN VL_TOTAL ELSE 0 END WHERE CD_PEDIDO = ?", codigoLancamento)
        End Sub

    End Class

End Namespace

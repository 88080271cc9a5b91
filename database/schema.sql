-- The ERP's tables, views and procedures that nServerApp uses, in PostgreSQL's dialect (PostgreSQL
-- stands in for SQL Server here). Run stubs/ADODB/sqlserver_compat.sql first: text columns are
-- citext, SQL Server bit columns are smallint (0/1), datetime is timestamp.

-- Licence of the installation; every value is stored encrypted by the program (Cryptografia).
CREATE TABLE TBL_CONFIGURACOES_PERSONALIZACAO (
    CD_ID                       serial PRIMARY KEY,
    NR_CNPJCPF                  citext,
    NR_EMPRESAS_LIBERADAS       citext,
    NR_ACESSOS_LIBERADOS        citext,
    NR_COMPUTADOR               citext,
    NR_CODIGO_REGISTRO          citext,
    DS_DATABASE                 citext,
    DS_REVENDA                  citext,
    X_PDV                       citext,
    X_FATURAMENTO               citext,
    X_FINANCEIRO                citext,
    X_CRM                       citext,
    X_ESTOQUE                   citext,
    X_COMPRAS                   citext,
    X_NFE                       citext,
    X_CTE                       citext,
    X_AGRICOLA                  citext,
    X_EXPORTAR                  citext,
    X_WEBSERVICE_PERSONALIZACAO citext,
    X_NFSE                      citext,
    X_SPED                      citext,
    X_PEDIDO_WEB                citext,
    DS_FILIAL_NAO_UTILIZA_PDV   citext,
    X_ARMAZENA_XML              citext,
    CD_ID_MIVORIO               citext,
    CD_TIPO_EMPRESA             citext,
    CD_REVENDA_MIVORIO          citext,
    X_DDA                       citext,
    X_PDV_STANDALONE            citext,
    NR_QUANTIDADE_CAIXAS        citext,
    DT_EXPIRACAO                citext,
    CHECKSUM                    citext
);

CREATE TABLE TBL_EMPRESAS (
    CD_EMPRESA     serial PRIMARY KEY,
    CD_ENTIDADE    integer,
    CD_USUARIO     integer,
    CD_USUARIOAT   integer,
    DS_EMPRESA     citext,
    NR_CNPJCPF     citext,
    DT_CADASTRO    timestamp,
    DT_ATUALIZACAO timestamp
);

CREATE TABLE TBL_CONFIGURACOES_SERVER_APP (
    CD_ID                        serial PRIMARY KEY,
    X_SERVER_ATIVO               citext,
    X_ESTOQUE_IMPORTACAO_DADOS   smallint NOT NULL DEFAULT 0,
    X_CONTADOR_NULOS             smallint NOT NULL DEFAULT 0,
    X_CONTROLA_APENAS_LICENCA    smallint NOT NULL DEFAULT 0,
    NR_LINHAS_PROCESSAMENTO_NULO integer,
    X_SERVIDOR_STANDALONE        smallint NOT NULL DEFAULT 0,
    X_ELIMINAR_DUPLICACAO_KARDEX smallint NOT NULL DEFAULT 0,
    CD_SERIE                     integer,
    NR_SEGUNDOS                  integer,
    CD_METODO_CAL_CUSTO_MEDIO    integer,
    X_MATERIAL_ESTOQUE_AUDITADO  integer,
    DT_MATERIAL_ESTOQUE_AUDITADO timestamp
);

CREATE TABLE TBL_CONFIGURACOES_PADRAO_SISTEMA (
    CD_ID                               serial PRIMARY KEY,
    X_RECALCULAR_CUSTO_CONTAGEM         smallint NOT NULL DEFAULT 0,
    NR_HORA_EXECUTAR_INTEGRACAO_BASF    integer,
    NR_HORA_EXECUTAR_AJUSTES            integer,
    NR_HORA_EXECUTAR_INTEGRACAO_BAYER   integer,
    NR_HORA_EXECUTAR_BACKUP             integer,
    X_AJUSTEIDENTITY                    smallint NOT NULL DEFAULT 0,
    DT_INTERVALO_GERACAO_ARQUIVOS       timestamp,
    DS_DIRETORIO_GERACAO_ARQUIVOS_DANFE citext,
    X_CONTABILIZAR                      smallint NOT NULL DEFAULT 0,
    X_FECHAR_SERVER_APP                 smallint NOT NULL DEFAULT 0
);

CREATE TABLE TBL_EMPRESAS_CONFIGURACOES_INTEGRACAO (
    CD_ID                     serial PRIMARY KEY,
    CD_EMPRESA                integer,
    X_INTEGRACAO_AUTOMATIZADA smallint NOT NULL DEFAULT 0
);

-- Order settings of a company's branch, the Mercos integration's included.
CREATE TABLE TBL_PEDIDOS_CONFIGURACOES (
    CD_ID                               serial PRIMARY KEY,
    CD_EMPRESA                          integer,
    CD_FILIAL                           integer,
    DS_MOBILE_CHAVE_APLICACAO           citext,
    DS_MOBILE_CHAVE_EMPRESA             citext,
    X_INTEGRAR_PRODUTOS_MERCOS          smallint NOT NULL DEFAULT 0,
    X_INTEGRAR_PROMOCOES_MERCOS         smallint NOT NULL DEFAULT 0,
    X_EXPORTAR_CLIENTES_MERCOS          smallint NOT NULL DEFAULT 0,
    X_IMPORTAR_CLIENTES_MERCOS          smallint NOT NULL DEFAULT 0,
    X_INTEGRAR_FINANCEIRO_MERCOS        smallint NOT NULL DEFAULT 0,
    X_INTEGRAR_ESTOQUE_MERCOS           smallint NOT NULL DEFAULT 0,
    X_INTEGRAR_PEDIDOS_MERCOS           smallint NOT NULL DEFAULT 0,
    X_INTEGRAR_NOTAS_FISCAIS_MERCOS     smallint NOT NULL DEFAULT 0,
    NR_INTEGRACAO_AUTOMATIZADA          integer,
    HR_INTEGRACAO_AUTOMATIZADA_MERCOS   timestamp
);

-- Stock ledger: one row per movement of a material.
CREATE TABLE TBL_MATERIAIS_KARDEX_ESTOQUE (
    CD_ID          serial PRIMARY KEY,
    CD_EMPRESA     integer,
    CD_FILIAL      integer,
    CD_ORIGEM      integer,
    CD_LANCAMENTO  integer,
    CD_ITEM        integer,
    CD_MATERIAL    integer,
    DT_LANCAMENTO  timestamp,
    NR_ANTERIOR    numeric,
    NR_ENTRADA     numeric,
    NR_SAIDA       numeric,
    NR_SALDO       numeric,
    CD_CONTADOR    integer
);

CREATE TABLE TBL_LOG (
    CD_LOG              serial PRIMARY KEY,
    CD_USUARIO          integer,
    CD_CHAVE_TABELA     integer,
    CD_FORMULARIO       integer,
    DS_FORMULARIO       citext,
    DS_NOMEFORM         citext,
    DT_LOG              timestamp,
    DS_CAMPO            citext,
    DS_DADOS_ATUAIS     citext,
    DS_DADOS_ANTERIORES citext,
    DS_TABELA           citext
);

CREATE TABLE TBL_HISTORICO_ERROS (
    CD_ID             serial PRIMARY KEY,
    CD_USUARIO        integer,
    DS_FORM           citext,
    DS_ERRO           citext,
    DS_ERRO_ADICIONAL citext,
    DT_CADASTRO       timestamp DEFAULT getdate()
);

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
    X_FINALIZOU_AUDITORIA        smallint NOT NULL DEFAULT 0,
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
    X_FECHAR_SERVER_APP                 smallint NOT NULL DEFAULT 0,
    DS_DIRETORIO_BACKUP                 citext,
    DS_DIRETORIO_INTEGRACAO_ACCERA      citext
);

-- The automatic tax integration of a company: on or off, and the partner's address.
CREATE TABLE TBL_EMPRESAS_CONFIGURACOES_INTEGRACAO (
    CD_ID                     serial PRIMARY KEY,
    CD_EMPRESA                integer,
    X_INTEGRACAO_AUTOMATIZADA smallint NOT NULL DEFAULT 0,
    DS_URL_INTEGRACAO         citext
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
    CD_CONTADOR    integer,
    X_ESTOQUE      smallint NOT NULL DEFAULT 1,
    DT_HORA_LCTO   timestamp
);

-- Cost ledger: the same movements, numbered on their own.
CREATE TABLE TBL_MATERIAIS_KARDEX_CUSTO (LIKE TBL_MATERIAIS_KARDEX_ESTOQUE INCLUDING DEFAULTS);
ALTER TABLE TBL_MATERIAIS_KARDEX_CUSTO ALTER COLUMN CD_ID SET DEFAULT nextval(pg_get_serial_sequence('TBL_MATERIAIS_KARDEX_ESTOQUE', 'cd_id'));
ALTER TABLE TBL_MATERIAIS_KARDEX_CUSTO ADD PRIMARY KEY (CD_ID);

-- Stock of a material at a branch.
CREATE TABLE TBL_MATERIAIS_ESTOQUE (
    CD_EMPRESA            integer,
    CD_FILIAL             integer,
    CD_MATERIAL           integer,
    NR_ESTOQUE_DISPONIVEL numeric NOT NULL DEFAULT 0,
    X_CALCESTOQUE         smallint NOT NULL DEFAULT 0,
    DT_ATUALIZACAO        timestamp,
    DS_MD5_ESTOQUE        citext,
    DS_MD5_CD_MATERIAL    citext,
    DS_MD5_DT_MOVKARDEX   citext,
    PRIMARY KEY (CD_EMPRESA, CD_FILIAL, CD_MATERIAL)
);

-- Document items waiting for the stock recalculation.
CREATE TABLE TBL_MATERIAIS_ESTOQUE_FILA (
    CD_ID                 serial PRIMARY KEY,
    CD_EMPRESA            integer,
    CD_FILIAL             integer,
    CD_ORIGEM             integer,
    CD_LANCAMENTO         integer,
    CD_ID_ITEM_LANCAMENTO integer,
    CD_MATERIAL           integer,
    DT_CADASTRO           timestamp DEFAULT getdate(),
    DT_MOVKARDEX          timestamp,
    DT_HORA_LCTO          timestamp,
    X_OK                  smallint NOT NULL DEFAULT 0,
    DT_PROCESSAMENTO      timestamp
);

-- Purchases (origin 1) and billing notes (origin 41), the documents that move stock here.
CREATE TABLE TBL_COMPRAS_NOTAFISCAL_ENTRADA (
    CD_STATUS       integer NOT NULL DEFAULT 1,
    CD_ENTRADA      serial PRIMARY KEY,
    CD_EMPRESA      integer,
    CD_FILIAL       integer,
    DT_ENTRADA      timestamp,
    DT_CANCELAMENTO timestamp
);

CREATE TABLE TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS (
    CD_ID        serial PRIMARY KEY,
    CD_ENTRADA   integer,
    CD_MATERIAL  integer,
    NR_QUANTIDADE numeric
);

CREATE TABLE TBL_NOTAS_FATURAMENTO (
    CD_STATUS       integer NOT NULL DEFAULT 1,
    CD_LANCAMENTO   serial PRIMARY KEY,
    CD_EMPRESA      integer,
    CD_FILIAL       integer,
    DT_EMISSAO      timestamp,
    DT_CANCELAMENTO timestamp,
    X_INTEGRADO     smallint NOT NULL DEFAULT 0,
    DT_INTEGRACAO   timestamp
);

CREATE TABLE TBL_NOTAS_FATURAMENTO_ITENS (
    CD_ID            serial PRIMARY KEY,
    CD_LANCAMENTO    integer,
    CD_MATERIAL      integer,
    NR_QUANTIDADE    numeric,
    CD_LOTE          integer,
    CD_ALMOXARIFADO  integer
);

-- Notes issued outside billing: operation 1 enters stock, 2 leaves it.
CREATE TABLE TBL_NOTAS_EMITIDAS (
    CD_STATUS       integer NOT NULL DEFAULT 1,
    CD_NOTA         serial PRIMARY KEY,
    CD_EMPRESA      integer,
    CD_FILIAL       integer,
    CD_OPERACAO     integer,
    DT_EMISSAO      timestamp,
    DT_CANCELAMENTO timestamp
);

CREATE TABLE TBL_NOTAS_EMITIDAS_ITENS (
    CD_ID           serial PRIMARY KEY,
    CD_NOTA         integer,
    CD_MATERIAL     integer,
    NR_QUANTIDADE   numeric,
    CD_LOTE         integer,
    CD_ALMOXARIFADO integer
);

-- The stock movements of each origin, as PROCEDURE_CALCULA_ESTOQUE writes them to the ledgers.
CREATE VIEW SEL_CALCULA_ESTOQUE_COMPRAS_NOTAFISCAL_ENTRADA AS
SELECT N.CD_ENTRADA, N.CD_ENTRADA AS CD_LANCAMENTO, I.CD_ID, N.CD_EMPRESA, N.CD_FILIAL, I.CD_MATERIAL,
       N.DT_ENTRADA AS DT_LANCAMENTO, I.NR_QUANTIDADE AS NR_ENTRADA, 0::numeric AS NR_SAIDA
FROM TBL_COMPRAS_NOTAFISCAL_ENTRADA N JOIN TBL_COMPRAS_NOTAFISCAL_ENTRADA_ITENS I ON I.CD_ENTRADA = N.CD_ENTRADA
WHERE N.DT_CANCELAMENTO IS NULL;

CREATE VIEW SEL_CALCULA_ESTOQUE_NOTAS_FATURAMENTO AS
SELECT N.CD_LANCAMENTO, I.CD_ID, N.CD_EMPRESA, N.CD_FILIAL, I.CD_MATERIAL,
       N.DT_EMISSAO AS DT_LANCAMENTO, 0::numeric AS NR_ENTRADA, I.NR_QUANTIDADE AS NR_SAIDA
FROM TBL_NOTAS_FATURAMENTO N JOIN TBL_NOTAS_FATURAMENTO_ITENS I ON I.CD_LANCAMENTO = N.CD_LANCAMENTO
WHERE N.DT_CANCELAMENTO IS NULL AND N.CD_STATUS <> 4; -- 4: the note's billing was cancelled

CREATE VIEW SEL_CALCULA_ESTOQUE_NOTAS_EMITIDAS_ENTRADAS AS
SELECT N.CD_NOTA, N.CD_NOTA AS CD_LANCAMENTO, I.CD_ID, N.CD_EMPRESA, N.CD_FILIAL, I.CD_MATERIAL,
       N.DT_EMISSAO AS DT_LANCAMENTO, I.NR_QUANTIDADE AS NR_ENTRADA, 0::numeric AS NR_SAIDA
FROM TBL_NOTAS_EMITIDAS N JOIN TBL_NOTAS_EMITIDAS_ITENS I ON I.CD_NOTA = N.CD_NOTA
WHERE N.DT_CANCELAMENTO IS NULL AND N.CD_OPERACAO = 1;

CREATE VIEW SEL_CALCULA_ESTOQUE_NOTAS_EMITIDAS_SAIDAS AS
SELECT N.CD_NOTA, N.CD_NOTA AS CD_LANCAMENTO, I.CD_ID, N.CD_EMPRESA, N.CD_FILIAL, I.CD_MATERIAL,
       N.DT_EMISSAO AS DT_LANCAMENTO, 0::numeric AS NR_ENTRADA, I.NR_QUANTIDADE AS NR_SAIDA
FROM TBL_NOTAS_EMITIDAS N JOIN TBL_NOTAS_EMITIDAS_ITENS I ON I.CD_NOTA = N.CD_NOTA
WHERE N.DT_CANCELAMENTO IS NULL AND N.CD_OPERACAO = 2;

-- Point-of-sale sales (origin 44).
CREATE TABLE TBL_PDV (
    CD_PDV          serial PRIMARY KEY,
    CD_STATUS       integer NOT NULL DEFAULT 1,
    CD_EMPRESA      integer,
    CD_FILIAL       integer,
    DT_EMISSAO      timestamp,
    DT_CANCELAMENTO timestamp
);

CREATE TABLE TBL_PDV_ITENS (
    CD_ID         serial PRIMARY KEY,
    CD_PDV        integer,
    CD_MATERIAL   integer,
    NR_QUANTIDADE numeric
);

CREATE VIEW SEL_CALCULA_ESTOQUE_PDV AS
SELECT N.CD_PDV AS CD_LANCAMENTO, I.CD_ID, N.CD_EMPRESA, N.CD_FILIAL, I.CD_MATERIAL,
       N.DT_EMISSAO AS DT_LANCAMENTO, 0::numeric AS NR_ENTRADA, I.NR_QUANTIDADE AS NR_SAIDA
FROM TBL_PDV N JOIN TBL_PDV_ITENS I ON I.CD_PDV = N.CD_PDV
WHERE N.DT_CANCELAMENTO IS NULL;

-- Each origin's movements by issue date, for the hourly audit of the day's documents.
CREATE VIEW SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_NFC AS
SELECT CD_EMPRESA, CD_FILIAL, CD_LANCAMENTO, DT_LANCAMENTO AS DT_EMISSAO, CD_MATERIAL, CD_ID, 1 AS CD_ORIGEM FROM SEL_CALCULA_ESTOQUE_COMPRAS_NOTAFISCAL_ENTRADA;
CREATE VIEW SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_ENTRADAS_NFO AS
SELECT CD_EMPRESA, CD_FILIAL, CD_LANCAMENTO, DT_LANCAMENTO AS DT_EMISSAO, CD_MATERIAL, CD_ID, 2 AS CD_ORIGEM FROM SEL_CALCULA_ESTOQUE_NOTAS_EMITIDAS_ENTRADAS;
CREATE VIEW SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_NFV AS
SELECT CD_EMPRESA, CD_FILIAL, CD_LANCAMENTO, DT_LANCAMENTO AS DT_EMISSAO, CD_MATERIAL, CD_ID, 41 AS CD_ORIGEM FROM SEL_CALCULA_ESTOQUE_NOTAS_FATURAMENTO;
CREATE VIEW SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_SAIDAS_NFO AS
SELECT CD_EMPRESA, CD_FILIAL, CD_LANCAMENTO, DT_LANCAMENTO AS DT_EMISSAO, CD_MATERIAL, CD_ID, 43 AS CD_ORIGEM FROM SEL_CALCULA_ESTOQUE_NOTAS_EMITIDAS_SAIDAS;
CREATE VIEW SEL_MATERIAIS_AUDITORIA_ESTOQUE_MOVIMENTACAO_PDV AS
SELECT CD_EMPRESA, CD_FILIAL, CD_LANCAMENTO, DT_LANCAMENTO AS DT_EMISSAO, CD_MATERIAL, CD_ID, 44 AS CD_ORIGEM FROM SEL_CALCULA_ESTOQUE_PDV;

-- The ledgers' balances as each audit found them.
CREATE TABLE TBL_MATERIAIS_ESTOQUE_AUDITADO (
    CD_ID               serial PRIMARY KEY,
    CD_EMPRESA          integer,
    CD_FILIAL           integer,
    CD_MATERIAL         integer,
    DT_AUDITORIA        timestamp,
    DT_POSICAO          timestamp,
    CD_CONTADOR_CUSTO   integer,
    NR_SALDO_CUSTO      numeric,
    CD_CONTADOR_ESTOQUE integer,
    NR_SALDO_ESTOQUE    numeric
);

-- Writes a document item's rows in both ledgers anew, without counters, from its origin's view
-- (none when the document is cancelled), and refreshes the material's available stock.
CREATE PROCEDURE PROCEDURE_CALCULA_ESTOQUE(p_empresa integer, p_origem integer, p_lancamento integer, p_item integer,
                                           p_data text, p_filial integer, p_material integer)
LANGUAGE plpgsql AS $$
DECLARE
    v_view text := CASE p_origem WHEN 1 THEN 'sel_calcula_estoque_compras_notafiscal_entrada'
                                 WHEN 2 THEN 'sel_calcula_estoque_notas_emitidas_entradas'
                                 WHEN 41 THEN 'sel_calcula_estoque_notas_faturamento'
                                 WHEN 43 THEN 'sel_calcula_estoque_notas_emitidas_saidas'
                                 WHEN 44 THEN 'sel_calcula_estoque_pdv' END;
    v_ledger text;
BEGIN
    FOREACH v_ledger IN ARRAY ARRAY['tbl_materiais_kardex_estoque', 'tbl_materiais_kardex_custo'] LOOP
        EXECUTE format('DELETE FROM %I WHERE cd_origem = $1 AND cd_lancamento = $2 AND cd_item = $3 AND cd_material = $4', v_ledger)
            USING p_origem, p_lancamento, p_item, p_material;
        IF v_view IS NOT NULL THEN
            EXECUTE format('INSERT INTO %I (cd_empresa, cd_filial, cd_origem, cd_lancamento, cd_item, cd_material, dt_lancamento, dt_hora_lcto, nr_entrada, nr_saida)
                            SELECT cd_empresa, cd_filial, $1, cd_lancamento, cd_id, cd_material, dt_lancamento, getdate(), nr_entrada, nr_saida
                            FROM %I WHERE cd_lancamento = $2 AND cd_id = $3 AND cd_material = $4', v_ledger, v_view)
                USING p_origem, p_lancamento, p_item, p_material;
        END IF;
    END LOOP;
    INSERT INTO tbl_materiais_estoque (cd_empresa, cd_filial, cd_material) VALUES (p_empresa, p_filial, p_material)
        ON CONFLICT DO NOTHING;
    UPDATE tbl_materiais_estoque
       SET nr_estoque_disponivel = coalesce((SELECT sum(nr_entrada) - sum(nr_saida) FROM tbl_materiais_kardex_estoque K
                                             WHERE K.cd_empresa = p_empresa AND K.cd_filial = p_filial AND K.cd_material = p_material AND K.x_estoque = 1), 0),
           dt_atualizacao = getdate()
     WHERE cd_empresa = p_empresa AND cd_filial = p_filial AND cd_material = p_material;
END $$;

-- Lot and warehouse balances of a material, from the stock ledger's lot and warehouse rows.
CREATE TABLE TBL_MATERIAIS_KARDEX_ESTOQUE_LOTES (
    CD_ID serial PRIMARY KEY, CD_LOTE integer, CD_MATERIAL integer, CD_ORIGEM integer, CD_LANCAMENTO integer,
    CD_FILIAL integer, NR_ENTRADA numeric, NR_SAIDA numeric);
CREATE TABLE TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO (
    CD_ID serial PRIMARY KEY, CD_ALMOXARIFADO integer, CD_MATERIAL integer, CD_ORIGEM integer, CD_LANCAMENTO integer,
    CD_FILIAL integer, NR_ENTRADA numeric, NR_SAIDA numeric);
CREATE TABLE TBL_MATERIAIS_LOTES (
    CD_LOTE integer, CD_MATERIAL integer, NR_SALDO numeric NOT NULL DEFAULT 0, PRIMARY KEY (CD_LOTE, CD_MATERIAL));
CREATE TABLE TBL_MATERIAIS_ALMOXARIFADOS (
    CD_ALMOXARIFADO integer, CD_MATERIAL integer, NR_SALDO numeric NOT NULL DEFAULT 0, PRIMARY KEY (CD_ALMOXARIFADO, CD_MATERIAL));

CREATE PROCEDURE SP_CALCULA_ESTOQUE_LOTES(p_lote integer, p_material integer)
LANGUAGE sql AS $$
    INSERT INTO tbl_materiais_lotes (cd_lote, cd_material, nr_saldo)
    SELECT p_lote, p_material, coalesce(sum(nr_entrada) - sum(nr_saida), 0) FROM tbl_materiais_kardex_estoque_lotes
     WHERE cd_lote = p_lote AND cd_material = p_material
    ON CONFLICT (cd_lote, cd_material) DO UPDATE SET nr_saldo = excluded.nr_saldo;
$$;

CREATE PROCEDURE SP_CALCULA_ESTOQUE_ALMOXARIFADO(p_almoxarifado integer, p_material integer)
LANGUAGE sql AS $$
    INSERT INTO tbl_materiais_almoxarifados (cd_almoxarifado, cd_material, nr_saldo)
    SELECT p_almoxarifado, p_material, coalesce(sum(nr_entrada) - sum(nr_saida), 0) FROM tbl_materiais_kardex_estoque_almoxarifado
     WHERE cd_almoxarifado = p_almoxarifado AND cd_material = p_material
    ON CONFLICT (cd_almoxarifado, cd_material) DO UPDATE SET nr_saldo = excluded.nr_saldo;
$$;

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

-- Materials queued for a ledger audit, and the audit's results.
CREATE TABLE TMP_MATERIAIS_AUDITORIA_AUXILIAR (
    CD_ID serial PRIMARY KEY, CD_MATERIAL integer, CD_FILIAL integer);
CREATE TABLE TMP_MATERIAIS_MANUTENCAO_ESTOQUE_AUDITADO (
    CD_ID serial PRIMARY KEY, CD_MATERIAL integer, CD_FILIAL integer, X_EXECUTOU_AUDITORIA smallint NOT NULL DEFAULT 0);

-- After a server restart SQL Server's identities jump ahead; this sets each identity (serial)
-- of the ERP's tables back to the highest key in use.
CREATE PROCEDURE RESETORDERIDENTITYAFTERRESTART()
LANGUAGE plpgsql AS $$
DECLARE
    v record;
BEGIN
    FOR v IN SELECT c.table_name, c.column_name, pg_get_serial_sequence(c.table_name, c.column_name) AS sequencia
             FROM information_schema.columns c
             WHERE c.table_schema = 'public' AND pg_get_serial_sequence(c.table_name, c.column_name) IS NOT NULL LOOP
        EXECUTE format('SELECT setval(%L, coalesce((SELECT max(%I) FROM %I), 0) + 1, false)', v.sequencia, v.column_name, v.table_name);
    END LOOP;
END $$;

-- BASF's product-stock table: the available stock of each material, as the BASF integration reads it.
CREATE TABLE TMP_BASF_PRODUCTSTOCK (
    CD_EMPRESA  integer,
    CD_FILIAL   integer,
    CD_MATERIAL integer,
    NR_ESTOQUE  numeric,
    DT_GERACAO  timestamp
);

CREATE PROCEDURE PROCEDURE_TMP_BASF_PRODUCTSTOCK()
LANGUAGE sql AS $$
    DELETE FROM tmp_basf_productstock;
    INSERT INTO tmp_basf_productstock (cd_empresa, cd_filial, cd_material, nr_estoque, dt_geracao)
    SELECT cd_empresa, cd_filial, cd_material, nr_estoque_disponivel, getdate() FROM tbl_materiais_estoque;
$$;

-- Orders (those received through the API wait for their taxes) and their items.
ALTER TABLE TBL_EMPRESAS ADD COLUMN AL_PIS numeric NOT NULL DEFAULT 0, ADD COLUMN AL_COFINS numeric NOT NULL DEFAULT 0,
    ADD COLUMN AL_IBS numeric NOT NULL DEFAULT 0, ADD COLUMN AL_CBS numeric NOT NULL DEFAULT 0;

CREATE TABLE TBL_MATERIAIS (
    CD_MATERIAL serial PRIMARY KEY,
    DS_MATERIAL citext,
    AL_IPI      numeric,
    X_SERVICO   smallint NOT NULL DEFAULT 0
);

-- Operation codes (CME) and the ICMS rate each applies.
CREATE TABLE TBL_CME (
    CD_CME  serial PRIMARY KEY,
    DS_CME  citext,
    AL_ICMS numeric NOT NULL DEFAULT 0
);

CREATE TABLE TBL_PEDIDOS (
    CD_PEDIDO                 serial PRIMARY KEY,
    CD_EMPRESA                integer,
    CD_FILIAL                 integer,
    CD_ENTIDADE               integer,
    DT_PEDIDO                 timestamp DEFAULT getdate(),
    X_PEDIDO_API              smallint NOT NULL DEFAULT 0,
    CD_STATUS_CALCULO_IMPOSTO integer NOT NULL DEFAULT 0, -- 0 pending, 1 processed, 2 not processed
    VL_FRETE                  numeric NOT NULL DEFAULT 0,
    VL_PRODUTOS               numeric NOT NULL DEFAULT 0,
    VL_IPI                    numeric NOT NULL DEFAULT 0,
    VL_ICMS                   numeric NOT NULL DEFAULT 0,
    VL_PIS                    numeric NOT NULL DEFAULT 0,
    VL_COFINS                 numeric NOT NULL DEFAULT 0,
    VL_BASE_ISS               numeric NOT NULL DEFAULT 0,
    VL_IBS                    numeric NOT NULL DEFAULT 0,
    VL_CBS                    numeric NOT NULL DEFAULT 0,
    VL_TOTAL                  numeric NOT NULL DEFAULT 0
);

CREATE TABLE TBL_PEDIDOS_ITENS (
    CD_PEDIDO          integer,
    CD_ITEM            integer,
    CD_MATERIAL        integer,
    CD_CME             integer,
    NR_QUANTIDADE      numeric NOT NULL DEFAULT 0,
    VL_UNITARIO        numeric NOT NULL DEFAULT 0,
    VL_TOTAL           numeric NOT NULL DEFAULT 0,
    VL_FRETE_RATEADO   numeric NOT NULL DEFAULT 0,
    AL_IPI             numeric NOT NULL DEFAULT 0,
    VL_IPI             numeric NOT NULL DEFAULT 0,
    VL_BASE_ICMS       numeric NOT NULL DEFAULT 0,
    AL_ICMS            numeric NOT NULL DEFAULT 0,
    VL_ICMS            numeric NOT NULL DEFAULT 0,
    AL_PIS             numeric NOT NULL DEFAULT 0,
    VL_PIS             numeric NOT NULL DEFAULT 0,
    AL_COFINS          numeric NOT NULL DEFAULT 0,
    VL_COFINS          numeric NOT NULL DEFAULT 0,
    VL_BASE_ISS        numeric NOT NULL DEFAULT 0,
    PRIMARY KEY (CD_PEDIDO, CD_ITEM)
);

-- Apportions the order's freight over its items by their value.
CREATE PROCEDURE SP_RATEIO_CUSTO_PEDIDOS(p_pedido integer)
LANGUAGE sql AS $$
    UPDATE tbl_pedidos_itens I
       SET vl_frete_rateado = round(P.vl_frete * I.vl_total / nullif((SELECT sum(vl_total) FROM tbl_pedidos_itens WHERE cd_pedido = p_pedido), 0), 2)
      FROM tbl_pedidos P
     WHERE P.cd_pedido = I.cd_pedido AND I.cd_pedido = p_pedido;
$$;

-- Totals the order's items and taxes into its header.
CREATE PROCEDURE SP_TOTAL_PEDIDOS(p_pedido integer)
LANGUAGE sql AS $$
    UPDATE tbl_pedidos P
       SET vl_produtos = T.produtos, vl_ipi = T.ipi, vl_icms = T.icms, vl_pis = T.pis, vl_cofins = T.cofins,
           vl_base_iss = T.base_iss, vl_total = T.produtos + T.ipi + P.vl_frete
      FROM (SELECT coalesce(sum(vl_total), 0) AS produtos, coalesce(sum(vl_ipi), 0) AS ipi, coalesce(sum(vl_icms), 0) AS icms,
                   coalesce(sum(vl_pis), 0) AS pis, coalesce(sum(vl_cofins), 0) AS cofins, coalesce(sum(vl_base_iss), 0) AS base_iss
              FROM tbl_pedidos_itens WHERE cd_pedido = p_pedido) T
     WHERE P.cd_pedido = p_pedido;
$$;

-- Errors of the e-commerce and Mercos mobile integrations, written to the daily log file and cleared.
CREATE TABLE TBL_EMPRESAS_ECOMMERCE_LOG_ERROS (
    CD_ID                serial PRIMARY KEY,
    CD_EMPRESA           integer,
    CD_FILIAL            integer,
    CD_REGISTRO          citext,
    CD_REGISTRO_PAI      citext,
    DS_ERRO              citext,
    DS_RETORNO           citext,
    DT_CADASTRO          timestamp DEFAULT getdate(),
    DT_ATUALIZACAO       timestamp,
    DS_TIPO_SERVICO      citext
);

-- Clients, receivables, promotions and note divergences the Mercos mobile integration exchanges.
ALTER TABLE TBL_PEDIDOS_CONFIGURACOES ADD COLUMN DS_URL_MERCOS citext;
ALTER TABLE TBL_PEDIDOS ADD COLUMN CD_PEDIDO_MERCOS integer;
CREATE TABLE TBL_CLIENTES (
    CD_CLIENTE        serial PRIMARY KEY,
    DS_NOME           citext,
    NR_CNPJCPF        citext,
    CD_CLIENTE_MERCOS integer
);
CREATE TABLE TBL_CONTAS_RECEBER (
    CD_ID         serial PRIMARY KEY,
    CD_CLIENTE    integer,
    DT_VENCIMENTO timestamp,
    VL_SALDO      numeric NOT NULL DEFAULT 0
);
CREATE TABLE TBL_PROMOCOES (
    CD_ID       serial PRIMARY KEY,
    CD_MATERIAL integer,
    VL_PRECO    numeric,
    DT_INICIO   timestamp,
    DT_FIM      timestamp
);
CREATE TABLE TBL_NOTAS_DIVERGENCIAS_MOBILE (
    CD_ID           serial PRIMARY KEY,
    CD_LANCAMENTO   integer,
    DS_DIVERGENCIA  citext,
    DT_CADASTRO     timestamp DEFAULT getdate()
);

-- The NF-e of a billing note: its key, SEFAZ's answer, the stored XML and what was exported of it.
ALTER TABLE TBL_NOTAS_FATURAMENTO ADD COLUMN NR_CHAVE_NFE citext, ADD COLUMN CD_STATUS_NFE_RETORNO integer,
    ADD COLUMN IM_XML bytea, ADD COLUMN X_XML_EXPORTADO smallint NOT NULL DEFAULT 0, ADD COLUMN X_DANFE_EXPORTADO smallint NOT NULL DEFAULT 0;
ALTER TABLE TBL_CONFIGURACOES_PADRAO_SISTEMA ADD COLUMN NR_HORA_EXPORTACAO_ARQUIVOS integer;

-- CT-e: the documents, their stored XML, and the export folder.
CREATE TABLE TBL_CTE (
    CD_CTE          serial PRIMARY KEY,
    NR_CHAVE_CTE    citext,
    CD_STATUS       integer,
    IM_XML          bytea,
    X_XML_EXPORTADO smallint NOT NULL DEFAULT 0
);
CREATE TABLE TBL_CTE_CONFIGURACOES (
    CD_ID                             serial PRIMARY KEY,
    DS_DIRETORIO_PADRAO_EXPORTACAO_XML citext
);

-- The BI connector service's address.
ALTER TABLE TBL_CONFIGURACOES_SERVER_APP ADD COLUMN DS_URL_BI citext;

-- Collection letters: the SMTP server, the letter's settings, the clients' e-mail and what was sent.
ALTER TABLE TBL_CLIENTES ADD COLUMN DS_EMAIL citext;
CREATE TABLE TBL_CONFIGURACOES_EMAIL (
    CD_ID            serial PRIMARY KEY,
    DS_SERVIDOR_SMTP citext,
    NR_PORTA_SMTP    integer,
    DS_REMETENTE     citext
);
CREATE TABLE TBL_CARTA_COBRANCA_CONFIGURACOES (
    CD_ID          serial PRIMARY KEY,
    NR_DIAS_ATRASO integer NOT NULL DEFAULT 1,
    DS_ASSUNTO     citext,
    DS_TEXTO       citext
);
CREATE TABLE TBL_CARTA_COBRANCA_ENVIOS (
    CD_ID      serial PRIMARY KEY,
    CD_CLIENTE integer,
    DS_EMAIL   citext,
    DS_TITULOS citext,
    DT_ENVIO   timestamp DEFAULT getdate()
);

-- Currencies and their quote of the day; the quotes service's address.
CREATE TABLE TBL_MOEDAS (
    CD_MOEDA    serial PRIMARY KEY,
    DS_SIGLA    citext,
    DS_MOEDA    citext,
    VL_COTACAO  numeric,
    DT_COTACAO  timestamp
);
ALTER TABLE TBL_CONFIGURACOES_PADRAO_SISTEMA ADD COLUMN DS_URL_COTACOES citext;

-- Grouped invoicing: the certificate serial, the note series and the notes' details the screen shows.
ALTER TABLE TBL_CONFIGURACOES_SERVER_APP ADD COLUMN DS_SERIE_CERTIFICADO citext;
CREATE TABLE TBL_SERIES_NOTAS (
    CD_SERIE   integer PRIMARY KEY,
    DS_ESPECIE citext
);
ALTER TABLE TBL_NOTAS_FATURAMENTO ADD COLUMN NR_DOCUMENTO citext, ADD COLUMN VL_TOTAL numeric NOT NULL DEFAULT 0,
    ADD COLUMN CD_ENTIDADE integer, ADD COLUMN DT_CADASTRO timestamp DEFAULT getdate(), ADD COLUMN DS_STATUS_RETORNO_NFE citext;

-- Grouped invoicing: what billing a released note reads and writes.
ALTER TABLE TBL_NOTAS_FATURAMENTO ADD COLUMN CD_SERIE_NF integer, ADD COLUMN CD_USUARIO integer,
    ADD COLUMN CD_FORMA_PAGAMENTO integer, ADD COLUMN CD_CARTEIRA integer, ADD COLUMN DS_OBS citext,
    ADD COLUMN NR_PERCENTUAL_DESCONTO_FINANCEIRO numeric NOT NULL DEFAULT 0, ADD COLUMN VL_RETENCOES_SERVICOS numeric NOT NULL DEFAULT 0,
    ADD COLUMN VL_RETENCOES_PRODUTOS numeric NOT NULL DEFAULT 0, ADD COLUMN NR_NSU integer, ADD COLUMN DT_GERACAO_NSU timestamp,
    ADD COLUMN NR_PARCELAS integer NOT NULL DEFAULT 0, ADD COLUMN VL_TRIBUTOS_NF numeric NOT NULL DEFAULT 0,
    ADD COLUMN NR_ALIQUOTA_TRIBUTOS_NF numeric NOT NULL DEFAULT 0, ADD COLUMN VL_TRIBUTOS_NF_FEDERAL numeric NOT NULL DEFAULT 0,
    ADD COLUMN VL_TRIBUTOS_NF_ESTADUAL numeric NOT NULL DEFAULT 0, ADD COLUMN VL_TRIBUTOS_NF_MUNICIPAL numeric NOT NULL DEFAULT 0,
    ADD COLUMN NR_ITEM_ENDERECO_ENTREGA_NF integer, ADD COLUMN VL_ICMS_TOTAL_UF_DEST numeric NOT NULL DEFAULT 0,
    ADD COLUMN VL_ICMS_TOTAL_UF_REMET numeric NOT NULL DEFAULT 0, ADD COLUMN IM_BOLETO bytea;
ALTER TABLE TBL_NOTAS_FATURAMENTO_ITENS ADD COLUMN CD_CME integer, ADD COLUMN VL_FCP_UF_DEST numeric NOT NULL DEFAULT 0,
    ADD COLUMN VL_FCP_ST numeric NOT NULL DEFAULT 0;
ALTER TABLE TBL_CME ADD COLUMN X_ESTOQUE smallint NOT NULL DEFAULT 1, ADD COLUMN X_MOVIMENTA_LIMITE_CREDITO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXPORTACAO smallint NOT NULL DEFAULT 0, ADD COLUMN DS_MENSAGEM_NF citext;
ALTER TABLE TBL_MATERIAIS ADD COLUMN DT_ULTIMA_VENDA timestamp;
ALTER TABLE TBL_PDV ADD COLUMN DT_CUPOM_FISCAL timestamp;
ALTER TABLE TBL_EMPRESAS ADD COLUMN NR_METODO_OBSERVACAO_LEI_TRANSPARENCIA integer NOT NULL DEFAULT 0,
    ADD COLUMN NR_PADRAO_LEI_TRANSPARENCIA integer NOT NULL DEFAULT 0;

-- The series of each branch (the last number and NSU given) and the numbers given to documents.
CREATE TABLE TBL_EMPRESAS_FILIAIS_SERIE_NOTAS (
    CD_SERIE integer, CD_EMPRESA integer, CD_FILIAL integer, NR_ULTIMA_NOTA integer, NR_ULTIMA_NSU integer,
    PRIMARY KEY (CD_SERIE, CD_EMPRESA, CD_FILIAL));
CREATE TABLE TBL_LANCAMENTOS_SERIE (
    CD_ID serial PRIMARY KEY, CD_EMPRESA integer, CD_FILIAL integer, CD_SERIE integer, NR_DOCUMENTO integer,
    CD_LANCAMENTO integer, CD_NOTA integer, CD_USUARIO integer, DS_TERMINAL citext, NR_CHAVE_NFE citext, CD_STATUS_NFE integer);
CREATE TABLE TBL_NFE_HISTORICOS (
    CD_ID serial PRIMARY KEY, CD_ORIGEM integer, CD_USUARIO integer, NR_CHAVE_NFE citext, NR_DOCUMENTO integer,
    DT_CADASTRO timestamp DEFAULT getdate());
CREATE TABLE TBL_NFE_CONFIGURACOES (CD_FILIAL integer PRIMARY KEY, X_RECEPCAO_NFE_EVENTOS smallint NOT NULL DEFAULT 0);
CREATE TABLE TBL_NOTAS_FATURAMENTO_CONFIGURACOES (
    CD_ID serial PRIMARY KEY, CD_EMPRESA integer, CD_FILIAL integer, NR_BUSCAR_LOTE_AUTOMATICAMENTE integer NOT NULL DEFAULT 0,
    X_DEDUZIR_PERCENTUAL_DESCONTO_FINANCEIRO smallint NOT NULL DEFAULT 0);

-- Branches, cities and the clients' (the ERP's entities') classification and delivery addresses.
CREATE TABLE TBL_ENDERECO_CIDADES (CD_CIDADE integer PRIMARY KEY, DS_CIDADE citext, DS_UF citext);
CREATE TABLE TBL_EMPRESAS_FILIAIS (
    CD_EMPRESA integer, CD_FILIAL integer, DS_FILIAL citext, CD_CIDADE integer, DS_TEXTO_PROMOCIONAL_PDV citext,
    DS_LOGOMARCA citext, CD_ALMOXARIFADO_PADRAO integer, PRIMARY KEY (CD_EMPRESA, CD_FILIAL));
CREATE VIEW SEL_EMPRESAS_FILIAIS AS
SELECT F.*, C.DS_CIDADE, C.DS_UF FROM TBL_EMPRESAS_FILIAIS F LEFT JOIN TBL_ENDERECO_CIDADES C ON C.CD_CIDADE = F.CD_CIDADE;
ALTER TABLE TBL_CLIENTES ADD COLUMN CD_CLASSIFICACAO integer, ADD COLUMN CD_CIDADE integer,
    ADD COLUMN NR_INDICADOR_INSC_ESTADUAL integer DEFAULT 1, ADD COLUMN X_ENTIDADE_PUBLICA smallint NOT NULL DEFAULT 0,
    ADD COLUMN VL_ULTIMA_VENDA numeric, ADD COLUMN DT_ULTIMA_VENDA timestamp;
-- The ERP's entities are the clients here: one table, under both names.
CREATE VIEW TBL_ENTIDADES AS
SELECT CD_CLIENTE AS CD_ENTIDADE, DS_NOME, NR_CNPJCPF, CD_CLASSIFICACAO, CD_CIDADE, NR_INDICADOR_INSC_ESTADUAL, X_ENTIDADE_PUBLICA,
       VL_ULTIMA_VENDA, DT_ULTIMA_VENDA FROM TBL_CLIENTES;
CREATE VIEW SEL_ENTIDADES AS
SELECT E.*, C.DS_UF FROM TBL_ENTIDADES E LEFT JOIN TBL_ENDERECO_CIDADES C ON C.CD_CIDADE = E.CD_CIDADE;
CREATE TABLE TBL_ENTIDADES_CLASSIFICACAO (
    CD_CLASSIFICACAO integer PRIMARY KEY, NR_TIPO_CLASSFICACAO integer, X_CONTRIBUINTE smallint NOT NULL DEFAULT 0,
    X_GERAR_GRUPO_DIFAL_NFE smallint NOT NULL DEFAULT 0);
CREATE TABLE TBL_ENTIDADES_ENDERECO_ENTREGA (CD_ITEM serial PRIMARY KEY, CD_ENTIDADE integer, CD_CIDADE_ENTREGA integer);

-- The stock the billing check reads: the ledger's balance, by lot and by warehouse, and the open orders.
CREATE VIEW SEL_CONSULTA_ESTOQUE_KARDEX AS
SELECT K.CD_EMPRESA, K.CD_FILIAL, K.CD_MATERIAL, M.DS_MATERIAL, SUM(K.NR_ENTRADA) - SUM(K.NR_SAIDA) AS NR_ESTOQUE
FROM TBL_MATERIAIS_KARDEX_ESTOQUE K LEFT JOIN TBL_MATERIAIS M ON M.CD_MATERIAL = K.CD_MATERIAL
WHERE K.X_ESTOQUE = 1 GROUP BY K.CD_EMPRESA, K.CD_FILIAL, K.CD_MATERIAL, M.DS_MATERIAL;
ALTER TABLE TBL_MATERIAIS_KARDEX_ESTOQUE_LOTES ADD COLUMN CD_EMPRESA integer;
ALTER TABLE TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO ADD COLUMN CD_EMPRESA integer;
ALTER TABLE TBL_MATERIAIS_LOTES ADD COLUMN DS_LOTE citext;
CREATE TABLE TBL_ALMOXARIFADOS (CD_ALMOXARIFADO integer PRIMARY KEY, DS_ALMOXARIFADO citext);
CREATE VIEW SEL_MATERIAIS_KARDEX_ESTOQUE_LOTES AS
SELECT K.*, L.DS_LOTE, M.DS_MATERIAL FROM TBL_MATERIAIS_KARDEX_ESTOQUE_LOTES K
LEFT JOIN TBL_MATERIAIS_LOTES L ON L.CD_LOTE = K.CD_LOTE AND L.CD_MATERIAL = K.CD_MATERIAL LEFT JOIN TBL_MATERIAIS M ON M.CD_MATERIAL = K.CD_MATERIAL;
CREATE VIEW SEL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO AS
SELECT K.*, A.DS_ALMOXARIFADO, M.DS_MATERIAL FROM TBL_MATERIAIS_KARDEX_ESTOQUE_ALMOXARIFADO K
LEFT JOIN TBL_ALMOXARIFADOS A ON A.CD_ALMOXARIFADO = K.CD_ALMOXARIFADO LEFT JOIN TBL_MATERIAIS M ON M.CD_MATERIAL = K.CD_MATERIAL;
ALTER TABLE TBL_PEDIDOS ADD COLUMN X_FINALIZACAO smallint NOT NULL DEFAULT 0, ADD COLUMN X_PERDIDO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ORCAMENTO smallint NOT NULL DEFAULT 0;
ALTER TABLE TBL_PEDIDOS_ITENS ADD COLUMN CD_LOTE integer, ADD COLUMN CD_ALMOXARIFADO integer;
CREATE VIEW SEL_PEDIDOS_ITENS AS
SELECT I.*, P.CD_EMPRESA, P.CD_FILIAL, P.X_FINALIZACAO, P.X_PERDIDO, P.X_ORCAMENTO
FROM TBL_PEDIDOS_ITENS I JOIN TBL_PEDIDOS P ON P.CD_PEDIDO = I.CD_PEDIDO;
CREATE TABLE TMP_VALIDACAO_ESTOQUE (
    CD_ID serial PRIMARY KEY, CD_USUARIO integer, CD_MATERIAL integer, DS_MATERIAL citext, CD_LOTE integer, DS_LOTE citext,
    CD_ALMOXARIFADO integer, DS_ALMOXARIFADO citext, NR_QUANTIDADE_DISPONIVEL numeric, NR_QUANTIDADE_SOLICITADA numeric,
    NR_QUANTIDADE_OUTROS_PEDIDOS numeric, VL_DIFERENCA numeric);

-- Grouped invoicing's order and quote settings, as the stock check reads them.
ALTER TABLE TBL_PEDIDOS_CONFIGURACOES
    ADD COLUMN X_EXIBIR_OUTRAS_NF_FATURAMENTO_AGRUPADO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ATUALIZA_REGRA_OBS_GERAR_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_FATURAMENTO_RAPIDO smallint NOT NULL DEFAULT 0, ADD COLUMN CD_ALMOXARIFADO_PADRAO integer,
    ADD COLUMN DS_ALMOXARIFADO_PADRAO citext,
    ADD COLUMN X_ATUALIZA_TRANSPORTADOR_MONTAGEM_CARGA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ZERAR_DESCONTO_ALTERAR_FORMA_PAGAMENTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_PERMITIR_FATURAR_PEDIDO_OP_PENDENTE smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXPORTAR_OBS_ITEM smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDAR_VENDAS_APRAZO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ADICIONAR_EMAIL_ENTIDADE_OBS_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ATUALIZA_VEICULO_MONTAGEM_CARGA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXPORTAR_CODIGO_PEDIDO_OBS_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXPORTAR_PARCELAS_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDA_ESTOQUE_QUANTIDADE_PEDIDO_ANTERIOR smallint NOT NULL DEFAULT 0,
    ADD COLUMN DS_TIPO_ITEM_ORDEM_PRODUTO citext,
    ADD COLUMN X_VALIDAR_SALDO_IMPORTACAO_PARCIAL smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXIBIR_PEDIDOS_STATUS_PERDIDO_IMPORTACAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_GERAR_PARCELAS_DT_ENTREGA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ATUALIZA_VALOR_VENDA_ALTERA_CARTEIRA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_USA_CUSTO_MEDIO_IMPORTAR_OUTRAS_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_PERMITIR_ITEM_VALOR_ZERO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_PERMITIR_SERVICO_VALOR_ZERO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_AGRUPAR_PRODUTOS_IMPORTACAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXPORTAR_OBS_ORDEM_PRODUCAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ATUALIZA_VALOR_VENDA_ALTERA_FORMA_PAGAMENTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXIBIR_DADOS_ESTOQUE smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_FINALIZA_ORDEM_PRODUCAO_GERADA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXIBIR_ITENS_PESQUISA smallint NOT NULL DEFAULT 0,
    ADD COLUMN NR_REGISTROS_HISTORICO_ULTIMAS_VENDAS_PEDIDOS integer,
    ADD COLUMN X_GERAR_ITENS_ORDEM_ALFABETICA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDA_ESTOQUE smallint NOT NULL DEFAULT 0, ADD COLUMN X_USA_RESTRICAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBS_CARTEIRA_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBS_FORMA_PAGAMENTO_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBS_VENDEDOR_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_CALCULA_DESCONTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_USA_COMANDO_PEDIDO_WEB smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_USA_MODELO_PEDIDO_WEB smallint NOT NULL DEFAULT 0, ADD COLUMN CD_FRETE integer,
    ADD COLUMN X_GRAVAR_OBS_ITEM_ORDEM_PRODUCAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_GERAR_SALDO_INTEGRAL smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBRIGATORIO_INFORMAR_TIPO_PEDIDO smallint NOT NULL DEFAULT 0,
    ADD COLUMN CD_TIPO_PEDIDO_PADRAO integer, ADD COLUMN DS_TIPO_PEDIDO_PADRAO citext,
    ADD COLUMN X_VALIDAR_MELHOR_DIA_FORMA_PAGAMENTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBRIGATORIO_INFORMAR_NUMERO_ORDEM_ENTREGA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_GERAR_PARCELAS_IMPRESSAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_GERAR_OBSERVACAO_REGRA_AUTOMATICO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBRIGATORIO_INFORMAR_DATA_ENTREGA_ITENS smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_SOLICITA_BLOQUEIO_PENDENCIA_FINANCEIRA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBRIGATORIO_INFORMAR_TRANSPORTADOR smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXIBE_ESTOQUE_ALMOXARIFADO_PEDIDO_RAPIDO smallint NOT NULL DEFAULT 0,
    ADD COLUMN NR_TELA_PEDIDO_PENDENTE_ABRIR integer,
    ADD COLUMN X_EXIBIR_ADIANTAMENTO_CLIENTE smallint NOT NULL DEFAULT 0;
CREATE VIEW SEL_CONFIGURACOES_PEDIDOS AS SELECT * FROM TBL_PEDIDOS_CONFIGURACOES;
CREATE TABLE TBL_ORCAMENTOS_CONFIGURACOES (CD_ID serial PRIMARY KEY, CD_EMPRESA integer, CD_FILIAL integer);
ALTER TABLE TBL_ORCAMENTOS_CONFIGURACOES
    ADD COLUMN X_VALIDAR_ESTOQUE_GERAR_PEDIDO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_HABILITAR_COMISSAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_UTILIZAR_VL_CUSTO_DIGITADO smallint NOT NULL DEFAULT 0, ADD COLUMN CD_CARTEIRA integer,
    ADD COLUMN CD_FORMA_PAGAMENTO integer, ADD COLUMN X_ATUALIZA_REGRA_OBS_GERAR_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_FATURAMENTO_RAPIDO smallint NOT NULL DEFAULT 0, ADD COLUMN DS_IMPOSTOS_PADRAO citext,
    ADD COLUMN X_ATUALIZA_VALOR_ORCAMENTO_VENCIMENTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_STATUS_SITUACAO_FATURAMENTO_LIMITE_CREDITO_DISPONIVEL smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXPORTAR_OBS_ITEM smallint NOT NULL DEFAULT 0,
    ADD COLUMN NR_REGISTROS_HISTORICO_ULTIMAS_VENDAS_ORCAMENTOS integer,
    ADD COLUMN X_GERAR_CODIGO_NOME_CLIENTE_OBS_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_HABILITAR_DESCONTO_JANELA_GRAVAR_ITENS smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDAR_DESCONTO_VL_MINIMO_VENDA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDAR_COMISSAO_TABELA_PRECO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDAR_VENDAS_APRAZO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ATUALIZAR_VALORES_FATURAR_ORCAMENTO_VENCIDO smallint NOT NULL DEFAULT 0,
    ADD COLUMN NR_DIAS_PADRAO_VENCIMENTO integer, ADD COLUMN X_VALIDAR_VENCIMENTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN CD_STATUS_SITUACAO integer, ADD COLUMN DS_STATUS_SITUACAO citext, ADD COLUMN CD_STATUS_PADRAO integer,
    ADD COLUMN DS_STATUS_PADRAO citext, ADD COLUMN DS_VALIDADE_PADRAO citext, ADD COLUMN VL_SERVICOS_AVISTA numeric,
    ADD COLUMN X_FINALIZAR_ORCAMENTO_GERAR_PEDIDO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_ATUALIZAR_VALORES_TABELA_PRECO_ALTERAR_FR_PAGTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDAR_CARTEIRA_FORMA_PAGAMENTO smallint NOT NULL DEFAULT 0, ADD COLUMN NR_RELATORIO_PADRAO integer,
    ADD COLUMN X_EMITIR_SOM_ALERTA_ORCAMENTO_PENDENTE smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_VALIDA_ESTOQUE smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_GRAVAR_ITENS_PESQUISA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBS_CARTEIRA_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBS_FORMA_PAGAMENTO_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBS_VENDEDOR_NF smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBRIGAR_INFORMAR_SITUACAO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXIBIR_ITENS_PESQUISA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_SUGERIR_OBS_NF_PRODUTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_FINALIZAR_AUTORIZAR smallint NOT NULL DEFAULT 0, ADD COLUMN VL_FRETE numeric,
    ADD COLUMN X_OBRIGATORIO_INFORMAR_TIPO_ORCAMENTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN CD_TIPO_ORCAMENTO_PADRAO integer, ADD COLUMN DS_TIPO_ORCAMENTO_PADRAO citext,
    ADD COLUMN X_VALIDAR_MELHOR_DIA_FORMA_PAGAMENTO smallint NOT NULL DEFAULT 0,
    ADD COLUMN VL_FRETE_TIPO_ORCAMENTO numeric,
    ADD COLUMN X_GERAR_NF_TRANSFERENCIA_AUTOMATICA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_METODO_CALCULO_MARGEM smallint NOT NULL DEFAULT 0, ADD COLUMN CD_FRETE integer,
    ADD COLUMN X_CANCELAR_NOTA_FISCAL_VINCULADA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_OBRIGAR_INDICADOR_VENDA smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_EXIBIR_ADIANTAMENTO_CLIENTE smallint NOT NULL DEFAULT 0,
    ADD COLUMN X_METODO_GLOBAL_CALCULO_MARGEM smallint NOT NULL DEFAULT 0;
CREATE VIEW SEL_CONFIGURACOES_ORCAMENTOS AS SELECT * FROM TBL_ORCAMENTOS_CONFIGURACOES;

-- Taxes of a company, and a note's messages, services and cumulative retentions.
CREATE TABLE TBL_IMPOSTOS (
    CD_EMPRESA integer PRIMARY KEY, CD_TRIBUTACAO integer, X_REGRA_PIS_COFINS_CSLL_CUMULATIVA smallint NOT NULL DEFAULT 0,
    PR_CREDITO_SIMPLES_NACIONAL numeric, NR_BASE_CREDITO_SIMPLES_NACIONAL integer);
CREATE VIEW SEL_IMPOSTOS AS SELECT * FROM TBL_IMPOSTOS;
CREATE VIEW SEL_NFE_FATURAMENTO_TOTAIS_PRODUTOS AS
SELECT CD_LANCAMENTO, SUM(VL_FCP_UF_DEST) AS VFCPUFDEST, SUM(VL_FCP_ST) AS VL_FCP_ST FROM TBL_NOTAS_FATURAMENTO_ITENS GROUP BY CD_LANCAMENTO;
CREATE TABLE TBL_NOTAS_FATURAMENTO_MENSAGENS (CD_ID serial PRIMARY KEY, CD_LANCAMENTO integer, DS_MENSAGEM citext);
CREATE TABLE TBL_NOTAS_FATURAMENTO_SERVICOS (
    CD_ID serial PRIMARY KEY, CD_LANCAMENTO integer, VL_PIS_RETIDO numeric NOT NULL DEFAULT 0, VL_COFINS_RETIDO numeric NOT NULL DEFAULT 0,
    VL_CSLL_RETIDO numeric NOT NULL DEFAULT 0, VL_INSS_RETIDO numeric NOT NULL DEFAULT 0, VL_IRRF_RETIDO numeric NOT NULL DEFAULT 0,
    VL_ISS_RETIDO numeric NOT NULL DEFAULT 0);
CREATE TABLE TBL_NOTAS_FATURAMENTO_RETENCAO_IMPOSTOS_CUMULATIVO (
    CD_ID serial PRIMARY KEY, CD_LANCAMENTO integer, CD_EMPRESA integer, VL_PIS numeric, VL_COFINS numeric, VL_CSLL numeric);

-- What a billed note links to, which cancelling it removes or flags.
CREATE TABLE TBL_NOTAS_FATURAMENTO_GNRE (CD_GNRE serial PRIMARY KEY, CD_LANCAMENTO integer);
CREATE TABLE TBL_NOTAS_FATURAMENTO_CONTRATOS_VINCULADOS (CD_ID serial PRIMARY KEY, CD_LANCAMENTO integer);
CREATE TABLE TBL_CONTROLE_ENTREGAS (CD_ID serial PRIMARY KEY, CD_NOTA_FATURAMENTO integer);
CREATE TABLE TBL_CUSTOS_DESDOBRADOS (CD_ID serial PRIMARY KEY, CD_LANCAMENTO integer, CD_ORIGEM integer);
CREATE TABLE TBL_PEDIDOS_ITENS_FATURAMENTO (
    CD_ID serial PRIMARY KEY, CD_LANCAMENTO_FATURAMENTO integer, X_CANCELADO smallint NOT NULL DEFAULT 0);
CREATE TABLE TBL_PEDIDOS_SERVICOS_FATURAMENTO (LIKE TBL_PEDIDOS_ITENS_FATURAMENTO INCLUDING ALL);
CREATE TABLE TBL_ORCAMENTOS_ITENS_FATURAMENTO (LIKE TBL_PEDIDOS_ITENS_FATURAMENTO INCLUDING ALL);
CREATE TABLE TBL_ORCAMENTOS_SERVICOS_FATURAMENTO (LIKE TBL_PEDIDOS_ITENS_FATURAMENTO INCLUDING ALL);

-- Forms of payment (NR_TIPO_PAGAMENTO: 0 cash, 1 instalments, 2 other; NR_FORMA_PAGAMENTO_NFE: the NF-e's tPag),
-- the payment of a document (CD_ORIGEM: 1 order, 2 billing note) and its parcels.
CREATE TABLE TBL_FORMAS_PAGAMENTO (
    CD_FORMA_PAGAMENTO integer PRIMARY KEY, DS_FORMA_PAGAMENTO citext, NR_TIPO_PAGAMENTO integer NOT NULL DEFAULT 0,
    NR_FORMA_PAGAMENTO_NFE integer NOT NULL DEFAULT 1, X_VERIFICAR_PARCELAS smallint NOT NULL DEFAULT 0,
    NR_PARCELAS integer NOT NULL DEFAULT 1, NR_DIAS_INTERVALO integer NOT NULL DEFAULT 0);
CREATE TABLE TBL_PAGAMENTOS_LANCAMENTOS (
    CD_PAGAMENTO serial PRIMARY KEY, CD_ORIGEM integer, CD_LANCAMENTO integer, CD_FORMA_PAGAMENTO integer, VL_PAGAMENTO numeric);
CREATE TABLE TBL_PAGAMENTOS_LANCAMENTOS_PARCELAS (
    CD_ID serial PRIMARY KEY, CD_PAGAMENTO integer, NR_PARCELA integer, DT_VENCIMENTO timestamp, VL_PARCELA numeric);

-- Receivables, their settlements, and the credit a client's billed receivables use.
CREATE TABLE TBL_FINANCEIRO_TITULOS_ARECEBER (
    CD_LANCAMENTO serial PRIMARY KEY, CD_NOTA_FATURAMENTO integer, CD_GNRE integer, CD_ENTIDADE integer, NR_PARCELA integer,
    DT_VENCIMENTO timestamp, VL_TITULO numeric, X_MOVIMENTA_LIMITE_CREDITO smallint NOT NULL DEFAULT 0);
CREATE TABLE TBL_FINANCEIRO_TITULOS_ARECEBER_BAIXAS (CD_ID serial PRIMARY KEY, CD_LANCAMENTO integer, DT_BAIXA timestamp, VL_BAIXA numeric);
CREATE TABLE TBL_ENTIDADES_LIMITE_CREDITO (
    CD_ID serial PRIMARY KEY, CD_ENTIDADE integer, CD_LANCAMENTO_FATURAMENTO integer, CD_USUARIO integer, VL_CREDITO_UTILIZADO numeric,
    DT_CADASTRO timestamp DEFAULT getdate());

-- The credit a billed note uses: its receivables that move the client's credit limit. p_origem 1 is a billing
-- note; p_pedido and p_orcamento name the order or quote it came from (0: none).
CREATE PROCEDURE SP_GERA_LIMITE_CREDITO(p_lancamento integer, p_origem integer, p_pedido integer, p_orcamento integer,
                                        p_usuario integer, p_entidade integer)
LANGUAGE sql AS $$
    INSERT INTO tbl_entidades_limite_credito (cd_entidade, cd_lancamento_faturamento, cd_usuario, vl_credito_utilizado)
    SELECT p_entidade, p_lancamento, p_usuario, sum(vl_titulo) FROM tbl_financeiro_titulos_areceber
     WHERE cd_nota_faturamento = p_lancamento AND x_movimenta_limite_credito = 1 HAVING count(*) > 0;
$$;

-- Accounting: the accounts each origin's documents go to (1: sales notes), and the entries made.
CREATE TABLE TBL_CONTABILIZACAO_CONFIGURACOES (CD_ORIGEM integer PRIMARY KEY, DS_CONTA_DEBITO citext, DS_CONTA_CREDITO citext);
CREATE TABLE TBL_CONTABILIZACAO_LANCAMENTOS (
    CD_ID serial PRIMARY KEY, CD_ORIGEM integer, CD_LANCAMENTO integer, DS_CONTA_DEBITO citext, DS_CONTA_CREDITO citext,
    VL_LANCAMENTO numeric, DT_LANCAMENTO timestamp);

-- Bank slips: the wallets, their bank agreements (convênios) and the slips made.
CREATE TABLE TBL_CARTEIRAS (CD_CARTEIRA integer PRIMARY KEY, DS_CARTEIRA citext, CD_CONVENIO citext);
CREATE TABLE TBL_CONVENIOS (CD_CONVENIO integer PRIMARY KEY, NR_NOSSO_NUMERO_INI citext, DS_CEDENTE citext, DS_AVALISTA citext);
CREATE TABLE TBL_BOLETOS (
    CD_ID serial PRIMARY KEY, CD_CONVENIO integer, CD_LANCAMENTO integer, CD_TITULO integer, NR_NOSSO_NUMERO citext,
    DT_VENCIMENTO timestamp, VL_BOLETO numeric, DS_CEDENTE citext, DS_AVALISTA citext, CD_USUARIO integer);

-- Gives the agreement's slips that lack them its assignor (cedente) and guarantor (avalista).
CREATE PROCEDURE SP_BOLETOS_AVALISTA_CEDENTE(p_convenio integer, p_usuario integer)
LANGUAGE sql AS $$
    UPDATE tbl_boletos B SET ds_cedente = C.ds_cedente, ds_avalista = C.ds_avalista, cd_usuario = p_usuario
      FROM tbl_convenios C WHERE C.cd_convenio = p_convenio AND B.cd_convenio = p_convenio AND B.ds_cedente IS NULL;
$$;

-- NF-e issuing: what SEFAZ answered for a note, the branch's and client's data the NF-e carries, the
-- items' fiscal data and taxes, the environment (1 production, 2 homologation) and the answers' codes.
ALTER TABLE TBL_NOTAS_FATURAMENTO ADD COLUMN NR_AMBIENTE_NFE integer, ADD COLUMN DS_VERSAO_NFE citext,
    ADD COLUMN DT_PROTOCOLO_NFE timestamp, ADD COLUMN NR_PROTOCOLO_NFE citext, ADD COLUMN DS_DIGEST_VALUE_NFE citext,
    ADD COLUMN NR_RECIBO_NFE numeric(15), ADD COLUMN NR_LOTE_NFE numeric(15), ADD COLUMN DS_NATUREZA_OPERACAO citext,
    ADD COLUMN X_INTERMEDIADOR_MARKETPLACE smallint NOT NULL DEFAULT 0, ADD COLUMN CD_ENTIDADE_INTERMEDIADOR integer;
ALTER TABLE TBL_NOTAS_FATURAMENTO_ITENS ADD COLUMN NR_CFOP integer, ADD COLUMN VL_UNITARIO numeric NOT NULL DEFAULT 0,
    ADD COLUMN VL_TOTAL numeric NOT NULL DEFAULT 0, ADD COLUMN VL_BASE_ICMS numeric NOT NULL DEFAULT 0,
    ADD COLUMN AL_ICMS numeric NOT NULL DEFAULT 0, ADD COLUMN VL_ICMS numeric NOT NULL DEFAULT 0, ADD COLUMN CD_CST_PIS citext NOT NULL DEFAULT '01',
    ADD COLUMN AL_PIS numeric NOT NULL DEFAULT 0, ADD COLUMN VL_PIS numeric NOT NULL DEFAULT 0, ADD COLUMN CD_CST_COFINS citext NOT NULL DEFAULT '01',
    ADD COLUMN AL_COFINS numeric NOT NULL DEFAULT 0, ADD COLUMN VL_COFINS numeric NOT NULL DEFAULT 0;
ALTER TABLE TBL_MATERIAIS ADD COLUMN NR_NCM citext, ADD COLUMN DS_UNIDADE citext, ADD COLUMN CD_SITTRIBUTARIA_PIS_MATERIAL citext,
    ADD COLUMN CD_SITTRIBUTARIA_COFINS_MATERIAL citext;
ALTER TABLE TBL_ENDERECO_CIDADES ADD COLUMN CD_IBGE integer;
ALTER TABLE TBL_EMPRESAS_FILIAIS ADD COLUMN NR_CNPJ citext, ADD COLUMN NR_INSCRICAO_ESTADUAL citext, ADD COLUMN DS_ENDERECO citext,
    ADD COLUMN NR_ENDERECO citext, ADD COLUMN DS_BAIRRO citext, ADD COLUMN NR_CEP citext, ADD COLUMN NR_CRT integer NOT NULL DEFAULT 3;
ALTER TABLE TBL_CLIENTES ADD COLUMN NR_INSCRICAO_ESTADUAL citext, ADD COLUMN DS_ENDERECO citext, ADD COLUMN NR_ENDERECO citext,
    ADD COLUMN DS_BAIRRO citext, ADD COLUMN NR_CEP citext;
ALTER TABLE TBL_NFE_CONFIGURACOES ADD COLUMN NR_AMBIENTE integer NOT NULL DEFAULT 2;
CREATE TABLE TBL_NFE_STATUS_RETORNO (CD_STATUS_RETORNO integer PRIMARY KEY, DS_STATUS_RETORNO citext);
CREATE TABLE TBL_ENTIDADES_AUTORIZA_XML (CD_ID serial PRIMARY KEY, CD_FILIAL integer, NR_CPFCNPJ citext);

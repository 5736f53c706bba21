-- db/schema.sql
-- MariaDB schema for Relatorio.UI: every database, table and column that the SQL in
-- src/modImpressao*.vb, src/frmRelLivros.vb and src/frmRelOcorrencia.vb reads or writes,
-- plus the tables read by the helper module Modulos (config, empresa, nss.usuarios,
-- taxa_fase, almox.regional).
-- Plainest working form: no foreign keys, no indexes beyond primary keys, no triggers.
-- Re-runnable: each database is dropped and created again. Only the `config` rows and one
-- `empresa` row are inserted; tests insert their own rows.
--
-- Databases: coop (main, tables used with no prefix), medicao (strBD_Medicao),
-- almox (strBD_Almox), veiculos (strBD_Veiculos), melrelia (strBD_MelreLia), nss,
-- fatwin (config key integracao.bd.fatwin).
--
-- Columns that the code reads with no NULL check are NOT NULL with a default.

SET NAMES utf8mb4;

DROP DATABASE IF EXISTS `coop`;
DROP DATABASE IF EXISTS `medicao`;
DROP DATABASE IF EXISTS `almox`;
DROP DATABASE IF EXISTS `veiculos`;
DROP DATABASE IF EXISTS `melrelia`;
DROP DATABASE IF EXISTS `nss`;
DROP DATABASE IF EXISTS `fatwin`;

CREATE DATABASE IF NOT EXISTS `coop` DEFAULT CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS `medicao` DEFAULT CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS `almox` DEFAULT CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS `veiculos` DEFAULT CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS `melrelia` DEFAULT CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS `nss` DEFAULT CHARACTER SET utf8mb4;
CREATE DATABASE IF NOT EXISTS `fatwin` DEFAULT CHARACTER SET utf8mb4;

-- =====================================================================================
-- nss
-- =====================================================================================
USE `nss`;

CREATE TABLE `usuarios` (
  `id`    INT NOT NULL AUTO_INCREMENT,
  `login` VARCHAR(100) NOT NULL DEFAULT '',
  `nome`  VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`id`)
);

-- =====================================================================================
-- fatwin (invoices; database named by config key integracao.bd.fatwin)
-- =====================================================================================
USE `fatwin`;

CREATE TABLE `nf` (
  `id`         INT NOT NULL AUTO_INCREMENT,
  `cons_id`    INT NULL,            -- = coop.consumidor.consreg_fatwin
  `anomes_fat` INT NULL,            -- billing month, yyyymm
  `flgst`      CHAR(1) NULL,        -- 'P' paid, 'C' cancelled, ...
  `datapag`    DATE NULL,
  PRIMARY KEY (`id`)
);

-- =====================================================================================
-- medicao (strBD_Medicao)
-- =====================================================================================
USE `medicao`;

CREATE TABLE `medidor` (
  `id`                      INT NOT NULL AUTO_INCREMENT,
  `numero`                  VARCHAR(50) NULL,
  `descricao_fabricante`    VARCHAR(200) NULL,
  `modelo`                  VARCHAR(200) NULL,
  `numero_digitos`          VARCHAR(20) NULL,
  `descricao_tensao`        VARCHAR(200) NULL,
  `descricao_corrente`      VARCHAR(200) NULL,
  `descricao_tipo_medidor`  VARCHAR(200) NULL,
  `descricao_transformador` VARCHAR(255) NULL,
  `const_kwh`               DOUBLE NOT NULL DEFAULT 1,
  `ultima_leitura_kwh`      DOUBLE NOT NULL DEFAULT 0,
  `lacre_medidor`           VARCHAR(100) NULL,
  `lacre_caixa`             VARCHAR(100) NULL,
  `outros_lacres`           VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

-- Lookup lists for the sketch (croqui) subreports: rows with croqui = 1 are printed.
CREATE TABLE `tipo_fase` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(100) NULL,
  `croqui`    TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

CREATE TABLE `tipo_medidor` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(100) NULL,
  `croqui`    TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

CREATE TABLE `grandeza_medida` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(100) NULL,
  `croqui`    TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

CREATE TABLE `tipo_padrao_medicao` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(100) NULL,
  `croqui`    TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

CREATE TABLE `fabricante` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(100) NULL,
  `croqui`    TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

-- =====================================================================================
-- almox (strBD_Almox)
-- =====================================================================================
USE `almox`;

CREATE TABLE `saida` (
  `id`                  INT NOT NULL AUTO_INCREMENT,
  `protocolo`           INT NOT NULL DEFAULT 0,
  `sub_protocolo`       INT NOT NULL DEFAULT 0,
  `sequencia_os`        INT NOT NULL DEFAULT 0,
  `data_requisicao`     DATE NULL,
  `almox`               VARCHAR(100) NULL,
  `natureza`            VARCHAR(100) NULL,
  `id_setor`            INT NULL,
  `id_centro_custo`     INT NULL,
  `id_orcamento`        INT NULL,
  `ordem`               VARCHAR(50) NULL,
  `subordem`            VARCHAR(50) NULL,
  `conta_deb`           VARCHAR(50) NULL,
  `beneficiado`         VARCHAR(255) NULL,
  `endereco`            VARCHAR(255) NULL,
  `descricao`           TEXT NULL,
  `numero_circuito`     VARCHAR(50) NULL,
  `chave`               VARCHAR(50) NULL,
  `numero_ligacao`      VARCHAR(50) NULL,
  `requisitante`        VARCHAR(255) NULL,
  `recebedor`           VARCHAR(255) NULL,
  `posto_transformador` VARCHAR(50) NULL,
  `ponto_orcamento`     VARCHAR(50) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `saida_det` (
  `id_saida`       INT NOT NULL,
  `id_material`    INT NULL,
  `descricao`      VARCHAR(255) NOT NULL DEFAULT '',
  `unidade`        VARCHAR(10) NULL,
  `quantidade`     DECIMAL(12,2) NOT NULL DEFAULT 0,
  `valor_unitario` DECIMAL(12,2) NOT NULL DEFAULT 0,
  `valor_total`    DECIMAL(12,2) NOT NULL DEFAULT 0
);

CREATE TABLE `setor` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`id`)
);

CREATE TABLE `centro_custo` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`id`)
);

-- Read by classPrincipal.GetRegional(id, ..., strBD_Almox) (not in the report SQL).
CREATE TABLE `regional` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(255) NOT NULL DEFAULT '',
  PRIMARY KEY (`id`)
);

-- =====================================================================================
-- veiculos (strBD_Veiculos)
-- =====================================================================================
USE `veiculos`;

CREATE TABLE `movto_veiculo` (
  `id`                     INT NOT NULL AUTO_INCREMENT,
  `odd`                    TINYINT NOT NULL DEFAULT 0,
  `tipo`                   VARCHAR(50) NULL,
  `id_veiculo`             INT NULL,
  `indicativo`             VARCHAR(20) NULL,
  `descricao_veiculo`      VARCHAR(255) NULL,
  `placa`                  VARCHAR(10) NULL,
  `descricao_motivo_saida` VARCHAR(255) NULL,
  `data`                   DATE NULL,
  `descricao`              TEXT NULL,
  `id_ordem`               INT NULL,
  `ordem`                  VARCHAR(50) NULL,
  `subordem`               VARCHAR(50) NULL,
  `descricao_ordem`        VARCHAR(255) NULL,
  `hora_saida`             TIME NULL,
  `km_saida`               DECIMAL(12,2) NULL,
  `hora_chegada`           TIME NULL,
  `km_chegada`             DECIMAL(12,2) NULL,
  PRIMARY KEY (`id`)
);

-- Field services and crew of a movement (no data/ordem/subordem here: those names are
-- used unqualified in joins with movto_veiculo).
CREATE TABLE `movto_veiculo_os` (
  `id_movto_veiculo` INT NOT NULL,
  `protocolo`        VARCHAR(30) NULL,
  `descricao`        TEXT NULL
);

CREATE TABLE `movto_veiculo_det` (
  `id_movto_veiculo` INT NOT NULL,
  `id_colaborador`   INT NULL,
  `nome_colaborador` VARCHAR(255) NULL
);

-- =====================================================================================
-- melrelia (strBD_MelreLia): new-connection contract
-- =====================================================================================
USE `melrelia`;

CREATE TABLE `uc` (
  `id`            INT NOT NULL AUTO_INCREMENT,
  `id_consumidor` INT NOT NULL DEFAULT 0,
  `zlc`           VARCHAR(20) NOT NULL DEFAULT '',
  `nome`          VARCHAR(255) NULL,
  `cpf_cnpj`      VARCHAR(18) NULL,
  `rg`            VARCHAR(25) NULL,
  `ie`            VARCHAR(40) NULL,
  `endereco`      VARCHAR(255) NULL,
  `numero`        VARCHAR(20) NULL,
  `complemento`   VARCHAR(255) NULL,
  `bairro`        VARCHAR(100) NULL,
  PRIMARY KEY (`id`)
);

-- New-connection unit: the contract can be pointed at it in place of uc (pTabelaUc).
CREATE TABLE `uc_nova_ligacao` LIKE `uc`;

CREATE TABLE `consumidor` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `matricula` INT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `empresa` (
  `id`           INT NOT NULL AUTO_INCREMENT,
  `razao_social` VARCHAR(255) NULL,
  `cnpj`         VARCHAR(18) NULL,
  `endereco`     VARCHAR(255) NULL,
  `numero`       VARCHAR(20) NULL,
  `bairro`       VARCHAR(100) NULL,
  `cidade`       VARCHAR(100) NULL,
  `uf`           CHAR(2) NULL,
  `fone`         VARCHAR(30) NULL,
  `fone2`        VARCHAR(30) NULL,
  `fax`          VARCHAR(30) NULL,
  `endereco_web` VARCHAR(255) NULL,
  `logotipo`     BLOB NULL,
  PRIMARY KEY (`id`)
);

-- =====================================================================================
-- coop (main database)
-- =====================================================================================
USE `coop`;

-- Key/value settings read by classPrincipal.GetConfig.
CREATE TABLE `config` (
  `chave` VARCHAR(100) NOT NULL,
  `valor` TEXT NULL,
  PRIMARY KEY (`chave`)
);

-- Company data: header/footer (GetCabecalhoRelatorio, GetRodapeRelatorioRetrato) and SQL.
CREATE TABLE `empresa` (
  `id`                 INT NOT NULL AUTO_INCREMENT,
  `nome`               VARCHAR(255) NOT NULL DEFAULT '',
  `razao_social`       VARCHAR(255) NOT NULL DEFAULT '',
  `sigla`              VARCHAR(50) NOT NULL DEFAULT '',
  `telefone`           VARCHAR(30) NOT NULL DEFAULT '',
  `cnpj`               VARCHAR(18) NOT NULL DEFAULT '',
  `inscricao_estadual` VARCHAR(40) NULL,
  `endereco`           VARCHAR(255) NOT NULL DEFAULT '',
  `cidade`             VARCHAR(100) NOT NULL DEFAULT '',
  `uf`                 CHAR(2) NOT NULL DEFAULT '',
  `cep`                VARCHAR(10) NOT NULL DEFAULT '',
  `email`              VARCHAR(255) NOT NULL DEFAULT '',
  `logotipo`           BLOB NULL,
  `logotipo_vertical`  BLOB NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `rota` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(100) NULL,
  PRIMARY KEY (`id`)
);

-- Meter readings (frmRelLivros, frmRelOcorrencia).
CREATE TABLE `leitura` (
  `id_uc`                INT NOT NULL,
  `nome`                 VARCHAR(255) NULL,
  `id_rota`              INT NOT NULL DEFAULT 0,
  `id_sequencia`         INT NOT NULL DEFAULT 0,
  `descricao_ocorrencia` VARCHAR(255) NULL,
  `situacao`             CHAR(1) NOT NULL DEFAULT 'L',
  `numero_medidor`       VARCHAR(50) NULL,
  `constante_kwh`        DOUBLE NOT NULL DEFAULT 1,
  `leitura_kwh_anterior` DOUBLE NOT NULL DEFAULT 0,
  `leitura_kwh_atual`    DOUBLE NOT NULL DEFAULT 0,
  `leitura_kvarh_atual`  DOUBLE NOT NULL DEFAULT 0
);

-- Consumer unit. Address/phone columns stay NULL-able: the SQL falls back to the consumer's
-- value with COALESCE/IFNULL. No `matricula` here (it is read unqualified from consumidor
-- in joins with uc).
CREATE TABLE `uc` (
  `id`                         INT NOT NULL AUTO_INCREMENT,
  `id_consumidor`              INT NOT NULL DEFAULT 0,
  `id_usuario`                 INT NULL,
  `nome`                       VARCHAR(255) NULL,
  `cpf_cnpj`                   VARCHAR(18) NULL,
  `rg`                         VARCHAR(25) NULL,
  `ie`                         VARCHAR(40) NULL,
  `zlc`                        VARCHAR(20) NOT NULL DEFAULT '',
  `grupo`                      VARCHAR(10) NULL,
  `rota`                       INT NOT NULL DEFAULT 0,
  `sequencia`                  INT NOT NULL DEFAULT 0,
  `situacao`                   CHAR(1) NULL,
  `data_corte`                 DATE NULL,
  `classe`                     VARCHAR(100) NULL,
  `id_classe`                  VARCHAR(20) NULL,
  `descricao_classe`           VARCHAR(100) NULL,
  `descricao_classe_tar`       VARCHAR(100) NULL,
  `tipo_fase`                  VARCHAR(30) NULL,
  `fase_ligacao`               VARCHAR(30) NULL,
  `tensao`                     VARCHAR(50) NULL,
  `regiao`                     VARCHAR(30) NULL,
  `tipo_ligacao`               VARCHAR(50) NULL,
  `id_medidor`                 INT NOT NULL DEFAULT 0,
  `numero_medidor`             VARCHAR(50) NULL,
  `numero_caixa`               VARCHAR(50) NULL,
  `endereco`                   VARCHAR(255) NULL,
  `numero`                     VARCHAR(20) NULL,
  `complemento`                VARCHAR(255) NULL,
  `bairro`                     VARCHAR(100) NULL,
  `cidade`                     VARCHAR(100) NULL,
  `uf`                         CHAR(2) NULL,
  `cep`                        VARCHAR(10) NULL,
  `telefone`                   VARCHAR(30) NULL,
  `celular`                    VARCHAR(30) NULL,
  `fax`                        VARCHAR(30) NULL,
  `dia_vencimento`             VARCHAR(2) NULL,
  `endereco_entrega`           VARCHAR(255) NULL,
  `numero_entrega`             VARCHAR(20) NULL,
  `complemento_entrega`        VARCHAR(255) NULL,
  `bairro_entrega`             VARCHAR(100) NULL,
  `cidade_entrega`             VARCHAR(100) NULL,
  `uf_entrega`                 CHAR(2) NULL,
  `cep_entrega`                VARCHAR(10) NULL,
  `id_uc_referencia`           INT NOT NULL DEFAULT 0,
  `descricao_local_referencia` VARCHAR(255) NULL,
  `historico`                  TEXT NULL,
  PRIMARY KEY (`id`)
);

-- Consumer (member). `reclamante` (claimant) has the same columns.
CREATE TABLE `consumidor` (
  `id`                      INT NOT NULL AUTO_INCREMENT,
  `matricula`               INT NULL,
  `nome`                    VARCHAR(255) NULL,
  `tipo`                    CHAR(1) NULL,          -- 'F' person, 'J' company
  `cpf_cnpj`                VARCHAR(18) NULL,
  `rg`                      VARCHAR(25) NULL,
  `ie`                      VARCHAR(40) NULL,
  `data_nascimento`         DATE NULL,
  `estado_civil`            VARCHAR(30) NULL,
  `sexo`                    CHAR(1) NULL,
  `profissao`               VARCHAR(100) NULL,
  `descricao_nacionalidade` VARCHAR(100) NULL,
  `nome_pai`                VARCHAR(255) NULL,
  `nome_mae`                VARCHAR(255) NULL,
  `endereco`                VARCHAR(255) NULL,
  `numero`                  VARCHAR(20) NULL,
  `complemento`             VARCHAR(255) NULL,
  `bairro`                  VARCHAR(100) NULL,
  `municipio`               VARCHAR(100) NULL,
  `uf`                      CHAR(2) NULL,
  `cep`                     VARCHAR(10) NULL,
  `telefone`                VARCHAR(30) NULL,
  `celular`                 VARCHAR(30) NULL,
  `fax`                     VARCHAR(30) NULL,
  `email`                   VARCHAR(255) NULL,
  `data_cadastro`           DATE NULL,
  `associado`               TINYINT NOT NULL DEFAULT 0,
  `data_associacao`         DATE NULL,
  `consreg_fatwin`          INT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `reclamante` LIKE `consumidor`;

-- Service order / protocol: one row per (protocol id, sub-protocol id_sub).
-- No cpf_cnpj/rg/endereco/bairro/estado_civil/... here and no prazo_rural: those names are
-- read unqualified in joins with os.
CREATE TABLE `os` (
  `id`                    INT NOT NULL,
  `id_sub`                INT NOT NULL,
  `id_sub_parent`         INT NULL,
  `id_uc`                 INT NOT NULL DEFAULT 0,
  `id_consumidor`         INT NULL,               -- NULL on an order for a complainant
  `id_reclamante`         INT NULL,               -- NULL on an order for a consumer
  `id_usuario`            INT NOT NULL DEFAULT 0,
  `id_class_comercial`    VARCHAR(20) NOT NULL DEFAULT '',
  `descr_class_comercial` VARCHAR(255) NULL,
  `sequencia_os`          INT NULL,
  `nome`                  VARCHAR(255) NULL,
  `solicitante`           VARCHAR(255) NULL,
  `tipo_fase`             VARCHAR(30) NULL,
  `ti`                    CHAR(1) NULL,           -- 'U' urban, else rural
  `prazo`                 INT NULL,
  `descricao_motivo`      VARCHAR(255) NOT NULL DEFAULT '',
  `historico`             TEXT NULL,
  `observacao`            TEXT NULL,
  `forma_abertura`        VARCHAR(50) NULL,
  `forma_contato`         VARCHAR(50) NULL,
  `status`                VARCHAR(30) NULL,
  `status_sub`            VARCHAR(30) NULL,
  `mediacao`              VARCHAR(50) NULL,
  `acao`                  VARCHAR(255) NULL,
  `valor`                 DECIMAL(12,2) NULL,
  `data`                  DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `data_hora_usuario`     DATETIME NULL,
  `data_agendamento`      DATETIME NULL,
  `data_conclusao`        DATETIME NULL,
  `data_cancelamento`     DATETIME NULL,
  `data_desligamento`     DATE NULL,
  `data_ocorrencia`       DATETIME NULL,
  PRIMARY KEY (`id`, `id_sub`)
);

-- Commercial classification (id like '30.08'): term and unit used for the due date.
CREATE TABLE `classificacao_comercial` (
  `id`               VARCHAR(20) NOT NULL,
  `descricao`        VARCHAR(255) NULL,
  `prazo_urbano`     INT NOT NULL DEFAULT 0,
  `prazo_rural`      INT NOT NULL DEFAULT 0,
  `unidade`          VARCHAR(10) NOT NULL DEFAULT 'dias',   -- 'horas' or 'dias'
  `prazo_uteis`      TINYINT NOT NULL DEFAULT 0,            -- 1 = working days
  `imprime_apr`      TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
);

-- Fee of a service class per phase type (uc.tipo_fase); read by
-- classPrincipal.getValorTaxaPorFase, not by the report SQL.
CREATE TABLE `taxa_fase` (
  `id_class_comercial` VARCHAR(20) NOT NULL,
  `tipo_fase`          VARCHAR(30) NOT NULL,
  `valor`              DECIMAL(12,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (`id_class_comercial`, `tipo_fase`)
);

CREATE TABLE `os_conclusao` (
  `id`            INT NOT NULL,
  `id_sub`        INT NOT NULL,
  `historico`     TEXT NULL,
  `justificativa` TEXT NULL,
  PRIMARY KEY (`id`, `id_sub`)
);

CREATE TABLE `os_cancelamento` (
  `protocolo`     INT NOT NULL,
  `sub_protocolo` INT NOT NULL,
  `motivo`        TEXT NULL,
  PRIMARY KEY (`protocolo`, `sub_protocolo`)
);

CREATE TABLE `os_historico` (
  `id_atendimento` INT NOT NULL,          -- protocol (os.id)
  `id_sub`         INT NOT NULL DEFAULT 0,
  `data`           DATETIME NULL,
  `historico`      TEXT NULL
);

-- Installed load: carga_det.id = carga.id. The code fills an empty SELECT carga_det.*
-- result by index 0..5 (text at index 2), so keep six columns in this order.
CREATE TABLE `carga` (
  `id`            INT NOT NULL AUTO_INCREMENT,
  `id_uc`         INT NULL,
  `id_consumidor` INT NULL,
  `id_reclamante` INT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `carga_det` (
  `id`             INT NOT NULL,
  `item`           INT NOT NULL DEFAULT 0,
  `descricao`      VARCHAR(255) NULL,
  `quantidade`     DECIMAL(12,2) NOT NULL DEFAULT 0,
  `potencia`       DECIMAL(12,2) NOT NULL DEFAULT 0,
  `potencia_total` DECIMAL(12,2) NOT NULL DEFAULT 0
);

-- Communications sent for a protocol (id_origem/tipo_origem point at the record of origin).
CREATE TABLE `comunicacao` (
  `id`               INT NOT NULL AUTO_INCREMENT,
  `protocolo`        INT NOT NULL DEFAULT 0,
  `protocolo_sub`    INT NOT NULL DEFAULT 0,
  `id_origem`        INT NULL,
  `tipo_origem`      VARCHAR(50) NULL,
  `id_uc`            INT NULL,
  `nome_uc`          VARCHAR(255) NULL,
  `nome_solicitante` VARCHAR(255) NULL,
  `data`             DATETIME NULL,
  `data_variavel`    DATETIME NULL,
  `nome_colaborador` VARCHAR(255) NULL,
  `observacao`       TEXT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `laudo_dano_eletrico` (
  `id`                               INT NOT NULL AUTO_INCREMENT,
  `protocolo`                        INT NOT NULL DEFAULT 0,
  `sub_protocolo`                    INT NOT NULL DEFAULT 0,
  `id_uc`                            INT NULL,
  `nome_uc`                          VARCHAR(255) NULL,
  `procedente`                       TINYINT NULL,
  `data`                             DATETIME NULL,
  `nome_colaborador`                 VARCHAR(255) NULL,
  `data_limite_retirada_equipamento` DATE NULL,
  `data_laudo_assistencia`           DATE NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `reclamacao_equipamento` (
  `id`                    INT NOT NULL AUTO_INCREMENT,
  `protocolo`             INT NOT NULL DEFAULT 0,
  `sub_protocolo`         INT NOT NULL DEFAULT 0,
  `id_equipamento`        INT NULL,
  `descricao_equipamento` VARCHAR(255) NOT NULL DEFAULT '',
  `descricao`             TEXT NULL,
  `marca`                 VARCHAR(100) NULL,
  `modelo`                VARCHAR(100) NULL,
  `tipo_procedencia`      VARCHAR(50) NOT NULL DEFAULT '',
  `valor_conserto`        DECIMAL(12,2) NULL,     -- NULL until the repair is valued
  `id_fornecedor`         INT NULL,
  `descricao_fornecedor`  VARCHAR(255) NULL,
  `data_encaminhamento`   DATE NULL,
  `data_entrega`          DATE NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `analise_perturbacao` (
  `id`                 INT NOT NULL AUTO_INCREMENT,
  `protocolo`          INT NOT NULL DEFAULT 0,
  `sub_protocolo`      INT NOT NULL DEFAULT 0,
  `id_uc`              INT NULL,
  `nome_solicitante`   VARCHAR(255) NULL,
  `procedente`         TINYINT NULL,
  `observacao_analise` TEXT NULL,
  `data`               DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `data_solicitacao`   DATETIME NULL,
  `data_inicio`        DATETIME NULL,
  `data_fim`           DATETIME NULL,
  `numero_ocorrencia`  VARCHAR(50) NULL,
  `nome_colaborador`   VARCHAR(255) NULL,
  `descricao_causa`    VARCHAR(255) NULL,
  `descricao_servico`  VARCHAR(255) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `vistoria_unidade_consumidora` (
  `id`                             INT NOT NULL AUTO_INCREMENT,
  `protocolo`                      INT NOT NULL DEFAULT 0,
  `sub_protocolo`                  INT NOT NULL DEFAULT 0,
  `id_equipamento`                 INT NULL,
  `nome_equipamento`               VARCHAR(255) NULL,
  `impedimento_acesso`             TINYINT NULL,
  `equipamento_encontrado`         TINYINT NULL,
  `equipamento_funcionando`        TINYINT NULL,
  `fonte_alimentacao_funcionando`  TINYINT NULL,
  `instalacoes_inadequadas`        TINYINT NULL,
  `uso_incorreto`                  TINYINT NULL,
  `uso_carga_provoca_disturbios`   TINYINT NULL,
  `ligacao_clandestina`            TINYINT NULL,
  `medidor_irregular`              TINYINT NULL,
  `procedente`                     TINYINT NULL,
  `observacao_vistoria`            TEXT NULL,
  `id_colaborador`                 INT NULL,
  `nome_colaborador`               VARCHAR(255) NULL,
  `data_realizacao_laudo`          DATETIME NULL,
  `data_hora_ultima_atualizacao`   DATETIME NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `afericao_medidor_laudo` (
  `id`                  INT NOT NULL AUTO_INCREMENT,
  `protocolo`           INT NOT NULL DEFAULT 0,
  `sub_protocolo`       INT NOT NULL DEFAULT 0,
  `motivo_procedencia`  TEXT NULL,
  `id_medidor_retirado` INT NULL,
  PRIMARY KEY (`id`)
);

-- Voltage measurement report and its readings.
CREATE TABLE `laudo_tensao` (
  `id`               INT NOT NULL AUTO_INCREMENT,
  `protocolo`        INT NOT NULL DEFAULT 0,
  `protocolo_sub`    INT NOT NULL DEFAULT 0,
  `id_uc`            INT NULL,
  `nome_uc`          VARCHAR(255) NULL,
  `data_inicial`     DATETIME NULL,
  `data_final`       DATETIME NULL,
  `leitura`          VARCHAR(50) NULL,
  `intervalo`        VARCHAR(50) NULL,
  `procedente`       TINYINT NULL,
  `tipo`             VARCHAR(50) NULL,
  `nome_colaborador` VARCHAR(255) NULL,
  `observacao`       TEXT NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `laudo_tensao_det` (
  `id_laudo`  INT NOT NULL,
  `data_hora` DATETIME NULL,
  `tensao`    DOUBLE NULL
);

-- Reasons for failing a new-connection inspection. No `descricao`/`ativo` in
-- os_reprovacao_motivo: those are read unqualified in the join.
CREATE TABLE `motivo_reprovacao` (
  `id`        INT NOT NULL AUTO_INCREMENT,
  `descricao` VARCHAR(255) NOT NULL DEFAULT '',
  `ativo`     TINYINT NOT NULL DEFAULT 1,
  PRIMARY KEY (`id`)
);

CREATE TABLE `os_reprovacao_motivo` (
  `protocolo`     INT NOT NULL,
  `sub_protocolo` INT NOT NULL,
  `id_motivo`     INT NOT NULL
);

-- Debt instalment agreements. No matricula/valor_* names in uc or consumidor (read
-- unqualified in a join of uc, os_parcela, consumidor).
CREATE TABLE `os_parcela` (
  `id`                  INT NOT NULL AUTO_INCREMENT,
  `protocolo`           INT NOT NULL DEFAULT 0,
  `sub_protocolo`       INT NOT NULL DEFAULT 0,
  `id_uc`               INT NULL,
  `id_usuario`          INT NULL,
  `zlc`                 VARCHAR(20) NULL,
  `nome`                VARCHAR(255) NULL,
  `valor_total_divida`  DECIMAL(12,2) NOT NULL DEFAULT 0,
  `valor_parcelado`     DECIMAL(12,2) NOT NULL DEFAULT 0,
  `valor_entrada`       DECIMAL(12,2) NOT NULL DEFAULT 0,
  `quantidade_parcelas` INT NOT NULL DEFAULT 0,
  `tipo_parcela`        VARCHAR(50) NULL,
  `titular_cartao`      VARCHAR(255) NULL,
  `numero_cartao`       VARCHAR(30) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `os_parcela_det` (
  `id_parcela`     INT NOT NULL,
  `numero_parcela` INT NOT NULL DEFAULT 0,
  `valor`          DECIMAL(12,2) NOT NULL DEFAULT 0
);

CREATE TABLE `os_parcela_nf` (
  `id_parcela` INT NOT NULL,
  `numero_nf`  VARCHAR(30) NULL,
  `mesano`     VARCHAR(7) NULL,
  `datavenc`   DATE NULL,
  `valor`      DECIMAL(12,2) NOT NULL DEFAULT 0
);

-- Open invoices listed on a cut notice.
CREATE TABLE `os_corte_nf` (
  `id`        INT NOT NULL,           -- protocol (os.id)
  `id_sub`    INT NOT NULL,
  `id_uc`     INT NOT NULL DEFAULT 0,
  `numero_nf` VARCHAR(30) NULL,
  `mesano`    VARCHAR(7) NULL,
  `datavenc`  DATE NULL,
  `valor`     DECIMAL(12,2) NOT NULL DEFAULT 0
);

-- New-connection unit. It can stand in for uc (the pTabelaUc argument), so it has every uc
-- column, plus the donation-term columns. No `data` column here: it is read unqualified in a
-- join with os.
CREATE TABLE `uc_nova_ligacao` LIKE `uc`;
ALTER TABLE `uc_nova_ligacao`
  ADD COLUMN `orgao_expedicao`         VARCHAR(30) NULL,
  ADD COLUMN `descricao_nacionalidade` VARCHAR(100) NULL,
  ADD COLUMN `estado_civil`            VARCHAR(30) NULL,
  ADD COLUMN `doacao_material_ramal`   TINYINT NULL,
  ADD COLUMN `doacao_material_padrao`  TINYINT NULL,
  ADD COLUMN `doacao_material_kit`     TINYINT NULL;

-- Audit trail of uc: evento_auditoria 'O' = old values, 'U' = updated values.
CREATE TABLE `uc_auditoria` (
  `id_auditoria`       INT NOT NULL AUTO_INCREMENT,
  `evento_auditoria`   CHAR(1) NOT NULL DEFAULT 'U',
  `id`                 INT NOT NULL,            -- uc.id
  `protocolo`          INT NULL,
  `id_class_comercial` VARCHAR(20) NULL,
  `zlc`                VARCHAR(20) NULL,
  `nome`               VARCHAR(255) NULL,
  `id_medidor`         INT NULL,
  `endereco`           VARCHAR(255) NULL,
  `numero`             VARCHAR(20) NULL,
  `complemento`        VARCHAR(255) NULL,
  `bairro`             VARCHAR(100) NULL,
  PRIMARY KEY (`id_auditoria`)
);

-- Bank debit data of a unit (table name passed to ImprimirAutorizacaoDebito).
CREATE TABLE `banco_uc` (
  `id`              INT NOT NULL,            -- uc.id
  `zlc`             VARCHAR(20) NULL,
  `nome`            VARCHAR(255) NULL,
  `descricao_banco` VARCHAR(100) NULL,
  `agencia`         VARCHAR(20) NULL,
  `conta_corrente`  VARCHAR(30) NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `ouvidoria` (
  `id`                                INT NOT NULL AUTO_INCREMENT,
  `protocolo`                         INT NOT NULL DEFAULT 0,
  `protocolo_sub`                     INT NOT NULL DEFAULT 0,
  `id_classificacao_comercial`        VARCHAR(20) NOT NULL DEFAULT '',
  `descricao_classificacao_comercial` VARCHAR(255) NULL,
  `descricao_ouvidoria_origem`        VARCHAR(255) NULL,
  `nome_consumidor`                   VARCHAR(255) NULL,
  `conclusao`                         TEXT NULL,
  `procedente`                        TINYINT NULL,
  `data_inclusao`                     DATETIME NULL,
  `data_prazo`                        DATE NULL,
  `data_conclusao`                    DATETIME NULL,
  PRIMARY KEY (`id`)
);

CREATE TABLE `ouvidoria_os` (
  `id_ouvidoria`     INT NOT NULL,
  `os_protocolo`     INT NULL,
  `os_protocolo_sub` INT NULL,
  `os_sequencia`     INT NULL
);

-- -------------------------------------------------------------------------------------
-- Rows: settings and the one company.
-- -------------------------------------------------------------------------------------
INSERT INTO `config` (`chave`, `valor`) VALUES
  ('sistema.rpt.os',                                 'os.rpt'),
  ('sistema.rpt.os_obras',                           'os_obras.rpt'),
  ('sistema.rpt.os.imprimirCargaInstalada',          '1'),
  ('sistema.rpt.croqui',                             'croquiOS.rpt'),
  ('sistema.rpt.reclamacao',                         'reclamacao.rpt'),
  ('sistema.rpt.contratoParcelamento',               'RelContratoParcelamentoSelritra.rpt'),
  ('integracao.bd.fatwin',                           'fatwin'),
  ('email.sac',                                      'sac@coop.example'),
  ('email.Endereco',                                 'contato@coop.example'),
  ('empresa.0800',                                   '0800 000 0000'),
  ('empresa.Almoxarife',                             'Almoxarife'),
  ('atendimento.20.08.Prazo.Laudo_da_Assistencia',   '15'),
  ('atendimento.20.08.Prazo.Laudo_de_Comunicacao',   '10'),
  ('atendimento.20.08.Prazo.Laudo_ate_Conclusao',    '30'),
  ('atendimento.ImprimirAlteracaoCadastralAnterior', '1'),
  ('cooperativa.rpt.fichamatricula.principal',       'FichaMatriculaPrincipal.rpt'),
  ('cooperativa.rpt.fichamatricula.verso',           'FichaMatriculaVerso.rpt'),
  ('cooperativa.rpt.fichamatricula.proposta',        'FichaMatriculaProposta.rpt');

INSERT INTO `empresa` (`id`, `nome`, `razao_social`, `sigla`, `telefone`, `cnpj`,
                       `inscricao_estadual`, `endereco`, `cidade`, `uf`, `cep`, `email`)
VALUES (1, 'Cooperativa de Eletrificação Exemplo',
        'Cooperativa de Eletrificação Exemplo Ltda', 'CEEX', '(51) 3000-0000',
        '00.000.000/0001-00', '000/0000000', 'Rua Exemplo, 100', 'Cidade Exemplo', 'RS',
        '90000-000', 'contato@coop.example');

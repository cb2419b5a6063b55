-- The tables and columns that the library's SQL reads and writes, and only those.
-- Load it into the program's database (classPrincipal.mySqlDataBase): stubs/setup does
--   mariadb modulos < src/schema.sql
-- The other schemas are named in the code (nss, selteza, suporte_timesheet) or by the
-- integracao.bd.* settings inserted at the end (medicao, fatwin, linkcenter, plano_contas, contab).
-- Safe to load twice.

-- The program's database -------------------------------------------------------------------

CREATE TABLE IF NOT EXISTS `configuracoes` (
  `nome` VARCHAR(100) NOT NULL PRIMARY KEY,
  `tipo` VARCHAR(30) NOT NULL DEFAULT 'string',
  `valor` TEXT,
  `valor_padrao` TEXT,
  `descricao` VARCHAR(255),
  `acesso` INT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `rastreamento` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `data` DATETIME,
  `descricao` BLOB,
  `cod_usuario` INT,
  `login_usuario` VARCHAR(50),
  `nome_computador` BLOB,
  `mac_address` BLOB,
  `versao` VARCHAR(30)
);

CREATE TABLE IF NOT EXISTS `erro` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `cod_usuario` INT,
  `login_usuario` VARCHAR(50),
  `descricao` TEXT,
  `form` VARCHAR(100),
  `sql` TEXT,
  `data` DATETIME,
  `nome_computador` VARCHAR(100),
  `mac_address` VARCHAR(255),
  `versao` VARCHAR(30)
);

CREATE TABLE IF NOT EXISTS `empresa` (
  `id_empresa` INT NOT NULL PRIMARY KEY,
  `sigla` VARCHAR(20),
  `razao_social` VARCHAR(150),
  `cnpj` VARCHAR(20),
  `inscricao_estadual` VARCHAR(20),
  `endereco` VARCHAR(150),
  `numero` VARCHAR(10),
  `complemento` VARCHAR(50),
  `cep` VARCHAR(10),
  `bairro` VARCHAR(60),
  `cidade` VARCHAR(60),
  `uf` CHAR(2),
  `fone` VARCHAR(20),
  `fax` VARCHAR(20),
  `endereco_web` VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS `tarifa_classe` (
  `id` INT NOT NULL PRIMARY KEY,
  `codigo_classe` VARCHAR(10),
  `descricao_classe` VARCHAR(100),
  `codigo_sub_classe` VARCHAR(10),
  `descricao_sub_classe` VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS `classe` (
  `id` INT NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(100) COMMENT 'Descrição da classe',
  `ativo` TINYINT(1) NOT NULL DEFAULT 1,
  `id_tarifa_classe` INT,
  FOREIGN KEY (`id_tarifa_classe`) REFERENCES `tarifa_classe` (`id`)
) COMMENT 'Classes de consumo';

CREATE TABLE IF NOT EXISTS `natureza` (
  `id` INT NOT NULL PRIMARY KEY,
  `historico` VARCHAR(255)
);

CREATE TABLE IF NOT EXISTS `regional` (
  `id` INT NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS `almox` (
  `id` INT NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(100),
  `estocado` TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS `familia` (
  `id` INT NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS `material` (
  `id` BIGINT NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(150)
);

CREATE TABLE IF NOT EXISTS `nacionalidade` (
  `id` INT NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(100),
  `ativo` TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS `dia_vencimento` (
  `dia_vencimento` INT NOT NULL PRIMARY KEY,
  `ativo` TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE IF NOT EXISTS `atendimento_comercial` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `protocolo` VARCHAR(30) NOT NULL,
  `sub_protocolo` INT,
  `codigo_classificacao_comercial` VARCHAR(20),
  `data_hora` DATETIME,
  `evento` VARCHAR(20),
  `tipo_atendimento` VARCHAR(50),
  `id_consumidor` INT,
  `nome_consumidor` VARCHAR(150),
  `id_uc` INT,
  `nome_uc` VARCHAR(150),
  `id_reclamante` INT,
  `nome_reclamante` VARCHAR(150),
  `observacao` TEXT,
  `id_posto_atendimento` INT,
  `ds_posto_atendimento` VARCHAR(100),
  `id_usuario` INT
);

CREATE TABLE IF NOT EXISTS `classificacao_comercial` (
  `id` VARCHAR(20) NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(150),
  `unidade` VARCHAR(50),
  `prazo_urbano` DECIMAL(10,2),
  `prazo_rural` DECIMAL(10,2),
  `prazo_grupo_a` DECIMAL(10,2),
  `valor_monofasico` DECIMAL(12,2),
  `valor_bifasico` DECIMAL(12,2),
  `valor_trifasico` DECIMAL(12,2),
  `valor_grupo_a` DECIMAL(12,2)
);

CREATE TABLE IF NOT EXISTS `consumidor` (
  `id` INT NOT NULL PRIMARY KEY,
  `nome` VARCHAR(150),
  `cpf_cnpj` VARCHAR(20) UNIQUE,
  `matricula` INT,
  `email` VARCHAR(100),
  `telefone` VARCHAR(20),
  `celular` VARCHAR(20),
  `fax` VARCHAR(20)
);

CREATE TABLE IF NOT EXISTS `reclamante` LIKE `consumidor`;

CREATE TABLE IF NOT EXISTS `uc` (
  `id` INT NOT NULL PRIMARY KEY,
  `nome` VARCHAR(150),
  `id_consumidor` INT,
  `id_medidor` INT,
  `grupo` VARCHAR(5),
  `tipo_fase` CHAR(1),
  `zlc` VARCHAR(11),
  FOREIGN KEY (`id_consumidor`) REFERENCES `consumidor` (`id`)
) COMMENT 'Unidades consumidoras';

CREATE TABLE IF NOT EXISTS `os` (
  `id` VARCHAR(20) NOT NULL,
  `id_sub` INT NOT NULL,
  `id_sub_parent` INT,
  `data` DATETIME,
  `id_consumidor` INT,
  `id_reclamante` INT,
  `id_uc` INT,
  `id_class_comercial` VARCHAR(20),
  `descr_class_comercial` VARCHAR(150),
  `ti` CHAR(1),
  `prazo` DECIMAL(10,2),
  `unidade` VARCHAR(50),
  `nome` VARCHAR(150),
  `id_medidor` INT,
  `medidor_marca` VARCHAR(50),
  `medidor_modelo` VARCHAR(50),
  `medidor_numero` VARCHAR(30),
  `medidor_num_digitos` INT,
  `medidor_tensao` VARCHAR(30),
  `medidor_corrente` VARCHAR(30),
  `medidor_constante` DOUBLE,
  `medidor_leitura_kwh` DOUBLE,
  `medidor_lacre` VARCHAR(30),
  `medidor_lacre_caixa` VARCHAR(30),
  `medidor_outros_lacres` VARCHAR(100),
  `observacao` TEXT,
  `solicitante` VARCHAR(150),
  `historico` TEXT,
  `tipo_fase` VARCHAR(20),
  `kw` DOUBLE,
  `id_motivo` INT,
  `descricao_motivo` VARCHAR(150),
  `status` VARCHAR(30),
  `status_sub` VARCHAR(30),
  `data_conclusao` DATETIME,
  `data_reprovacao` DATETIME,
  `id_usuario` INT,
  `data_hora_usuario` DATETIME,
  `id_posto_atendimento` INT,
  `ds_posto_atendimento` VARCHAR(100),
  PRIMARY KEY (`id`, `id_sub`)
);

-- SalvarAuditoria: the columns of os, in its order, then its eight.
CREATE TABLE IF NOT EXISTS `os_auditoria` AS
  SELECT *,
    CAST(NULL AS CHAR(30)) AS `protocolo`,
    CAST(NULL AS CHAR(10)) AS `sub_protocolo`,
    CAST(NULL AS CHAR(20)) AS `codigo_classificacao_comercial`,
    CAST(NULL AS SIGNED) AS `id_fat_empresa`,
    CAST(NULL AS DATETIME) AS `data_hora_auditoria`,
    CAST(NULL AS CHAR(50)) AS `evento`,
    CAST(NULL AS SIGNED) AS `id_usuario_auditoria`,
    CAST(NULL AS CHAR(100)) AS `nome_usuario_auditoria`
  FROM `os` WHERE FALSE;

CREATE TABLE IF NOT EXISTS `os_historico` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `historico` TEXT,
  `data` DATETIME,
  `id_uc` INT,
  `id_consumidor` INT,
  `id_reclamante` INT,
  `id_atendimento` VARCHAR(20),
  `id_sub` INT,
  `id_usuario` INT,
  `data_hora_usuario` DATETIME
);

CREATE TABLE IF NOT EXISTS `banco` (
  `id` INT NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(100),
  `grupo` VARCHAR(20),
  `conta_padrao` TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS `feriados` (
  `data` DATE NOT NULL PRIMARY KEY,
  `descricao` VARCHAR(100)
);

-- The shared schemas ------------------------------------------------------------------------

CREATE DATABASE IF NOT EXISTS `nss` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `nss`.`configuracao` (
  `parametro` VARCHAR(100) NOT NULL PRIMARY KEY,
  `valor` TEXT,
  `descricao` VARCHAR(255)
);

CREATE TABLE IF NOT EXISTS `nss`.`rastreamento` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `cod_usuario` INT,
  `login_usuario` VARCHAR(50),
  `descricao` BLOB,
  `data_hora` DATETIME,
  `banco` VARCHAR(64),
  `tabela` VARCHAR(128),
  `tipo` CHAR(1),
  `nome_computador` BLOB,
  `mac_address` BLOB,
  `versao` VARCHAR(30)
);

CREATE TABLE IF NOT EXISTS `nss`.`menu_sistema` (
  `id_sistema` INT NOT NULL,
  `id_parent` INT NOT NULL,
  `id_children` INT NOT NULL,
  `name` VARCHAR(100),
  `text` VARCHAR(150),
  PRIMARY KEY (`id_sistema`, `id_children`)
);

CREATE DATABASE IF NOT EXISTS `selteza` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `selteza`.`sistemas` (
  `id` INT NOT NULL PRIMARY KEY,
  `prefixo_tabelas` VARCHAR(20) NOT NULL UNIQUE
);

-- The support log (GravaErro's second write) ------------------------------------------------

CREATE DATABASE IF NOT EXISTS `suporte_timesheet` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `suporte_timesheet`.`erro` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `cod_usuario` INT,
  `login_usuario` VARCHAR(50),
  `descricao` TEXT,
  `codigo_empresa` VARCHAR(10),
  `nome_empresa` VARCHAR(150),
  `form` VARCHAR(100),
  `sql` TEXT,
  `data` DATETIME,
  `nome_computador` VARCHAR(100),
  `mac_address` VARCHAR(255),
  `sistema` VARCHAR(100),
  `versao_odbc` VARCHAR(30),
  `versao` VARCHAR(30)
);

-- The module schemas that the settings name ----------------------------------------------------

CREATE DATABASE IF NOT EXISTS `medicao` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `medicao`.`medidor` (
  `id` INT NOT NULL PRIMARY KEY,
  `descricao_fabricante` VARCHAR(50),
  `modelo` VARCHAR(50),
  `numero` VARCHAR(30),
  `numero_digitos` INT,
  `descricao_tensao` VARCHAR(30),
  `descricao_corrente` VARCHAR(30),
  `const_kwh` DECIMAL(12,4),
  `ultima_leitura_kwh` DECIMAL(12,2),
  `lacre_medidor` VARCHAR(30),
  `lacre_caixa` VARCHAR(30),
  `outros_lacres` VARCHAR(100)
);

CREATE TABLE IF NOT EXISTS `medicao`.`ramal_historico` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `id_ramal` INT,
  `id_uc` INT,
  `data` DATETIME,
  `id_docto` BIGINT,
  `id_docto_sub` INT,
  `tipo_docto` VARCHAR(20),
  `historico` TEXT,
  `id_usuario` INT,
  `data_hora_usuario` DATETIME
);

CREATE DATABASE IF NOT EXISTS `fatwin` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `fatwin`.`configuracoes` (
  `nome` VARCHAR(100) NOT NULL PRIMARY KEY,
  `valor` TEXT
);

CREATE TABLE IF NOT EXISTS `fatwin`.`uc_faturamento` (
  `zona` VARCHAR(3) NOT NULL,
  `livro` VARCHAR(2) NOT NULL,
  `conta` VARCHAR(6) NOT NULL,
  `historico` TEXT,
  PRIMARY KEY (`zona`, `livro`, `conta`)
);

CREATE DATABASE IF NOT EXISTS `linkcenter` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `linkcenter`.`atendimento_comercial` LIKE `atendimento_comercial`;

CREATE DATABASE IF NOT EXISTS `plano_contas` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `plano_contas`.`backup` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `data` DATE NOT NULL,
  `database` VARCHAR(64) NOT NULL
);

CREATE DATABASE IF NOT EXISTS `contab` CHARACTER SET utf8mb4;

CREATE TABLE IF NOT EXISTS `contab`.`CTB_LOG_LCTO_BALANCETE` (
  `ID` INT AUTO_INCREMENT PRIMARY KEY,
  `DATA_ULTIMO_LCTO` DATETIME,
  `PERIODO` DATE NOT NULL,
  `tipo` VARCHAR(10) NOT NULL
);

CREATE TABLE IF NOT EXISTS `contab`.`ctb_saldos_temp` (
  `conta` VARCHAR(30) NOT NULL,
  `periodo` DATE NOT NULL,
  `saldoanterior` DECIMAL(15,2) NOT NULL DEFAULT 0,
  `debito` DECIMAL(15,2) NOT NULL DEFAULT 0,
  `credito` DECIMAL(15,2) NOT NULL DEFAULT 0,
  `saldoatual` DECIMAL(15,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (`conta`, `periodo`)
);

CREATE TABLE IF NOT EXISTS `contab`.`ctb_diario_header` (
  `id_header` INT NOT NULL PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS `contab`.`ctb_lote` (
  `id` INT AUTO_INCREMENT PRIMARY KEY,
  `periodo` VARCHAR(7) NOT NULL,
  `tipo` VARCHAR(20) NOT NULL,
  `aberto_fechado` CHAR(1) NOT NULL DEFAULT 'A'
);

CREATE TABLE IF NOT EXISTS `contab`.`ctb_plano_contas` (
  `CONTA` VARCHAR(30) NOT NULL PRIMARY KEY,
  `DESCRIÇÃO` VARCHAR(150)
);

-- The settings that point at the module schemas and the support log server --------------------

INSERT IGNORE INTO `configuracoes` (`nome`, `tipo`, `valor`, `descricao`) VALUES
  ('integracao.bd.medicao', 'string', 'medicao', 'Banco de dados da medição'),
  ('integracao.bd.fatwin', 'string', 'fatwin', 'Banco de dados do faturamento'),
  ('integracao.bd.linkcenter', 'string', 'linkcenter', 'Banco de dados do atendimento'),
  ('integracao.bd.contabilidade.plano_contas', 'string', 'plano_contas', 'Banco de dados do plano de contas'),
  ('integracao.bd.contab', 'string', 'contab', 'Banco de dados da contabilidade'),
  ('suporte.usuario', 'string', '<DB_USER>', 'Usuário do servidor de log de suporte'),
  ('suporte.senha', 'string', '<DB_PASSWORD>', 'Senha do servidor de log de suporte');

-- Reseller (partner) database: one per reseller, named by the lower-cased reseller name.
-- Load into a database the caller has created:
--   mysql -umps -pmps -h127.0.0.1 -e "CREATE DATABASE IF NOT EXISTS somedb"
--   mysql -umps -pmps -h127.0.0.1 somedb < database/revenda.sql
-- Only the tables and columns the programs use. Text compares are case-insensitive
-- (utf8mb4_general_ci, the same in every database). Flags are lower case:
-- ativa 'a'/'i', status 'a'/'n'/'i'.

CREATE TABLE IF NOT EXISTS `cliente` (
  `id_cliente` INT NOT NULL AUTO_INCREMENT,
  `nome` VARCHAR(255) NOT NULL,
  `status` CHAR(1) NOT NULL DEFAULT 'a',
  `razao_social` VARCHAR(255) NULL DEFAULT NULL,
  `email` VARCHAR(1000) NULL DEFAULT NULL,
  PRIMARY KEY (`id_cliente`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `fabricante` (
  `id_fabricante` INT NOT NULL AUTO_INCREMENT,
  `fabricante` VARCHAR(255) NOT NULL,
  PRIMARY KEY (`id_fabricante`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `modelo` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `id_fabricante` INT NOT NULL,
  `modelo` VARCHAR(255) NOT NULL,
  `imagem` VARCHAR(255) NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `site` (
  `id_site` INT NOT NULL AUTO_INCREMENT,
  `nome_site` VARCHAR(255) NOT NULL,
  PRIMARY KEY (`id_site`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- atualizacao is read back through CDate, so it is never NULL.
-- The unique key backs 014's INSERT IGNORE (one device per serial per client).
CREATE TABLE IF NOT EXISTS `equipamento` (
  `id_equipamento` INT NOT NULL AUTO_INCREMENT,
  `nome_equipamento` VARCHAR(255) NULL DEFAULT NULL,
  `numero_serie` VARCHAR(100) NOT NULL,
  `endereco` VARCHAR(255) NULL DEFAULT NULL,
  `ativa` CHAR(1) NOT NULL DEFAULT 'a',
  `contrato` CHAR(1) NOT NULL DEFAULT 'a',
  `status` VARCHAR(255) NULL DEFAULT NULL,
  `powerup` VARCHAR(100) NULL DEFAULT NULL,
  `fabricante` VARCHAR(255) NULL DEFAULT NULL,
  `modelo` VARCHAR(255) NULL DEFAULT NULL,
  `firmware` VARCHAR(255) NULL DEFAULT NULL,
  `atualizacao` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `hostname` VARCHAR(255) NULL DEFAULT NULL,
  `cor` VARCHAR(50) NULL DEFAULT NULL,
  `tipo` VARCHAR(50) NULL DEFAULT NULL,
  `cliente_id_cliente` INT NOT NULL,
  `tipo_cad` VARCHAR(20) NULL DEFAULT NULL,
  `id_modelo` INT NULL DEFAULT NULL,
  `data_entrada` DATETIME NULL DEFAULT NULL,
  `excluido` CHAR(1) NULL DEFAULT NULL,
  `origem` INT NOT NULL DEFAULT 0,
  `id_estoque` INT NULL DEFAULT NULL,
  `volumetria` INT NOT NULL DEFAULT 0,
  `patrimonio` VARCHAR(100) NULL DEFAULT NULL,
  `site_id_site` INT NULL DEFAULT NULL,
  `new_equip` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id_equipamento`),
  UNIQUE KEY `uk_equipamento_cliente_serie` (`cliente_id_cliente`, `numero_serie`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Counters are signed: 007 subtracts them.
CREATE TABLE IF NOT EXISTS `contador` (
  `id_contador` INT NOT NULL AUTO_INCREMENT,
  `tipo` VARCHAR(50) NULL DEFAULT NULL,
  `descricao` VARCHAR(100) NOT NULL,
  `contador` INT NOT NULL DEFAULT 0,
  `data` DATETIME NOT NULL,
  `cliente_id_cliente` INT NOT NULL,
  `equipamento_id_equipamento` INT NOT NULL,
  `numero_serie` VARCHAR(100) NULL DEFAULT NULL,
  PRIMARY KEY (`id_contador`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `contador_prod` (
  `id_contador` INT NOT NULL AUTO_INCREMENT,
  `tipo` VARCHAR(50) NULL DEFAULT NULL,
  `descricao` VARCHAR(100) NOT NULL,
  `contador` INT NOT NULL DEFAULT 0,
  `data` DATETIME NOT NULL,
  `cliente_id_cliente` INT NOT NULL,
  `equipamento_id_equipamento` INT NOT NULL,
  `numero_serie` VARCHAR(100) NULL DEFAULT NULL,
  PRIMARY KEY (`id_contador`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `contador_resumo` (
  `id_contador` INT NOT NULL AUTO_INCREMENT,
  `tipo` VARCHAR(50) NULL DEFAULT NULL,
  `descricao` VARCHAR(100) NOT NULL,
  `contador` INT NOT NULL DEFAULT 0,
  `data` DATETIME NOT NULL,
  `cliente_id_cliente` INT NOT NULL,
  `equipamento_id_equipamento` INT NOT NULL,
  `data_ref` DATETIME NULL DEFAULT NULL,
  `data_update` DATETIME NULL DEFAULT NULL,
  PRIMARY KEY (`id_contador`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `contador_reset` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `cliente_id_cliente` INT NOT NULL,
  `equipamento_id_equipamento` INT NOT NULL,
  `descricao` VARCHAR(100) NOT NULL,
  `contador_antigo` INT NOT NULL DEFAULT 0,
  `contador_novo` INT NOT NULL DEFAULT 0,
  `created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `deleted` TINYINT NOT NULL DEFAULT 0,
  `deleted_at` DATETIME NULL DEFAULT NULL,
  `notes` TEXT NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Unique dia: 014 upserts with ON DUPLICATE KEY UPDATE. status 'N' pending, 'S' done.
CREATE TABLE IF NOT EXISTS `dashboard_update` (
  `dia` DATE NOT NULL,
  `status` CHAR(1) NOT NULL DEFAULT 'N',
  UNIQUE KEY `uk_dashboard_update_dia` (`dia`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `notificacao` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `tipo` VARCHAR(100) NOT NULL,
  `data_notificacao` DATETIME NOT NULL,
  `id_cliente` INT NOT NULL,
  `visto` VARCHAR(3) NOT NULL DEFAULT 'nao',
  `desabilitar` VARCHAR(3) NOT NULL DEFAULT 'nao',
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `notificacao_contador` (
  `id_notificacao` INT NOT NULL,
  `id_equipamento` INT NOT NULL,
  `descricao` VARCHAR(100) NOT NULL,
  `data_anterior` DATETIME NULL DEFAULT NULL,
  `contador_anterior` INT NULL DEFAULT NULL,
  `data_posterior` DATETIME NULL DEFAULT NULL,
  `contador_posterior` INT NULL DEFAULT NULL,
  `id_cliente` INT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- cliente holds the client's name. leitura is read back through CDate, so it is never NULL.
-- The unique key backs 014's INSERT IGNORE.
CREATE TABLE IF NOT EXISTS `agentes` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `cliente` VARCHAR(255) NOT NULL,
  `leitura` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `hostname` VARCHAR(255) NOT NULL,
  `os` VARCHAR(255) NULL DEFAULT NULL,
  `dominio` VARCHAR(255) NULL DEFAULT NULL,
  `endereco` VARCHAR(255) NULL DEFAULT NULL,
  `mainver` VARCHAR(100) NULL DEFAULT NULL,
  `status` VARCHAR(10) NULL DEFAULT NULL,
  PRIMARY KEY (`id`),
  UNIQUE KEY `uk_agentes_cliente_hostname` (`cliente`, `hostname`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `ip_change` (
  `id_equipamento` INT NOT NULL,
  `endereco_old` VARCHAR(255) NULL DEFAULT NULL,
  `endereco_new` VARCHAR(255) NULL DEFAULT NULL,
  `data_change` DATETIME NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `eventos` (
  `id_cliente` INT NOT NULL,
  `id_equipamento` INT NOT NULL,
  `severity` INT NOT NULL DEFAULT 0,
  `code` INT NOT NULL DEFAULT 0,
  `group_evt` INT NOT NULL DEFAULT 0,
  `time_evt` TIME NULL DEFAULT NULL,
  `descr` VARCHAR(1000) NULL DEFAULT NULL,
  `data_evento` DATETIME NULL DEFAULT NULL,
  `data_proc` DATETIME NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- One row. peso_hist + peso_prod must total 100 (002/014 fall back to 50/50 otherwise).
-- spl_auto_cad is read as a Boolean by 011. notificar_* are 'sim'/'nao'.
CREATE TABLE IF NOT EXISTS `config` (
  `peso_hist` INT NOT NULL DEFAULT 50,
  `peso_prod` INT NOT NULL DEFAULT 50,
  `spl_auto_cad` TINYINT(1) NOT NULL DEFAULT 0,
  `primeiro_aviso` INT NULL DEFAULT NULL,
  `segundo_aviso` INT NULL DEFAULT NULL,
  `email_notificacao` VARCHAR(1000) NULL DEFAULT NULL,
  `troca_prematura` INT NOT NULL DEFAULT 0,
  `email_troca_normal` VARCHAR(1000) NULL DEFAULT NULL,
  `email_troca_prematura` VARCHAR(1000) NULL DEFAULT NULL,
  `notificar_cliente` VARCHAR(3) NOT NULL DEFAULT 'nao',
  `notificar_todas_trocas` VARCHAR(3) NOT NULL DEFAULT 'nao',
  `assunto_troca_normal` VARCHAR(255) NULL DEFAULT NULL,
  `assunto_troca_prematura` VARCHAR(255) NULL DEFAULT NULL,
  `corpo_troca_normal` TEXT NULL DEFAULT NULL,
  `corpo_troca_prematura` TEXT NULL DEFAULT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Supplies ------------------------------------------------------------------

CREATE TABLE IF NOT EXISTS `tipo_material` (
  `id_tipo_material` INT NOT NULL AUTO_INCREMENT,
  `tipo` VARCHAR(100) NOT NULL,
  `grupo` VARCHAR(100) NULL DEFAULT NULL,
  `kb` VARCHAR(3) NULL DEFAULT NULL,
  PRIMARY KEY (`id_tipo_material`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `item` (
  `id_item` INT NOT NULL AUTO_INCREMENT,
  `id_tipo_material` INT NOT NULL,
  `material` VARCHAR(500) NULL DEFAULT NULL,
  `cor` VARCHAR(50) NULL DEFAULT NULL,
  `part_number` VARCHAR(100) NULL DEFAULT NULL,
  `capacidade` INT NULL DEFAULT NULL,
  `id_fabricante` INT NULL DEFAULT NULL,
  `descricao` VARCHAR(500) NULL DEFAULT NULL,
  `cod_interno` VARCHAR(100) NULL DEFAULT NULL,
  `add_manual` VARCHAR(3) NULL DEFAULT NULL,
  `qualidade` VARCHAR(50) NULL DEFAULT NULL,
  `confianca` VARCHAR(50) NULL DEFAULT NULL,
  PRIMARY KEY (`id_item`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `item_padrao` (
  `id_item_padrao` INT NOT NULL AUTO_INCREMENT,
  `id_tipo_item` INT NOT NULL,
  `id_item` INT NOT NULL,
  `id_modelo` INT NOT NULL,
  `nome_tipo_material` VARCHAR(500) NULL DEFAULT NULL,
  `cor` VARCHAR(50) NULL DEFAULT NULL,
  PRIMARY KEY (`id_item_padrao`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `item_padrao_excecao` (
  `id_padrao_excecao` INT NOT NULL AUTO_INCREMENT,
  `id_item` INT NOT NULL,
  `id_modelo` INT NOT NULL,
  `id_tipo_item` INT NOT NULL,
  `id_cliente` INT NOT NULL,
  `nome_tipo_material` VARCHAR(500) NULL DEFAULT NULL,
  `cor` VARCHAR(50) NULL DEFAULT NULL,
  PRIMARY KEY (`id_padrao_excecao`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `compatibilidade` (
  `id_item` INT NOT NULL,
  `id_modelo` INT NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- quantidade is signed: a debit can take the stock below zero.
CREATE TABLE IF NOT EXISTS `estoque_suprimento` (
  `id_estoque_suprimento` INT NOT NULL AUTO_INCREMENT,
  `id_estoque` INT NOT NULL,
  `id_item` INT NOT NULL,
  `quantidade` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id_estoque_suprimento`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `spl_control_id` (
  `spl_id` INT NOT NULL,
  PRIMARY KEY (`spl_id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- The spl_*_date columns are read back through CDate, so they are never NULL.
CREATE TABLE IF NOT EXISTS `spl_compare` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `id_cliente` INT NOT NULL,
  `spl_control_id` INT NOT NULL DEFAULT 0,
  `id_equipamento` INT NOT NULL,
  `spl_serial` VARCHAR(100) NULL DEFAULT NULL,
  `spl_first_date` DATETIME NOT NULL,
  `spl_last_date` DATETIME NOT NULL,
  `spl_date_end` DATETIME NOT NULL,
  `spl_first_count` INT NOT NULL DEFAULT 0,
  `spl_last_count` INT NOT NULL DEFAULT 0,
  `spl_coverage` DOUBLE NOT NULL DEFAULT 0,
  `spl_level_in` INT NOT NULL DEFAULT 0,
  `spl_level` INT NOT NULL DEFAULT 0,
  `spl_printed_pages` INT NOT NULL DEFAULT 0,
  `spl_id_item` INT NOT NULL DEFAULT 0,
  `spl_id_tipo` INT NOT NULL DEFAULT 0,
  `spl_color` VARCHAR(50) NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `spl_view` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `id_cliente` INT NOT NULL,
  `spl_control_id` INT NOT NULL DEFAULT 0,
  `id_equipamento` INT NOT NULL,
  `spl_serial` VARCHAR(100) NULL DEFAULT NULL,
  `spl_first_date` DATETIME NOT NULL,
  `spl_last_date` DATETIME NOT NULL,
  `spl_date_end` DATETIME NOT NULL,
  `spl_first_count` INT NOT NULL DEFAULT 0,
  `spl_last_count` INT NOT NULL DEFAULT 0,
  `spl_coverage` DOUBLE NOT NULL DEFAULT 0,
  `spl_level_in` INT NOT NULL DEFAULT 0,
  `spl_level` INT NOT NULL DEFAULT 0,
  `spl_printed_pages` INT NOT NULL DEFAULT 0,
  `spl_id_item` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `spl_prod` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `id_cliente` INT NOT NULL,
  `spl_control_id` INT NOT NULL DEFAULT 0,
  `id_equipamento` INT NOT NULL,
  `spl_serial` VARCHAR(100) NULL DEFAULT NULL,
  `spl_first_date` DATETIME NOT NULL,
  `spl_last_date` DATETIME NOT NULL,
  `spl_date_end` DATETIME NOT NULL,
  `spl_first_count` INT NOT NULL DEFAULT 0,
  `spl_last_count` INT NOT NULL DEFAULT 0,
  `spl_coverage` DOUBLE NOT NULL DEFAULT 0,
  `spl_level_in` INT NOT NULL DEFAULT 0,
  `spl_level` INT NOT NULL DEFAULT 0,
  `spl_printed_pages` INT NOT NULL DEFAULT 0,
  `spl_id_item` INT NOT NULL DEFAULT 0,
  `tipo` VARCHAR(100) NOT NULL,
  `cor` VARCHAR(50) NOT NULL,
  `id_pedido` INT NULL DEFAULT NULL,
  `spl_notified` TINYINT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- id_change holds spl_view.id. alerta_mail is NULL until 010 sets 's'; 004 counts only
-- rows whose status is NULL.
CREATE TABLE IF NOT EXISTS `spl_change` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `id_change` INT NOT NULL,
  `date_change` DATETIME NOT NULL,
  `origem` VARCHAR(50) NULL DEFAULT NULL,
  `id_estoque` INT NULL DEFAULT NULL,
  `id_item` INT NULL DEFAULT NULL,
  `pre_debito` INT NULL DEFAULT NULL,
  `pos_debito` INT NULL DEFAULT NULL,
  `date_proc` DATETIME NULL DEFAULT NULL,
  `alerta_mail` CHAR(1) NULL DEFAULT NULL,
  `status` VARCHAR(10) NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- spl_history and spl_last_change: the shape 004 (TorneRoMetricaSpl.vb) creates when they are
-- missing. 002 reads spl_history before 004 may have run, so they are created here too.
CREATE TABLE IF NOT EXISTS `spl_history` (
  `id` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT,
  `id_equipamento` INT NOT NULL,
  `qtd_troca` INT NOT NULL,
  `tipo_material` VARCHAR(255) NOT NULL,
  `cor_material` VARCHAR(45) NOT NULL,
  `producao_total` INT NOT NULL,
  `media_material` INT NOT NULL,
  `media_cobertura` DECIMAL(5,2) NOT NULL,
  `media_dias` INT NOT NULL,
  `paginas_hora` INT NOT NULL,
  `proc` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (`id`),
  INDEX `ID_DEVICE` (`id_equipamento` ASC)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `spl_last_change` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `id_spl_change` INT NOT NULL,
  `visto` TINYINT NOT NULL DEFAULT 0,
  `proc` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (`id`),
  INDEX `LAST_CHANGE` (`id_spl_change` ASC)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Supply-level alerts (009) ---------------------------------------------------

CREATE TABLE IF NOT EXISTS `notificacao_suprimento` (
  `id_notificacao_suprimento` INT NOT NULL AUTO_INCREMENT,
  `id_cliente` INT NOT NULL,
  `porcentagem` INT NOT NULL DEFAULT 0,
  `status` CHAR(1) NOT NULL DEFAULT 'a',
  PRIMARY KEY (`id_notificacao_suprimento`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `notificacao_suprimento_email` (
  `id_notificacao_suprimento` INT NOT NULL,
  `id_site` INT NOT NULL,
  `email` VARCHAR(1000) NOT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Dashboard (007): dash_bi_tmp is rebuilt from contador_resumo on each pass -------

CREATE TABLE IF NOT EXISTS `dash_bi_tmp` (
  `ID_CLIENTE` INT NULL DEFAULT NULL,
  `ID_EQUIP` INT NULL DEFAULT NULL,
  `CLIENTE` VARCHAR(255) NULL DEFAULT NULL,
  `SITE` VARCHAR(255) NULL DEFAULT NULL,
  `FABRICANTE` VARCHAR(255) NULL DEFAULT NULL,
  `MODELO` VARCHAR(255) NULL DEFAULT NULL,
  `SERIAL` VARCHAR(100) NULL DEFAULT NULL,
  `NOME_EQUIP` VARCHAR(255) NULL DEFAULT NULL,
  `ENDERECO` VARCHAR(255) NULL DEFAULT NULL,
  `PATRIMONIO` VARCHAR(100) NULL DEFAULT NULL,
  `TIPO` VARCHAR(50) NULL DEFAULT NULL,
  `DESCR` VARCHAR(100) NULL DEFAULT NULL,
  `LEITURA_INICIAL` DATETIME NULL DEFAULT NULL,
  `CONTADOR_INICIAL` INT NULL DEFAULT NULL,
  `LEITURA_FINAL` DATETIME NULL DEFAULT NULL,
  `CONTADOR_FINAL` INT NULL DEFAULT NULL,
  `PRODUCAO` INT NULL DEFAULT NULL,
  `PERIODO` DATE NULL DEFAULT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `dash_bi` (
  `id_equipamento` INT NOT NULL,
  `id_cliente` INT NOT NULL,
  `periodo` DATE NOT NULL,
  `total` INT NOT NULL DEFAULT 0,
  `copia` INT NOT NULL DEFAULT 0,
  `impressao` INT NOT NULL DEFAULT 0,
  `color` INT NOT NULL DEFAULT 0,
  `mono` INT NOT NULL DEFAULT 0,
  `scan` INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Print-job billing (003): one row per billed job of an active client.
CREATE TABLE IF NOT EXISTS `bilhetagem` (
  `cliente_id_cliente` INT NOT NULL,
  `hostname` VARCHAR(255) NULL DEFAULT NULL,
  `endereco` VARCHAR(255) NULL DEFAULT NULL,
  `usuario` VARCHAR(255) NULL DEFAULT NULL,
  `job_id` INT NOT NULL,
  `numero_serie` VARCHAR(100) NULL DEFAULT NULL,
  `data_job` DATETIME NOT NULL,
  `paginas` INT NOT NULL DEFAULT 0
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Import of closing files (012) ----------------------------------------------

CREATE TABLE IF NOT EXISTS `fechamento_arq_import` (
  `id_fechamento_arq_import` INT NOT NULL AUTO_INCREMENT,
  `status` VARCHAR(50) NULL DEFAULT NULL,
  `data_processamento` DATETIME NULL DEFAULT NULL,
  `arquivo_download` VARCHAR(1000) NULL DEFAULT NULL,
  PRIMARY KEY (`id_fechamento_arq_import`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `fechamento_arq_import_log` (
  `doc_id` INT NOT NULL,
  `log` TEXT NULL DEFAULT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

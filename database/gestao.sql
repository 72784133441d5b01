-- Catalogue of default supplies per device model, read and fed by 011.
--   mysql -umps -pmps -h127.0.0.1 < database/gestao.sql
CREATE DATABASE IF NOT EXISTS `gestao` DEFAULT CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE `gestao`;

-- 011 inserts only the four key columns, so the rest take their defaults: a new row is
-- neither active nor shown (ativo = 0, exibir = 0) until someone fills in part number and
-- capacity and sets both flags to 1. modelo_equipamento is "<fabricante> <modelo>".
CREATE TABLE IF NOT EXISTS `material_padrao` (
  `fabricante` VARCHAR(100) NOT NULL,
  `modelo_equipamento` VARCHAR(200) NOT NULL,
  `material_tipo` VARCHAR(100) NOT NULL,
  `material_cor` VARCHAR(50) NOT NULL,
  `material_pn` VARCHAR(100) NULL DEFAULT NULL,
  `material_capacidade` INT NULL DEFAULT NULL,
  `ativo` TINYINT NOT NULL DEFAULT 0,
  `exibir` TINYINT NOT NULL DEFAULT 0,
  UNIQUE KEY `uk_material_padrao` (`fabricante`, `modelo_equipamento`, `material_tipo`, `material_cor`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

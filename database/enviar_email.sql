-- Mail queue shared by all resellers. 008, 009 and 010 insert rows into contato; the mail
-- sender that drains it is not part of this project.
--   mysql -umps -pmps -h127.0.0.1 < database/enviar_email.sql
CREATE DATABASE IF NOT EXISTS `enviar_email` DEFAULT CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE `enviar_email`;

-- email may hold several addresses. data_envio is written as 'yyyy-MM-dd'.
-- anexo is left out by 010, so it defaults to NULL.
CREATE TABLE IF NOT EXISTS `contato` (
  `nome` VARCHAR(255) NOT NULL,
  `email` VARCHAR(1000) NOT NULL,
  `assunto` VARCHAR(1000) NOT NULL,
  `texto` MEDIUMTEXT NOT NULL,
  `data_envio` DATE NOT NULL,
  `remetente` VARCHAR(255) NOT NULL,
  `anexo` VARCHAR(1000) NULL DEFAULT NULL
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

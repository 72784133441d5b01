-- Queue database of 014 (MpsDeviceProcessor): the producer fills these tables, 014 reads,
-- reprocesses (queue_status + 1) and deletes the rows, and writes its own log to mps_logs.
-- Load into a database the caller has created (its name goes in QueueReader:QueueDbName):
--   mysql -umps -pmps -h127.0.0.1 -e "CREATE DATABASE IF NOT EXISTS mps_queue"
--   mysql -umps -pmps -h127.0.0.1 mps_queue < database/mps_queue.sql
-- partner is the reseller (database) name, customer the client name (cliente.nome).

CREATE TABLE IF NOT EXISTS `mps_queue_agents` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `partner` VARCHAR(100) NOT NULL,
  `customer` VARCHAR(255) NOT NULL,
  `reading_at` DATETIME NULL DEFAULT NULL,
  `host` VARCHAR(255) NULL DEFAULT NULL,
  `os` VARCHAR(255) NULL DEFAULT NULL,
  `ip` VARCHAR(255) NULL DEFAULT NULL,
  `domain` VARCHAR(255) NULL DEFAULT NULL,
  `main_version` VARCHAR(100) NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `mps_queue_inventory` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `partner` VARCHAR(100) NOT NULL,
  `customer` VARCHAR(255) NOT NULL,
  `reading_at` DATETIME NULL DEFAULT NULL,
  `brand` VARCHAR(255) NULL DEFAULT NULL,
  `model` VARCHAR(255) NULL DEFAULT NULL,
  `device_serial` VARCHAR(100) NULL DEFAULT NULL,
  `firmware` VARCHAR(255) NULL DEFAULT NULL,
  `uptime` VARCHAR(100) NULL DEFAULT NULL,
  `device_status` VARCHAR(255) NULL DEFAULT NULL,
  `location` VARCHAR(255) NULL DEFAULT NULL,
  `contact` VARCHAR(255) NULL DEFAULT NULL,
  `address` VARCHAR(255) NULL DEFAULT NULL,
  `device_host` VARCHAR(255) NULL DEFAULT NULL,
  `color` VARCHAR(50) NULL DEFAULT NULL,
  `device_type` VARCHAR(50) NULL DEFAULT NULL,
  `mac_address` VARCHAR(50) NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- queue_status 0 = new; each failed pass adds 1. thread picks the worker that reads the row.
CREATE TABLE IF NOT EXISTS `mps_queue_counters` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `partner` VARCHAR(100) NOT NULL,
  `customer` VARCHAR(255) NOT NULL,
  `reading_at` DATETIME NULL DEFAULT NULL,
  `device_serial` VARCHAR(100) NULL DEFAULT NULL,
  `counter_type` VARCHAR(50) NULL DEFAULT NULL,
  `counter_name` VARCHAR(100) NULL DEFAULT NULL,
  `counter_value` INT NULL DEFAULT NULL,
  `updated_at` DATETIME NULL DEFAULT NULL,
  `queue_status` INT NOT NULL DEFAULT 0,
  `thread` INT NOT NULL DEFAULT 0,
  `created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `mps_queue_delay_counters` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `partner` VARCHAR(100) NOT NULL,
  `customer` VARCHAR(255) NOT NULL,
  `reading_at` DATETIME NULL DEFAULT NULL,
  `device_serial` VARCHAR(100) NULL DEFAULT NULL,
  `counter_type` VARCHAR(50) NULL DEFAULT NULL,
  `counter_name` VARCHAR(100) NULL DEFAULT NULL,
  `counter_value` INT NULL DEFAULT NULL,
  `updated_at` DATETIME NULL DEFAULT NULL,
  `queue_status` INT NOT NULL DEFAULT 0,
  `thread` INT NOT NULL DEFAULT 0,
  `created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `mps_queue_supply` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `partner` VARCHAR(100) NOT NULL,
  `customer` VARCHAR(255) NOT NULL,
  `reading_at` DATETIME NULL DEFAULT NULL,
  `brand` VARCHAR(255) NULL DEFAULT NULL,
  `model` VARCHAR(255) NULL DEFAULT NULL,
  `device_serial` VARCHAR(100) NULL DEFAULT NULL,
  `supply_type` VARCHAR(100) NULL DEFAULT NULL,
  `supply_color` VARCHAR(50) NULL DEFAULT NULL,
  `supply_page_counter` INT NULL DEFAULT NULL,
  `supply_serial` VARCHAR(100) NULL DEFAULT NULL,
  `supply_load` INT NULL DEFAULT NULL,
  `queue_status` INT NOT NULL DEFAULT 0,
  `thread` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- Same as mps_queue_supply without brand and model.
CREATE TABLE IF NOT EXISTS `mps_queue_supply_volume` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `partner` VARCHAR(100) NOT NULL,
  `customer` VARCHAR(255) NOT NULL,
  `reading_at` DATETIME NULL DEFAULT NULL,
  `device_serial` VARCHAR(100) NULL DEFAULT NULL,
  `supply_type` VARCHAR(100) NULL DEFAULT NULL,
  `supply_color` VARCHAR(50) NULL DEFAULT NULL,
  `supply_page_counter` INT NULL DEFAULT NULL,
  `supply_serial` VARCHAR(100) NULL DEFAULT NULL,
  `supply_load` INT NULL DEFAULT NULL,
  `queue_status` INT NOT NULL DEFAULT 0,
  `thread` INT NOT NULL DEFAULT 0,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- event_info carries the event list as text.
CREATE TABLE IF NOT EXISTS `mps_queue_events` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `partner` VARCHAR(100) NOT NULL,
  `customer` VARCHAR(255) NOT NULL,
  `reading_at` DATETIME NULL DEFAULT NULL,
  `device_serial` VARCHAR(100) NULL DEFAULT NULL,
  `event_info` MEDIUMTEXT NULL DEFAULT NULL,
  `queue_status` INT NOT NULL DEFAULT 0,
  `created_at` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  `updated_at` DATETIME NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

CREATE TABLE IF NOT EXISTS `mps_logs` (
  `id` INT NOT NULL AUTO_INCREMENT,
  `creation_date` DATETIME NOT NULL,
  `source` VARCHAR(100) NOT NULL,
  `type` VARCHAR(50) NOT NULL,
  `message` TEXT NULL DEFAULT NULL,
  PRIMARY KEY (`id`)
) ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_general_ci;

-- MariaDB schema of the tables that modEntities reads and writes, in its plainest working form.
-- Load it as root: mysql < db/schema.sql

CREATE DATABASE IF NOT EXISTS erp CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
USE erp;

-- ===== session: the station setup dialog and the session (sign-in stand-in)

CREATE TABLE IF NOT EXISTS sf_guard_user (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  first_name VARCHAR(255) NULL,
  last_name VARCHAR(255) NULL,
  email_address VARCHAR(255) NULL,
  username VARCHAR(128) NOT NULL UNIQUE,
  algorithm VARCHAR(128) NULL DEFAULT 'sha1',
  salt VARCHAR(128) NULL,
  password VARCHAR(128) NULL,
  is_active TINYINT(1) NULL DEFAULT 1,
  is_super_admin TINYINT(1) NULL DEFAULT 0,
  last_login DATETIME NULL,
  cliente_id INT NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL,
  clave VARCHAR(60) NULL
);

-- Sign-in stand-in (the activation service of the station setup dialog): erp_login may only call
-- these two procedures. sp_erp_activar_puesto checks the ERP user and the MD5 of the lower-cased
-- password against sf_guard_user, then makes (or renews) the station's own database account and
-- hands it back.
DELIMITER //
CREATE OR REPLACE DEFINER = 'root'@'localhost' PROCEDURE sp_erp_usuarios_activos()
  SQL SECURITY DEFINER
BEGIN
  SELECT username FROM sf_guard_user WHERE is_active = 1 ORDER BY username;
END //

CREATE OR REPLACE DEFINER = 'root'@'localhost' PROCEDURE sp_erp_activar_puesto(p_usuario VARCHAR(128), p_hash VARCHAR(128), p_equipo VARCHAR(255))
  SQL SECURITY DEFINER
BEGIN
  DECLARE v_cuenta VARCHAR(64);
  DECLARE v_clave VARCHAR(64);
  IF NOT EXISTS (SELECT 1 FROM sf_guard_user WHERE username = p_usuario AND password = p_hash AND is_active = 1) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Usuario o contraseña incorrectos.';
  END IF;
  SET v_cuenta = CONCAT('puesto_', LEFT(MD5(p_equipo), 12));
  SET v_clave = MD5(CONCAT(RAND(), NOW(6), p_equipo));
  SET @sql_puesto = CONCAT('CREATE OR REPLACE USER ', QUOTE(v_cuenta), '@''%'' IDENTIFIED BY ', QUOTE(v_clave));
  PREPARE s FROM @sql_puesto; EXECUTE s; DEALLOCATE PREPARE s;
  SET @sql_puesto = CONCAT('CREATE OR REPLACE USER ', QUOTE(v_cuenta), '@''localhost'' IDENTIFIED BY ', QUOTE(v_clave));
  PREPARE s FROM @sql_puesto; EXECUTE s; DEALLOCATE PREPARE s;
  SET @sql_puesto = CONCAT('GRANT ALL PRIVILEGES ON `', DATABASE(), '`.* TO ', QUOTE(v_cuenta), '@''%''');
  PREPARE s FROM @sql_puesto; EXECUTE s; DEALLOCATE PREPARE s;
  SET @sql_puesto = CONCAT('GRANT ALL PRIVILEGES ON `', DATABASE(), '`.* TO ', QUOTE(v_cuenta), '@''localhost''');
  PREPARE s FROM @sql_puesto; EXECUTE s; DEALLOCATE PREPARE s;
  SELECT v_cuenta, v_clave;
END //
DELIMITER ;

CREATE OR REPLACE USER 'erp_login'@'%' IDENTIFIED BY '<LOGIN_PASSWORD>';
CREATE OR REPLACE USER 'erp_login'@'localhost' IDENTIFIED BY '<LOGIN_PASSWORD>';
GRANT EXECUTE ON PROCEDURE erp.sp_erp_usuarios_activos TO 'erp_login'@'%', 'erp_login'@'localhost';
GRANT EXECUTE ON PROCEDURE erp.sp_erp_activar_puesto TO 'erp_login'@'%', 'erp_login'@'localhost';


-- ===== end session


-- ===== shared: the shared layer and the entities every part uses

-- The extra values of an entity (class adicional): "nombre=valor,nombre2=valor2" in its adicionales
-- column, several values of one name joined by '|'. Gives the value under the name, or NULL.
DELIMITER //
CREATE OR REPLACE FUNCTION sfGetAdicional(p_adicionales TEXT, p_nombre VARCHAR(255)) RETURNS TEXT DETERMINISTIC
BEGIN
  DECLARE v_resto TEXT DEFAULT p_adicionales;
  DECLARE v_seg TEXT;
  DECLARE i INT;
  WHILE v_resto IS NOT NULL AND v_resto <> '' DO
    SET v_seg = SUBSTRING_INDEX(v_resto, ',', 1);
    SET i = LOCATE('=', v_seg);
    IF i > 1 AND TRIM(LEFT(v_seg, i - 1)) = p_nombre THEN
      RETURN TRIM(SUBSTRING(v_seg, i + 1));
    END IF;
    SET v_resto = IF(LOCATE(',', v_resto) = 0, '', SUBSTRING(v_resto, LOCATE(',', v_resto) + 1));
  END WHILE;
  RETURN NULL;
END //
DELIMITER ;

CREATE TABLE IF NOT EXISTS log_acceso (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  tipo VARCHAR(50) NULL,
  nombre VARCHAR(255) NULL,
  origen VARCHAR(255) NULL,
  nombre_bd VARCHAR(100) NULL
);

CREATE TABLE IF NOT EXISTS ordencompra_linea_comprobante_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ordencompra_linea_id INT NULL,
  factura_linea_id INT NULL,
  remito_linea_id INT NULL,
  cantidad DECIMAL(18,4) NOT NULL DEFAULT 0
);

-- ===== end shared


-- ===== core: lookups, parameters, grid columns, bank file history, listings



-- ===== end core


-- ===== security: users, groups, permissions, access, authorisations, audit



-- ===== end security


-- ===== customers: customers, CRM, surveys, communications, cases, tasks, nodes



-- ===== end customers


-- ===== stock: products, stock, materials, inventory, depots, movements



-- ===== end stock


-- ===== sales: invoices, delivery notes, orders, fiscal lots, contracts, bookings



-- ===== end sales


-- ===== treasury: banks, cheques, cards, payments, gift cards, suppliers, expenses



-- ===== end treasury


-- ===== accounting: journal, ledgers, VAT book, accounts, loans, commissions



-- ===== end accounting


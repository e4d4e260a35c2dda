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



-- ===== end shared


-- ===== core: lookups, parameters, grid columns, bank file history, listings



-- ===== end core


-- ===== security: users, groups, permissions, access, authorisations, audit

-- sf_guard_user stands in the session section.

CREATE TABLE IF NOT EXISTS sf_guard_group (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255) NULL,
  description TEXT NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL
);

CREATE TABLE IF NOT EXISTS sf_guard_permission (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  name VARCHAR(255) NULL,
  description TEXT NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL
);

CREATE TABLE IF NOT EXISTS sf_guard_group_permission (
  group_id INT NOT NULL,
  permission_id INT NOT NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL,
  PRIMARY KEY (group_id, permission_id)
);

CREATE TABLE IF NOT EXISTS sf_guard_user_group (
  user_id INT NOT NULL,
  group_id INT NOT NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL,
  PRIMARY KEY (user_id, group_id)
);

CREATE TABLE IF NOT EXISTS sf_guard_user_permission (
  user_id INT NOT NULL,
  permission_id INT NOT NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL,
  PRIMARY KEY (user_id, permission_id)
);

CREATE TABLE IF NOT EXISTS sf_guard_remember_key (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  user_id INT NULL,
  remember_key VARCHAR(32) NULL,
  ip_address VARCHAR(50) NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL
);

CREATE TABLE IF NOT EXISTS sf_guard_forgot_password (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  user_id INT NOT NULL,
  unique_key VARCHAR(255) NULL,
  expires_at DATETIME NULL,
  created_at DATETIME NULL,
  updated_at DATETIME NULL
);

CREATE TABLE IF NOT EXISTS acceso (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  usuario VARCHAR(40) NULL,
  clave VARCHAR(40) NULL,
  senal INT NULL,
  ruido INT NULL,
  transferencia VARCHAR(100) NULL,
  observacion VARCHAR(200) NULL,
  nodo_id INT UNSIGNED NOT NULL DEFAULT 0,
  estado_enlace_id INT UNSIGNED NOT NULL DEFAULT 0,
  punto_id INT UNSIGNED NOT NULL DEFAULT 0,
  producto_id INT UNSIGNED NULL,
  contrato_servicio_id INT UNSIGNED NOT NULL DEFAULT 0,
  KEY (contrato_servicio_id),
  KEY (nodo_id)
);

CREATE TABLE IF NOT EXISTS autorizacion (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NOT NULL,
  descripcion VARCHAR(200) NULL,
  activo BIT(1) NOT NULL DEFAULT b'0'
);

CREATE TABLE IF NOT EXISTS autorizaciones (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  usuario_id INT UNSIGNED NOT NULL,
  autorizado_id INT UNSIGNED NOT NULL,
  KEY (usuario_id)
);

CREATE TABLE IF NOT EXISTS auditoria (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_hora DATETIME NULL,
  detalle VARCHAR(250) NULL,
  valoracion VARCHAR(10) NULL,
  entidad_id INT UNSIGNED NULL,
  usuario_id INT UNSIGNED NOT NULL DEFAULT 0,
  comunicacion_id INT UNSIGNED NULL,
  KEY (usuario_id),
  KEY (entidad_id),
  KEY (comunicacion_id)
);

CREATE TABLE IF NOT EXISTS rol_restriccion_linea (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  rol_restriccion_id MEDIUMINT UNSIGNED NOT NULL,
  rol_restriccion_seccion_id MEDIUMINT UNSIGNED NULL,
  proveedor_categoria_id INT UNSIGNED NULL,
  cliente_categoria_id INT UNSIGNED NULL,
  KEY (rol_restriccion_id)
);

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


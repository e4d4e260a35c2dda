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
  is_active TINYINT NULL DEFAULT 1,
  is_super_admin TINYINT NULL DEFAULT 0,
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

-- The entities that every part uses.

CREATE TABLE IF NOT EXISTS provincia (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  pais_id INT NULL
);

CREATE TABLE IF NOT EXISTS localidad (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  cp VARCHAR(255) NULL,
  provincia_id INT NULL
);

CREATE TABLE IF NOT EXISTS mail (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT NULL,
  direccion VARCHAR(255) NULL,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS telefono (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT NULL,
  cod_area VARCHAR(255) NULL,
  numero VARCHAR(255) NULL,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS marca (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  pertenece VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS rubro (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  cod_bar VARCHAR(255) NULL,
  rubro_padre_id INT NULL
);

CREATE TABLE IF NOT EXISTS moneda (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  simbolo VARCHAR(255) NULL,
  cotizacion DECIMAL(18,4) NULL,
  moneda_depende_id INT NULL,
  moneda_base_id INT NULL
);

CREATE TABLE IF NOT EXISTS cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  madre_id INT NULL,
  imputable VARCHAR(1) NULL,
  moneda_id INT NULL,
  cuenta_a_cobrar_id INT NULL
);

CREATE TABLE IF NOT EXISTS impuesto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  grupo VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL,
  valor DECIMAL(18,4) NULL,
  cuenta_id INT NULL
);

CREATE TABLE IF NOT EXISTS forma_pago (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  abreviatura VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL,
  moneda_id INT NULL,
  cuenta_id INT NULL,
  aplicable VARCHAR(255) NULL,
  planilla_caja VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS tarjeta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS servicio (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  cuenta_id INT NULL,
  tipo VARCHAR(255) NULL,
  aplicable VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS cliente_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  categoria VARCHAR(255) NULL,
  padre_id INT NULL
);

CREATE TABLE IF NOT EXISTS pto_vta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro INT NULL,
  sucursal_id INT NULL,
  tipo VARCHAR(255) NULL,
  activo TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS caja (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro INT NULL,
  nombre VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS caja_operacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  caja_id INT NULL,
  usuario_id INT NULL,
  cierre DATETIME NULL
);

CREATE TABLE IF NOT EXISTS contrato (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  numero VARCHAR(255) NULL,
  cliente_id INT NULL
);

CREATE TABLE IF NOT EXISTS deposito (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  descripcion VARCHAR(255) NULL,
  sucursal_id INT NULL,
  sector_id INT NULL
);

CREATE TABLE IF NOT EXISTS parametro (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  valor TEXT NULL,
  descripcion TEXT NULL,
  acceso VARCHAR(255) NULL,
  modulo VARCHAR(255) NULL,
  sucursal_id INT NULL
);

CREATE TABLE IF NOT EXISTS cheque (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_cheque VARCHAR(255) NULL,
  importe DECIMAL(18,4) NULL,
  fecha_emision DATETIME NULL,
  vencimiento DATETIME NULL,
  pertenece VARCHAR(255) NULL,
  banco_sucursal_cuenta_id INT NULL,
  tarjeta_liquidacion_id INT NULL
);

CREATE TABLE IF NOT EXISTS empresa (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS sucursal (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro INT NULL,
  nombre VARCHAR(255) NULL,
  descripcion VARCHAR(255) NULL,
  empresa_id INT NULL,
  entidad_id INT NULL,
  localidad_id INT NULL,
  sucursal_grupo_id INT NULL,
  direccion VARCHAR(255) NULL,
  telefono VARCHAR(255) NULL,
  latitud DECIMAL(10,6) NULL,
  longitud DECIMAL(10,6) NULL,
  activa TINYINT(1) NOT NULL DEFAULT 0,
  conciliado TINYINT(1) NOT NULL DEFAULT 0,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS proceso (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  usuario_id INT NULL,
  sucursal_id INT NULL,
  caja_operacion_id INT NULL,
  observacion TEXT NULL,
  proceso_id INT NULL,
  proceso_cat_id INT NULL,
  fecha_operacion DATE NULL
);

CREATE TABLE IF NOT EXISTS pago (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,4) NULL,
  forma_pago_id INT NULL,
  factura_id INT NULL,
  recibo_id INT NULL,
  proceso_id INT NULL,
  tarjeta_liquidacion_id INT NULL,
  cotizacion DECIMAL(18,4) NULL
);

CREATE TABLE IF NOT EXISTS usuario (
  entidad_id INT NOT NULL PRIMARY KEY,
  activo TINYINT(1) NOT NULL DEFAULT 0,
  usuario VARCHAR(255) NULL,
  json TEXT NULL
);

CREATE TABLE IF NOT EXISTS usuario_zona (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  usuario_id INT NULL,
  zona_id INT NULL
);

CREATE TABLE IF NOT EXISTS entidad (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  apellido VARCHAR(255) NULL,
  cuil VARCHAR(255) NULL,
  estado_civil VARCHAR(255) NULL,
  sexo VARCHAR(255) NULL,
  domicilio VARCHAR(255) NULL,
  fecha_nacimiento DATETIME NULL,
  tipo_documento VARCHAR(255) NULL,
  nro_documento INT UNSIGNED NULL,
  mail VARCHAR(255) NULL,
  observacion TEXT NULL,
  iva VARCHAR(255) NULL,
  condicion_iva_id INT NULL,
  foto MEDIUMBLOB NULL,
  localidad_id INT NULL,
  banco_sucursal_id INT NULL,
  baja TINYINT(1) NOT NULL DEFAULT 0,
  fecha_baja DATETIME NULL
);

-- ===== end shared


-- ===== core: lookups, parameters, grid columns, bank file history, listings

-- Lookups that ClsEnumerados lists (ClsEnumerados.Instancia), with the tables of their classes.
CREATE TABLE IF NOT EXISTS asiento (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL
);
CREATE TABLE IF NOT EXISTS caja_pto_vta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  caja_id INT NULL,
  pto_vta_id INT NULL
);
CREATE TABLE IF NOT EXISTS carrito_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  carrito_categoria_id INT NULL
);
CREATE TABLE IF NOT EXISTS carrito_estado_tipo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  efecto VARCHAR(30) NULL
);
CREATE TABLE IF NOT EXISTS certificado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL
);
CREATE TABLE IF NOT EXISTS comunicacion_cat (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  pertenece VARCHAR(20) NULL,
  baja TINYINT(1) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS comunicacion_estado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  cerrar TINYINT(1) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS condicion_iva (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  afip_id INT NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS deposito_entidad (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  deposito_id INT NULL,
  entidad_id INT NULL
);
CREATE TABLE IF NOT EXISTS estilo_control (
  id MEDIUMINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80) NULL
);
CREATE TABLE IF NOT EXISTS estilo_propiedad (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80) NULL,
  valor VARCHAR(150) NULL,
  estilo_control_id MEDIUMINT NULL
);
CREATE TABLE IF NOT EXISTS feriado (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(150) NULL,
  fecha DATE NULL,
  bancario TINYINT(1) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS feriado_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  feriado_id INT NULL,
  fecha DATE NULL
);
CREATE TABLE IF NOT EXISTS formulario (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  formulario_grupo_id INT NULL
);
CREATE TABLE IF NOT EXISTS formulario_argumento (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  argumento VARCHAR(100) NULL,
  formulario_id INT NULL
);
CREATE TABLE IF NOT EXISTS formulario_configuracion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  formulario VARCHAR(100) NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS formulario_grupo (
  id MEDIUMINT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80) NULL,
  descripcion VARCHAR(80) NULL,
  observacion VARCHAR(250) NULL,
  tooltip VARCHAR(60) NULL,
  orden MEDIUMINT UNSIGNED NULL,
  icono BLOB NULL,
  formulario_grupo_id MEDIUMINT UNSIGNED NULL
);
CREATE TABLE IF NOT EXISTS formulario_rol (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  formulario_id INT NULL,
  rol_id INT NULL
);
CREATE TABLE IF NOT EXISTS fuente (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(50) NULL,
  tipo ENUM('EVENTO DEPORTIVO','PUBLICIDAD DIARIOS','PUBLICIDAD CALLE','OTRO CLIENTE') NULL,
  fecha DATETIME NULL,
  entidad_id INT UNSIGNED NULL
);
CREATE TABLE IF NOT EXISTS habitacion_servicio (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  habitacion_id INT NULL,
  servicio_id INT NULL
);
CREATE TABLE IF NOT EXISTS motivacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_alta DATETIME NULL,
  entidad_id INT UNSIGNED NULL,
  fuente_id INT NULL
);
CREATE TABLE IF NOT EXISTS motivo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  pertenece ENUM('CLIENTE','PROVEEDOR','INTERNA') NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS ocupacion (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ocupacion VARCHAR(60) NULL,
  fecha_celebracion DATE NULL
);
CREATE TABLE IF NOT EXISTS pais (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL
);
CREATE TABLE IF NOT EXISTS planes_financiacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL
);
CREATE TABLE IF NOT EXISTS posnet (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  sucursal_id INT NULL,
  localidad_id INT NULL
);
CREATE TABLE IF NOT EXISTS profesion (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  profesion VARCHAR(50) NULL,
  fecha_celebracion DATE NULL
);
CREATE TABLE IF NOT EXISTS relacion (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  relacion VARCHAR(100) NULL,
  entidad_id_Origen INT UNSIGNED NULL,
  entidad_id_Destino INT UNSIGNED NULL
);
CREATE TABLE IF NOT EXISTS rol_restriccion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  rol_id INT NULL,
  nombre VARCHAR(100) NULL
);
CREATE TABLE IF NOT EXISTS rol_restriccion_seccion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  seccion VARCHAR(100) NULL
);
CREATE TABLE IF NOT EXISTS rubro_carrito_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  rubro_id INT NULL,
  carrito_categoria_id INT NULL
);
CREATE TABLE IF NOT EXISTS rubro_codigo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  rubro_id INT NULL,
  codigo VARCHAR(30) NULL
);
CREATE TABLE IF NOT EXISTS salutacion_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS salutacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  asunto VARCHAR(255) NULL,
  mensaje TEXT NULL,
  salutacion_categoria_id INT NULL,
  fecha_alta DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  usuario_id INT NULL,
  plantilla TINYINT(1) NOT NULL DEFAULT 0,
  activa TINYINT(1) NOT NULL DEFAULT 1,
  baja TINYINT(1) NOT NULL DEFAULT 0,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS sector (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  sucursal_id INT NULL,
  tipo ENUM('VENTA','DEPOSITO') NULL
);
CREATE TABLE IF NOT EXISTS sucursal_grupo (
  id SMALLINT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  sucursal_id MEDIUMINT UNSIGNED NULL,
  nombre VARCHAR(80) NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_plastico (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  tarjeta_id INT NULL,
  baja TINYINT(1) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS usuario_autorizado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  autorizado_id INT NULL,
  usuario_id INT NULL
);
CREATE TABLE IF NOT EXISTS usuario_pto_vta (
  pto_vta_id SMALLINT UNSIGNED NOT NULL,
  usuario_id INT UNSIGNED NOT NULL,
  baja TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (pto_vta_id, usuario_id)
);
CREATE TABLE IF NOT EXISTS usuario_rol (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  usuario_id INT NULL,
  rol_id INT NULL
);
CREATE TABLE IF NOT EXISTS usuario_sucursal (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  usuario_id INT NULL,
  sucursal_id INT NULL
);
CREATE TABLE IF NOT EXISTS log_categoria_relacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  tipo VARCHAR(50) NULL,
  pertenece VARCHAR(50) NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS yg_productos_en_stock (
  producto_id INT NOT NULL,
  deposito_id INT NOT NULL,
  cantidad INT NOT NULL DEFAULT 0,
  PRIMARY KEY (producto_id, deposito_id)
);

-- Listings: a stored query (sentencia) with its parameters and their conditions.
CREATE TABLE IF NOT EXISTS listado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  nombre_alias VARCHAR(100) NULL,
  descripcion VARCHAR(255) NULL,
  sentencia TEXT NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS listado_columna (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  listado_id INT NULL,
  nombre VARCHAR(100) NULL
);
CREATE TABLE IF NOT EXISTS listado_parametro (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  listado_id INT NULL,
  nombre VARCHAR(100) NULL,
  nombre_alias VARCHAR(100) NULL,
  tipo VARCHAR(30) NULL,
  defecto VARCHAR(30) NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS listado_condicion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  listado_parametro_id INT NULL,
  identificador VARCHAR(100) NULL,
  condicion TEXT NULL
);

-- Settings of a user per form ("clave=valor,..."), such as the grid columns of ClsColumnasUsuario.
CREATE TABLE IF NOT EXISTS usuario_configuracion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre_form VARCHAR(150) NULL,
  adicionales TEXT NULL,
  usuario_id INT NOT NULL DEFAULT 0
);

-- Bank file history (ClsArchivoProcesado, ucHistorialArchivos): the agreement of each bank and
-- format, and one row per processed file with its content and hash.
CREATE TABLE IF NOT EXISTS convenio_banco_config (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  banco_key VARCHAR(20) NULL,
  formato VARCHAR(20) NULL,
  cuentas_cta_cte VARCHAR(255) NULL,
  baja DATETIME NULL
);
CREATE TABLE IF NOT EXISTS convenio_archivo_procesado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  empresa_id INT NULL,
  convenio_id INT NULL,
  banco_key VARCHAR(20) NULL,
  nombre_archivo VARCHAR(255) NULL,
  ruta_relativa VARCHAR(255) NULL,
  fecha_proceso DATETIME NULL,
  usuario_id INT NULL,
  proceso_id INT NULL,
  cant_aceptadas INT NOT NULL DEFAULT 0,
  cant_rechazadas INT NOT NULL DEFAULT 0,
  recibos_generados INT NOT NULL DEFAULT 0,
  total_cobrado DECIMAL(18,2) NOT NULL DEFAULT 0,
  hash CHAR(64) NULL,
  contenido LONGBLOB NULL,
  baja DATETIME NULL,
  KEY (hash)
);

-- The call records of the telephone exchange (ClsAsterisk, asterisk_cdr): a second database, named
-- by the setting CdrDb on the server of the setting AsteriskIp, reached with the account cdr_erp.
CREATE DATABASE IF NOT EXISTS asteriskcdrdb CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS asteriskcdrdb.cdr (
  calldate DATETIME NOT NULL DEFAULT '1900-01-01 00:00:00',
  src VARCHAR(80) NOT NULL DEFAULT '',
  dst VARCHAR(80) NOT NULL DEFAULT '',
  dcontext VARCHAR(80) NOT NULL DEFAULT '',
  channel VARCHAR(80) NOT NULL DEFAULT '',
  dstchannel VARCHAR(80) NOT NULL DEFAULT '',
  lastapp VARCHAR(80) NOT NULL DEFAULT '',
  lastdata VARCHAR(80) NOT NULL DEFAULT '',
  duration INT NOT NULL DEFAULT 0,
  billsec INT NOT NULL DEFAULT 0,
  disposition VARCHAR(45) NOT NULL DEFAULT '',
  amaflags INT NOT NULL DEFAULT 0,
  accountcode VARCHAR(20) NOT NULL DEFAULT '',
  uniqueid VARCHAR(32) NOT NULL DEFAULT '',
  userfield VARCHAR(255) NOT NULL DEFAULT '',
  recordingfile VARCHAR(255) NOT NULL DEFAULT '',
  cnum VARCHAR(80) NOT NULL DEFAULT '',
  cnam VARCHAR(80) NOT NULL DEFAULT '',
  outbound_cnum VARCHAR(80) NOT NULL DEFAULT '',
  outbound_cnam VARCHAR(80) NOT NULL DEFAULT '',
  dst_cnam VARCHAR(80) NOT NULL DEFAULT '',
  did VARCHAR(50) NOT NULL DEFAULT '',
  KEY (calldate),
  KEY (src)
);
CREATE OR REPLACE USER 'cdr_erp'@'%' IDENTIFIED BY 'cdr-erp';
CREATE OR REPLACE USER 'cdr_erp'@'localhost' IDENTIFIED BY 'cdr-erp';
GRANT SELECT, INSERT, UPDATE, DELETE ON asteriskcdrdb.* TO 'cdr_erp'@'%', 'cdr_erp'@'localhost';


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

-- cliente extends entidad (shared section): its key entidad_id is the entidad's id. A NULL
-- baja_cliente is an active customer.
CREATE TABLE IF NOT EXISTS cliente (
  entidad_id INT NOT NULL PRIMARY KEY,
  legajo VARCHAR(20) NULL,
  fecha_alta DATETIME NULL,
  cupo DECIMAL(15,2) NULL,
  domicilio_laboral VARCHAR(255) NULL,
  fecha_actualizacion DATETIME NULL,
  fecha_casamiento DATE NULL,
  fecha_bloqueo DATE NULL,
  valora VARCHAR(255) NULL,
  exdomicilio VARCHAR(255) NULL,
  personalidad VARCHAR(255) NULL,
  baja_cliente DATETIME NULL,
  adicionales TEXT NULL,
  sucursal_id INT NULL,
  profesion_id INT NULL,
  ocupacion_id INT NULL,
  estado_id INT NULL,
  usuario_id INT NULL,
  lista_precio_id INT NULL,
  KEY (legajo)
);

CREATE TABLE IF NOT EXISTS estado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  estado VARCHAR(60) NULL,
  negativo SMALLINT NULL
);

CREATE TABLE IF NOT EXISTS cliente_cliente_cat (
  entidad_id INT NOT NULL,
  cliente_categoria_id INT NOT NULL,
  PRIMARY KEY (entidad_id, cliente_categoria_id)
);

CREATE TABLE IF NOT EXISTS cliente_categoria_forma_pago (
  cliente_categoria_id INT NOT NULL,
  forma_pago_id INT NOT NULL,
  PRIMARY KEY (cliente_categoria_id, forma_pago_id)
);

-- A key that Insert reads back from LastInsertedId is AUTO_INCREMENT, even where the code sets it:
-- the server then hands back the value that was written.
CREATE TABLE IF NOT EXISTS cliente_asociado (
  asociado_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  jurisdiccion VARCHAR(60) NULL
);

CREATE TABLE IF NOT EXISTS cliente_usuario_sucursal (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cliente_id INT NULL,
  sucursal_id INT NULL,
  empresa_id INT NULL,
  usuario_id INT NULL,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS hobbie (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL,
  fecha_celebracion DATE NULL
);

CREATE TABLE IF NOT EXISTS cliente_hobbie (
  entidad_id INT NOT NULL,
  hobbie_id INT NOT NULL,
  PRIMARY KEY (entidad_id, hobbie_id)
);

CREATE TABLE IF NOT EXISTS cliente_intolerancias (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT NULL,
  cliente_intolerancia_rubro_id INT NULL,
  cliente_intolerancia_producto_id INT NULL
);

CREATE TABLE IF NOT EXISTS cliente_nutricional (
  cliente_nutricional_id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  estatura DECIMAL(15,2) NULL,
  peso DECIMAL(15,2) NULL,
  diagnostico_nutricional VARCHAR(150) NULL,
  diagnostico_medico VARCHAR(250) NULL,
  medico_tratante VARCHAR(200) NULL,
  tipo_dieta VARCHAR(250) NULL,
  intolerancias_alimentarias VARCHAR(250) NULL,
  alimentos_restringidos VARCHAR(250) NULL,
  experiencia_dietas VARCHAR(200) NULL,
  ingesta_alimentos_actual VARCHAR(50) NULL,
  observaciones VARCHAR(250) NULL
);

CREATE TABLE IF NOT EXISTS vehiculo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  chapa VARCHAR(20) NULL,
  marca VARCHAR(60) NULL,
  modelo VARCHAR(60) NULL,
  pertenece VARCHAR(20) NULL
);

CREATE TABLE IF NOT EXISTS vehiculo_estado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS cliente_vehiculo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  vehiculo_id INT NULL,
  cliente_id INT NULL,
  alta DATETIME NULL,
  baja DATETIME NULL
);

CREATE TABLE IF NOT EXISTS equipo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  codigo VARCHAR(30) NULL,
  marca VARCHAR(60) NULL,
  modelo VARCHAR(60) NULL,
  activo TINYINT(1) NULL
);

CREATE TABLE IF NOT EXISTS cliente_equipo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  equipo_id INT NULL,
  cliente_id INT NULL,
  alta DATETIME NULL,
  baja DATETIME NULL
);

CREATE TABLE IF NOT EXISTS equipo_estado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  json TEXT NULL,
  equipo_id INT NULL
);

CREATE TABLE IF NOT EXISTS equipo_estado_operacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  equipo_estado_id INT NULL,
  presupuesto_id INT NULL
);

CREATE TABLE IF NOT EXISTS concesionario (
  entidad_id INT NOT NULL PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS concesionario_cliente (
  concesionario_id INT NOT NULL AUTO_INCREMENT,
  cliente_id INT NOT NULL,
  PRIMARY KEY (concesionario_id, cliente_id)
);

CREATE TABLE IF NOT EXISTS comunicacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_hora DATETIME NULL,
  estado VARCHAR(60) NULL,
  calificacion DECIMAL(15,2) NULL,
  entidad_id INT NULL,
  comunicacion_cat_id INT NULL,
  comunicacion_estado_id INT NULL,
  fecha_vencimiento DATETIME NULL
);

CREATE TABLE IF NOT EXISTS comunicacion_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  observaciones TEXT NULL,
  valoracion VARCHAR(20) NULL,
  comunicacion_id INT NULL,
  entidad_id INT NULL,
  usuario_id INT NULL,
  motivo_id INT NULL,
  sucursal_id INT NULL
);

CREATE TABLE IF NOT EXISTS notificacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  mensaje VARCHAR(500) NULL,
  fecha_inicio DATE NULL,
  fecha_fin DATE NULL
);

CREATE TABLE IF NOT EXISTS notificacion_receptor (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  notificacion_id INT NULL,
  rol_id INT NULL,
  usuario_id INT NULL
);

CREATE TABLE IF NOT EXISTS rol (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL,
  web TINYINT(1) NULL
);

CREATE TABLE IF NOT EXISTS encuesta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(120) NULL,
  descripcion VARCHAR(500) NULL,
  inicio DATE NULL,
  fin DATE NULL
);

CREATE TABLE IF NOT EXISTS encuesta_linea (
  encuesta_id INT NOT NULL,
  nro_pregunta SMALLINT NOT NULL,
  pregunta VARCHAR(250) NULL,
  tipo VARCHAR(50) NULL,
  observacion TINYINT(1) NULL,
  PRIMARY KEY (encuesta_id, nro_pregunta)
);

CREATE TABLE IF NOT EXISTS pregunta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  pregunta VARCHAR(250) NULL,
  tipo VARCHAR(50) NULL,
  observacion TINYINT(1) NULL,
  baja TINYINT(1) NULL
);

CREATE TABLE IF NOT EXISTS encuesta_pregunta (
  encuesta_id INT NOT NULL,
  pregunta_id INT NOT NULL,
  PRIMARY KEY (encuesta_id, pregunta_id)
);

CREATE TABLE IF NOT EXISTS encuesta_respuesta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  valor VARCHAR(150) NULL,
  observacion VARCHAR(250) NULL,
  entidad_id INT NULL,
  pregunta_id INT NULL,
  encuesta_id INT NULL
);

CREATE TABLE IF NOT EXISTS marketing (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(80) NULL,
  fecha DATE NULL
);

-- Marketing points of a customer (class puntoMarketing).
CREATE TABLE IF NOT EXISTS punto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  descripcion VARCHAR(60) NULL,
  lst_Punto INT NULL,
  entidad_id INT NULL
);

CREATE TABLE IF NOT EXISTS promocion_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  fecha_baja DATETIME NULL,
  id_web INT NULL,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS promocion_cliente (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_inicio DATE NULL,
  fecha_fin DATE NULL,
  descuento DECIMAL(15,2) NULL,
  cliente_id INT NULL,
  promocion_id INT NULL
);

CREATE TABLE IF NOT EXISTS caso_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  caso_categoria_padre_id INT NULL
);

CREATE TABLE IF NOT EXISTS recomendacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(200) NULL,
  caso_categoria_id INT NULL
);

CREATE TABLE IF NOT EXISTS via (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80) NULL,
  tipo VARCHAR(50) NULL
);

CREATE TABLE IF NOT EXISTS caso (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  nro INT NULL,
  fechahora DATETIME NULL,
  fecha_resolucion DATETIME NULL,
  prioridad VARCHAR(50) NULL,
  caso_categoria_id INT NULL,
  via_ingreso_id INT NULL,
  entidad_id INT NULL
);

CREATE TABLE IF NOT EXISTS caso_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  estado VARCHAR(50) NULL,
  observacion TEXT NULL,
  via_id INT NULL,
  caso_id INT NULL,
  usuario_id INT NULL
);

CREATE TABLE IF NOT EXISTS tarea_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  proceso VARCHAR(60) NULL,
  tarea_categoria_padre_id INT NULL
);

CREATE TABLE IF NOT EXISTS tarea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  prioridad INT NULL,
  fecha_hora DATETIME NULL,
  fecha_hora_tarea DATETIME NULL,
  fecha_hora_fin DATETIME NULL,
  telefono_contacto VARCHAR(60) NULL,
  observaciones TEXT NULL,
  estado VARCHAR(30) NULL,
  comunicacion_linea_id INT NULL,
  entidad_id INT NULL,
  usuario_id_registro INT NULL,
  usuario_id_responsable INT NULL,
  tarea_categoria_id INT NULL
);

CREATE TABLE IF NOT EXISTS tarea_finalizacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(60) NULL,
  tarea_categoria_id INT NULL
);

CREATE TABLE IF NOT EXISTS tarea_tarea_finalizacion (
  tarea_id INT NOT NULL AUTO_INCREMENT,
  tarea_finalizacion_id INT NOT NULL,
  PRIMARY KEY (tarea_id, tarea_finalizacion_id)
);

CREATE TABLE IF NOT EXISTS prefactura (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_prefijo INT NULL,
  nro INT NULL,
  fechahora DATETIME NULL,
  usuario_id INT NULL,
  fechahora_modificacion DATETIME NULL,
  usuario_modificacion_id INT NULL,
  cliente_id INT NULL,
  sucursal_id INT NULL,
  factura_id INT NULL,
  comunicacion_linea_id INT NULL,
  observaciones VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS tramite (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  tipo_tramite VARCHAR(60) NULL,
  numero VARCHAR(30) NULL,
  fechahora DATETIME NULL,
  observaciones TEXT NULL,
  anulado DATETIME NULL,
  cliente_id INT NULL,
  cliente_beneficiario_id INT NULL,
  usuario_id INT NULL,
  sucursal_id INT NULL,
  estado VARCHAR(20) NULL
);

CREATE TABLE IF NOT EXISTS tramite_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  observacion VARCHAR(255) NULL,
  fechahora DATETIME NULL,
  tramite_id INT NULL,
  presupuesto_id INT NULL,
  usuario_id INT NULL
);

CREATE TABLE IF NOT EXISTS zona (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL,
  descripcion VARCHAR(200) NULL,
  latitud DECIMAL(10,6) NULL,
  longitud DECIMAL(10,6) NULL,
  baja DATETIME NULL
);

CREATE TABLE IF NOT EXISTS agenda_ruta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  codigo VARCHAR(20) NULL,
  dias VARCHAR(60) NULL,
  hora SMALLINT NULL,
  inicio DATE NULL,
  fin DATE NULL,
  vehiculo_id INT NULL
);

CREATE TABLE IF NOT EXISTS agenda_ruta_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  agenda_ruta_id INT NULL,
  zona_id INT NULL,
  horario TIME NULL
);

CREATE TABLE IF NOT EXISTS estado_enlace (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(120) NULL,
  estado VARCHAR(1) NULL
);

CREATE TABLE IF NOT EXISTS nodo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(150) NULL,
  estado_enlace_id INT NULL,
  punto_id INT NULL
);

CREATE TABLE IF NOT EXISTS ecom_alta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  factura_id INT NULL,
  proceso_id INT NULL,
  entidad_id INT NULL,
  dni INT NULL,
  tipo_doc TINYINT NULL,
  jurisdiccion VARCHAR(10) NULL,
  nya VARCHAR(100) NULL,
  concepto VARCHAR(3) NULL,
  proveedor VARCHAR(5) NULL,
  comprobante VARCHAR(8) NULL,
  descripcion VARCHAR(100) NULL,
  entero INT NULL,
  deci VARCHAR(2) NULL,
  nro_cuotas SMALLINT NULL,
  vencimiento DATE NULL,
  estado VARCHAR(15) NULL,
  respuesta VARCHAR(1000) NULL,
  intentos SMALLINT NULL,
  fechahora DATETIME NULL,
  usuario_id INT NULL
);

CREATE TABLE IF NOT EXISTS carrito (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS carrito_estado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  estado_datos TEXT NULL,
  carrito_id INT NULL,
  carrito_estado_tipo_id INT NULL,
  ml_pago_id VARCHAR(60) NULL
);

CREATE TABLE IF NOT EXISTS cita (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS recurso (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL
);

CREATE TABLE IF NOT EXISTS cita_recurso (
  cita_id INT NOT NULL AUTO_INCREMENT,
  recurso_id INT NOT NULL,
  PRIMARY KEY (cita_id, recurso_id)
);

CREATE TABLE IF NOT EXISTS menu (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL
);

CREATE TABLE IF NOT EXISTS plato (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  orden INT NULL,
  rubro_id INT NULL
);

CREATE TABLE IF NOT EXISTS menu_plato (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  sustituto TINYINT(1) NULL,
  menu_id INT NULL,
  plato_id INT NULL
);

CREATE TABLE IF NOT EXISTS personal_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL,
  basico DECIMAL(15,2) NULL
);

CREATE TABLE IF NOT EXISTS personal (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  personal_categoria_id INT NULL
);

CREATE TABLE IF NOT EXISTS proyecto (
  id SMALLINT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL,
  ensamblado VARCHAR(20) NULL
);

CREATE TABLE IF NOT EXISTS salutacion_linea (
  salutacion_id INT NOT NULL,
  numero INT NOT NULL,
  fecha_salutacion DATETIME NULL,
  fechahora_envio DATETIME NULL,
  adicionales TEXT NULL,
  cliente_id INT NULL,
  entidad_id INT NULL,
  equipo_estado_id INT NULL,
  vehiculo_estado_id INT NULL,
  comunicacion_linea_id INT NULL,
  orden_id INT NULL,
  factura_id INT NULL,
  PRIMARY KEY (salutacion_id, numero)
);

-- ===== end customers


-- ===== stock: products, stock, materials, inventory, depots, movements

-- Products and their price components, properties, groups, models, recipes, lots and photos
CREATE TABLE IF NOT EXISTS producto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  marca VARCHAR(100) NULL,
  cod_bar VARCHAR(100) NULL,
  cod_bar_proveedor VARCHAR(100) NULL,
  detalles TEXT NULL,
  detalles_html TEXT NULL,
  garantia INT NULL,
  magnitud VARCHAR(50) NULL,
  externo TINYINT(1) NOT NULL DEFAULT 0,
  adicionales TEXT NULL,
  seo_titulo VARCHAR(255) NULL,
  seo_descripcion VARCHAR(255) NULL,
  tags VARCHAR(255) NULL,
  rubro_id INT NULL,
  marca_id INT NULL,
  padre_producto_id INT NULL,
  id_web INT NULL,
  stockminimo INT NULL,
  es_producto_stk TINYINT(1) NOT NULL DEFAULT 0,
  control_lote TINYINT(1) NOT NULL DEFAULT 0,
  dias_aviso_lote INT NULL,
  baja DATETIME NULL,
  updated_at DATETIME NULL
);

CREATE TABLE IF NOT EXISTS tipo_producto_calculo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  formacalculo VARCHAR(20) NULL,
  tipo VARCHAR(50) NULL,
  orden INT NULL,
  adicionales TEXT NULL,
  clientes_categoria_id INT NULL
);

CREATE TABLE IF NOT EXISTS producto_calculo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  producto_id INT NOT NULL,
  tipo_producto_calculo_id INT NOT NULL,
  proveedor_id INT NULL,
  empresa_id INT NULL,
  moneda_id INT NULL,
  lista_precio_id INT NULL,
  importe DECIMAL(18,4) NULL,
  texto VARCHAR(255) NULL,
  cotizado_a_fecha DATETIME NULL,
  fechahora DATETIME NULL,
  KEY (producto_id)
);

CREATE TABLE IF NOT EXISTS producto_calculo_historico LIKE producto_calculo;

CREATE TABLE IF NOT EXISTS producto_calculo_programacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  producto_id INT NOT NULL,
  tipo_producto_calculo_id INT NOT NULL,
  proveedor_id INT NULL,
  empresa_id INT NULL,
  moneda_id INT NULL,
  lista_precio_id INT NULL,
  importe DECIMAL(18,4) NULL,
  texto VARCHAR(255) NULL,
  KEY (producto_id)
);

CREATE TABLE IF NOT EXISTS propiedad (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  tipo VARCHAR(50) NULL,
  orden INT NULL,
  obligatorio TINYINT(1) NOT NULL DEFAULT 0,
  pertenece VARCHAR(50) NULL,
  rubro_id INT NULL,
  visibilidad VARCHAR(100) NULL,
  codifica TINYINT(1) NOT NULL DEFAULT 0,
  fecha_baja DATETIME NULL,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS propiedad_valor (
  propiedad_id INT NOT NULL,
  id INT NOT NULL,
  nombre VARCHAR(100) NULL,
  codigo VARCHAR(50) NULL,
  orden INT NULL,
  PRIMARY KEY (propiedad_id, id)
);

CREATE TABLE IF NOT EXISTS propiedad_producto (
  producto_id INT NOT NULL,
  propiedad_id INT NOT NULL,
  propiedad_valor_id INT NULL,
  valor VARCHAR(255) NULL,
  PRIMARY KEY (producto_id, propiedad_id)
);

CREATE TABLE IF NOT EXISTS producto_grupo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  detalle VARCHAR(255) NULL,
  tipo VARCHAR(50) NULL,
  producto_id INT NULL,
  fecha_baja DATETIME NULL
);

CREATE TABLE IF NOT EXISTS producto_grupo_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  producto_grupo_id INT NOT NULL,
  producto_id INT NOT NULL
);

CREATE TABLE IF NOT EXISTS modelo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  descripcion VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS producto_modelo (
  producto_id INT NOT NULL,
  modelo_id INT NOT NULL,
  PRIMARY KEY (producto_id, modelo_id)
);

CREATE TABLE IF NOT EXISTS producto_sucursal (
  producto_id INT NOT NULL,
  sucursal_id INT NOT NULL,
  stockminimo DECIMAL(18,4) NULL,
  stockmaximo DECIMAL(18,4) NULL,
  stock_reserva DECIMAL(18,4) NULL,
  cantidad_limite DECIMAL(18,4) NULL,
  PRIMARY KEY (producto_id, sucursal_id)
);

CREATE TABLE IF NOT EXISTS producto_stock_objetivo_deposito (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  producto_id INT NOT NULL,
  deposito_id INT NOT NULL,
  stock_objetivo DECIMAL(18,4) NULL,
  activo TINYINT(1) NOT NULL DEFAULT 1,
  fecha_alta DATETIME NULL,
  fecha_modificacion DATETIME NULL,
  usuario_id_modificacion INT NULL
);

CREATE TABLE IF NOT EXISTS producto_lote (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  producto_id INT NOT NULL,
  deposito_id INT NULL,
  cantidad DECIMAL(18,4) NULL,
  vencimiento DATETIME NULL
);

CREATE TABLE IF NOT EXISTS foto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  producto_id INT NULL,
  tramite_id INT NULL,
  fechahora DATETIME NULL
);

CREATE TABLE IF NOT EXISTS receta (
  producto_id INT NOT NULL PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS receta_producto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  receta_id INT NOT NULL,
  producto_id INT NOT NULL,
  cantidad DECIMAL(18,4) NULL,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS combo (
  producto_id INT NOT NULL PRIMARY KEY,
  tipo_descuento VARCHAR(20) NULL,
  valor_descuento DECIMAL(18,4) NULL,
  baja DATETIME NULL
);

CREATE TABLE IF NOT EXISTS combo_producto (
  combo_id INT NOT NULL,
  producto_id INT NOT NULL,
  cantidad DECIMAL(18,4) NULL,
  ponderacion DECIMAL(18,4) NULL,
  adicionales TEXT NULL,
  PRIMARY KEY (combo_id, producto_id)
);

CREATE TABLE IF NOT EXISTS lista_precio_marca (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  lista_precio_id INT NULL,
  marca_id INT NULL,
  rubro_id INT NULL,
  porcentaje DECIMAL(18,4) NULL
);

CREATE TABLE IF NOT EXISTS calendario (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY
);

CREATE TABLE IF NOT EXISTS calendario_producto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  menu_plato_id INT NULL,
  calendario_id INT NULL,
  producto_id INT NULL
);

-- Stock items, their movements between depots and their states
CREATE TABLE IF NOT EXISTS producto_stk (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  costo DECIMAL(18,4) NULL,
  precio DECIMAL(18,4) NULL,
  utilidad DECIMAL(18,4) NULL,
  vendido TINYINT(1) NOT NULL DEFAULT 0,
  propio TINYINT(1) NOT NULL DEFAULT 1,
  conciliado TINYINT(1) NOT NULL DEFAULT 0,
  suntuario TINYINT(1) NOT NULL DEFAULT 0,
  iva DECIMAL(18,4) NULL,
  producto_id INT NOT NULL,
  proveedor_id INT NULL,
  factura_linea_id INT NULL,
  KEY (producto_id)
);

CREATE TABLE IF NOT EXISTS movimiento_estado (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(50) NULL,
  efecto VARCHAR(20) NULL
);

CREATE TABLE IF NOT EXISTS movimiento (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  estado VARCHAR(50) NULL,
  producto_stk_id INT NOT NULL,
  deposito_id INT NULL,
  usuario_id INT NULL,
  factura_id INT NULL,
  orden_linea_id INT NULL,
  prefactura_id INT NULL,
  movimiento_estado_id INT NULL,
  remito_id INT NULL,
  propio TINYINT(1) NOT NULL DEFAULT 1,
  KEY (producto_stk_id, fechahora)
);

-- The last movement of each stock item, read instead of a subquery when the parameter
-- USA STRAIGHT JOIN PRODSTK is on.
CREATE TABLE IF NOT EXISTS producto_stk_ultimo_mov (
  producto_stk_id INT NOT NULL PRIMARY KEY,
  movimiento_id INT NOT NULL
);

CREATE TABLE IF NOT EXISTS movimiento_comprobante (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  pago_tarjeta_id INT NULL,
  pago_vale_id INT NULL,
  pago_cuenta_id INT NULL,
  usuario_id INT NULL,
  movimiento_estado_id INT NULL,
  sucursal_id INT NULL,
  proceso_id INT NULL,
  caja_operacion_id INT NULL
);

CREATE TABLE IF NOT EXISTS producto_stk_conversion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  producto_stk_alta_id INT NULL,
  producto_stk_baja_id INT NULL
);

CREATE TABLE IF NOT EXISTS producto_stk_datos (
  producto_stk_id INT NOT NULL PRIMARY KEY,
  mac VARCHAR(100) NULL,
  version VARCHAR(100) NULL,
  numeroserie VARCHAR(100) NULL
);

CREATE TABLE IF NOT EXISTS propiedad_producto_stk (
  producto_stk_id INT NOT NULL,
  propiedad_id INT NOT NULL,
  fecha_hora DATETIME NOT NULL,
  valor VARCHAR(255) NULL,
  observaciones VARCHAR(255) NULL,
  PRIMARY KEY (producto_stk_id, propiedad_id, fecha_hora)
);

CREATE TABLE IF NOT EXISTS variacion_precio (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  tipo VARCHAR(20) NULL,
  valor DECIMAL(18,4) NULL,
  costo_ant DECIMAL(18,4) NULL,
  precio_ant DECIMAL(18,4) NULL,
  prodcuto_stk_id INT NULL
);

CREATE TABLE IF NOT EXISTS garantia (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_garantia INT NULL,
  fechahora DATETIME NULL,
  fechafin DATETIME NULL,
  observaciones VARCHAR(250) NULL,
  linea_factura_id INT NULL
);

CREATE TABLE IF NOT EXISTS orden_producto_stk (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  orden_id INT NULL,
  producto_stk_id INT NULL,
  tipo VARCHAR(20) NULL,
  descripcion VARCHAR(255) NULL,
  presupuesto_linea_id INT NULL,
  promocion_linea_id INT NULL,
  bonificacion DECIMAL(18,4) NULL,
  precio_pactado DECIMAL(18,4) NULL,
  anulado DATETIME NULL,
  adicionales TEXT NULL
);

-- Transfers between branches (their lines are transferencia_linea)
CREATE TABLE IF NOT EXISTS transferencia (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_transferencia INT NULL,
  fechahora_origen DATETIME NULL,
  fechahora_recibido DATETIME NULL,
  sucursal_origen INT NULL,
  sucursal_destino INT NULL,
  caja_destino_id INT NULL,
  proceso_id INT NULL,
  usuario_registro INT NULL,
  usuario_recibio INT NULL,
  proceso_recibido_id INT NULL
);

-- Depot groups, depot checks and inventories
-- A group of pertenece ALARMA warns of items left in its depots more than horas_alarma hours.
CREATE TABLE IF NOT EXISTS grupo_dep (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  pertenece VARCHAR(50) NULL,
  sucursal_id INT NULL,
  horas_alarma INT NULL,
  baja TINYINT(1) NOT NULL DEFAULT 0,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS grupo_dep_deposito (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  grupo_dep_id INT NULL,
  deposito_id INT NULL,
  rubro_id INT NULL,
  activo TINYINT(1) NOT NULL DEFAULT 1,
  orden INT NULL
);

CREATE TABLE IF NOT EXISTS error_stock (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  tipo VARCHAR(50) NULL,
  descripcion VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS control_deposito (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha DATETIME NULL,
  fisico INT NULL,
  registrado INT NULL,
  sistema INT NULL,
  iniciado DATETIME NULL,
  confirmado DATETIME NULL,
  usuario_id INT NULL,
  grupo_dep_id INT NULL,
  deposito_id INT NULL,
  grupo_linea_id INT NULL,
  responsable_id INT NULL
);

CREATE TABLE IF NOT EXISTS control_deposito_diferencia (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_correccion DATE NULL,
  situacion VARCHAR(200) NULL,
  solucion VARCHAR(200) NULL,
  notificacion_diferencia DATETIME NULL,
  notificacion_coordinador DATETIME NULL,
  control_deposito_id INT NULL,
  usuario_correccion_id INT NULL,
  error_stock_id INT NULL,
  usuario_diferencia_id INT NULL,
  usuario_coordinador_id INT NULL
);

CREATE TABLE IF NOT EXISTS inventario (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  pertenece VARCHAR(50) NULL,
  sucursal_id INT NULL,
  grupo_dep_id INT NULL
);

CREATE TABLE IF NOT EXISTS inventario_deposito (
  inventario_id INT NOT NULL,
  deposito_id INT NOT NULL,
  registrado INT NULL,
  iniciado DATETIME NULL,
  controlado DATETIME NULL,
  adicionales TEXT NULL,
  usuario_id INT NULL,
  responsable_id INT NULL,
  PRIMARY KEY (inventario_id, deposito_id)
);

CREATE TABLE IF NOT EXISTS inventario_deposito_rubro (
  inventario_id INT NOT NULL,
  deposito_id INT NOT NULL,
  rubro_id INT NOT NULL,
  PRIMARY KEY (inventario_id, deposito_id, rubro_id)
);

CREATE TABLE IF NOT EXISTS inventario_deposito_producto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  inventario_id INT NOT NULL,
  deposito_id INT NOT NULL,
  producto_id INT NULL,
  orden_id INT NULL,
  fisico INT NULL,
  sistema INT NULL,
  fecha_carga DATETIME NULL
);

CREATE TABLE IF NOT EXISTS inventario_diferencia (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  situacion VARCHAR(255) NULL,
  solucion VARCHAR(255) NULL,
  notificacion_diferencia DATETIME NULL,
  notificacion_coordinador DATETIME NULL,
  inventario_deposito_producto_id INT NULL,
  dep_inventario_id INT NULL,
  dep_deposito_id INT NULL,
  usuario_correccion_id INT NULL,
  usuario_diferencia_id INT NULL,
  usuario_coordinador_id INT NULL,
  error_stock_id INT NULL
);

-- Materials priced in a currency, their margin by quantity, and their cost in a stock item
CREATE TABLE IF NOT EXISTS material (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  material VARCHAR(100) NULL,
  tipo VARCHAR(50) NULL,
  moneda_id INT NULL,
  codifica TINYINT(1) NOT NULL DEFAULT 0,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS material_utilidad (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cantidad_hasta DECIMAL(18,4) NULL,
  utilidad DECIMAL(18,4) NULL,
  material_id INT NULL
);

CREATE TABLE IF NOT EXISTS costo_material (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cantidad DECIMAL(18,4) NULL,
  producto_stk_id INT NULL,
  material_id INT NULL
);

-- Workshop jobs, their categories, models and parts
CREATE TABLE IF NOT EXISTS trabajo_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(50) NULL,
  descripcion VARCHAR(100) NULL,
  baja TINYINT(1) NOT NULL DEFAULT 0,
  trabajo_categoria_id INT NULL
);

CREATE TABLE IF NOT EXISTS trabajo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  trabajo VARCHAR(100) NULL,
  grupo VARCHAR(100) NULL,
  trabajo_categoria_id INT NULL,
  rubro_id INT NULL
);

CREATE TABLE IF NOT EXISTS trabajo_modelo (
  trabajo_precio_id INT NOT NULL,
  modelo_id INT NOT NULL,
  PRIMARY KEY (trabajo_precio_id, modelo_id)
);

CREATE TABLE IF NOT EXISTS fornitura (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(80) NULL,
  costo DECIMAL(18,4) NULL,
  precio DECIMAL(18,4) NULL
);

CREATE TABLE IF NOT EXISTS trabajo_fornitura (
  trabajo_precio_id INT NOT NULL,
  fornitura_id INT NOT NULL,
  PRIMARY KEY (trabajo_precio_id, fornitura_id)
);

CREATE TABLE IF NOT EXISTS proceso_cat (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(80) NULL
);

-- ===== end stock


-- ===== sales: invoices, delivery notes, orders, fiscal lots, contracts, bookings
CREATE TABLE IF NOT EXISTS caracteristica (
  id INT NOT NULL AUTO_INCREMENT,
  descripcion VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL,
  recordatorio INT NULL,
  baja TINYINT(1) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS cliente_sucursal (
  id INT NOT NULL AUTO_INCREMENT,
  cliente_id INT NULL,
  proveedor_id INT NULL,
  nombre VARCHAR(255) NULL,
  direccion VARCHAR(255) NULL,
  observacion VARCHAR(255) NULL,
  zona_id INT NULL,
  latitud DECIMAL(10,6) NULL,
  longitud DECIMAL(10,6) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS contrato_calendario_producto (
  id INT NOT NULL AUTO_INCREMENT,
  orden_produccion_linea_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS contrato_entrega (
  importe DECIMAL(18,4) NULL,
  modalidad VARCHAR(255) NULL,
  horario DATETIME NULL,
  tipo_pago VARCHAR(255) NULL,
  contrato_id INT NULL,
  cliente_sucursal_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS contrato_excepcion (
  id INT NOT NULL AUTO_INCREMENT,
  fecha DATE NULL,
  cantidad INT NULL,
  importe_entrega DECIMAL(18,4) NULL,
  importe_servicio DECIMAL(18,4) NULL,
  horario DATETIME NULL,
  tipo_pago VARCHAR(255) NULL,
  contrato_id INT NULL,
  servicio_id INT NULL,
  cliente_sucursal_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS contrato_producto_stk (
  id INT NOT NULL AUTO_INCREMENT,
  contrato_id INT NULL,
  producto_stk_id INT NULL,
  producto_id INT NULL,
  observacion VARCHAR(255) NULL,
  deposito_id INT NULL,
  codigo VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS devengamiento_proceso (
  id INT NOT NULL AUTO_INCREMENT,
  proceso_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura (
  id INT NOT NULL AUTO_INCREMENT,
  fecha DATETIME NULL,
  tipo VARCHAR(255) NULL,
  tipo_factura ENUM('VENTA','NOTA DE CREDITO','NOTA DE DEBITO','COMPRA','NC COMPRA','ND COMPRA','ORDEN BENEFICIO','BAJA STOCK','REINGRESO STOCK','PAGO IMPUESTO') NULL,
  nro_factura VARCHAR(255) NULL,
  entidad_id INT NULL,
  cliente_sucursal_id INT NULL,
  proveedor_id INT NULL,
  sucursal_id INT NULL,
  pto_vta_id INT NULL,
  usuario_id INT NULL,
  comunicacion_linea_id INT NULL,
  proceso_id INT NULL,
  factura_id INT NULL,
  anulado INT NULL,
  marcado TINYINT(1) NULL,
  conciliado TINYINT(1) NULL,
  pagado TINYINT(1) NULL,
  entrega_local TINYINT(1) NULL,
  nro_cuotas INT NULL,
  vencimiento DATETIME NULL,
  observacion VARCHAR(255) NULL,
  adicionales VARCHAR(255) NULL,
  reg_real TINYINT(1) NULL,
  ticket_proforma VARCHAR(255) NULL,
  json TEXT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura_caracteristica (
  id INT NOT NULL AUTO_INCREMENT,
  inicio DATETIME NULL,
  fin DATETIME NULL,
  observacion_inicio VARCHAR(255) NULL,
  observacion_fin VARCHAR(255) NULL,
  baja TINYINT(1) NULL,
  caracteristica_id INT NULL,
  factura_id INT NULL,
  usuario_inicio_id INT NULL,
  usuario_fin_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura_extra (
  factura_id INT NOT NULL,
  moneda_id INT NOT NULL,
  importe DECIMAL(18,4) NULL,
  PRIMARY KEY (factura_id, moneda_id)
);
CREATE TABLE IF NOT EXISTS factura_impuesto (
  id INT NOT NULL AUTO_INCREMENT,
  factura_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura_linea (
  id INT NOT NULL AUTO_INCREMENT,
  cantidad DECIMAL(18,4) NULL,
  descripcion VARCHAR(255) NULL,
  bonificacion DECIMAL(18,4) NULL,
  precio DECIMAL(18,4) NULL,
  iva DECIMAL(18,4) NULL,
  suntuario DECIMAL(18,4) NULL,
  cod_bar VARCHAR(255) NULL,
  vencimiento DATETIME NULL,
  nro_remito VARCHAR(255) NULL,
  interes DECIMAL(18,4) NULL,
  factura_id INT NULL,
  producto_stk_id INT NULL,
  orden_id INT NULL,
  promocion_linea_id INT NULL,
  moneda_id INT NULL,
  presupuesto_linea_id INT NULL,
  prefactura_linea_id INT NULL,
  producto_id INT NULL,
  deposito_id INT NULL,
  servicio_id INT NULL,
  combo_id INT NULL,
  gasto_tipo_id INT NULL,
  sucursal_id INT NULL,
  entidad_id INT NULL,
  trabajo_precio_id INT NULL,
  contrato_id INT NULL,
  costo DECIMAL(18,4) NULL,
  adicionales VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura_linea_orden (
  factura_linea_id INT NULL,
  orden_trabajo_id INT NULL,
  orden_material_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura_linea_precio (
  factura_linea_id INT NOT NULL,
  moneda_id INT NOT NULL,
  conciliado TINYINT(1) NOT NULL,
  importe DECIMAL(18,4) NULL,
  PRIMARY KEY (factura_linea_id, moneda_id, conciliado)
);
CREATE TABLE IF NOT EXISTS factura_linea_remito_linea (
  factura_linea_id INT NOT NULL,
  remito_linea_id INT NOT NULL,
  cantidad DECIMAL(18,4) NULL,
  PRIMARY KEY (factura_linea_id, remito_linea_id)
);
CREATE TABLE IF NOT EXISTS factura_pendiente (
  factura_linea_id INT NOT NULL,
  producto_id INT NULL,
  pendiente TINYINT(1) NULL,
  cantidad DECIMAL(18,4) NULL,
  PRIMARY KEY (factura_linea_id)
);
CREATE TABLE IF NOT EXISTS fiscal (
  nombre VARCHAR(255) NULL,
  numero INT NULL,
  baja TINYINT(1) NULL,
  sucursal_id INT NULL,
  marca VARCHAR(255) NULL,
  modelo INT NULL,
  baudios INT NULL,
  puerto INT NULL,
  pto_vta_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS fiscal_lote (
  id INT NOT NULL AUTO_INCREMENT,
  fecha_apertura DATETIME NULL,
  fecha_cierre DATETIME NULL,
  nro_lote INT NULL,
  usuario_id INT NULL,
  fiscal_id INT NULL,
  caja_operacion_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS fiscal_lote_linea (
  fiscal_lote_id INT NULL,
  factura_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS forma_pago_sucursal (
  forma_pago_id INT NOT NULL,
  sucursal_id INT NOT NULL,
  PRIMARY KEY (forma_pago_id, sucursal_id)
);
CREATE TABLE IF NOT EXISTS habitacion (
  id INT NOT NULL AUTO_INCREMENT,
  sucursal_id INT NULL,
  baja TINYINT(1) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS hoja_ruta (
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS hoja_ruta_comprobante (
  id INT NOT NULL AUTO_INCREMENT,
  hoja_ruta_id INT NULL,
  remito_id INT NULL,
  factura_id INT NULL,
  estado VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS lista_precio (
  id INT NOT NULL AUTO_INCREMENT,
  nombre VARCHAR(255) NULL,
  baja TINYINT(1) NULL,
  lista_precio_depende_id INT NULL,
  porcentaje_depende_producto DECIMAL(18,4) NULL,
  porcentaje_depende_trabajo DECIMAL(18,4) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS mesa_entrada_linea (
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS mesa_entrada_seguimiento (
  id INT NOT NULL AUTO_INCREMENT,
  factura_id INT NULL,
  remito_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS movimiento_cantidad (
  id INT NOT NULL AUTO_INCREMENT,
  cantidad DECIMAL(18,4) NULL,
  producto_id INT NULL,
  movimiento_estado_id INT NULL,
  remito_id INT NULL,
  factura_id INT NULL,
  orden_linea_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS nota_contenido (
  numero VARCHAR(255) NULL,
  fechahora DATE NULL,
  contenido VARCHAR(255) NULL,
  sucursal_origen_id INT NULL,
  sucursal_destino_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS nota_pedido (
  nro_pedido VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL,
  fecha_hora DATETIME NULL,
  fecha_compromiso DATETIME NULL,
  descripcion VARCHAR(255) NULL,
  observaciones VARCHAR(255) NULL,
  anulado TINYINT(1) NULL,
  precio DECIMAL(18,4) NULL,
  proveedor_id INT NULL,
  sucursal_origen_id INT NULL,
  sucursal_destino_id INT NULL,
  comunicacion_linea_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS nota_pedido_linea (
  descripcion VARCHAR(255) NULL,
  cantidad INT NULL,
  precio DECIMAL(18,4) NULL,
  nota_pedido_id INT NULL,
  producto_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden (
  id INT NOT NULL AUTO_INCREMENT,
  nro_orden VARCHAR(255) NULL,
  fecha_hora DATETIME NULL,
  fecha_trabajo DATETIME NULL,
  fecha_compromiso DATETIME NULL,
  cliente_id INT NULL,
  cliente_sucursal_id INT NULL,
  vehiculo_id INT NULL,
  equipo_id INT NULL,
  proveedor_id INT NULL,
  sucursal_id INT NULL,
  proceso_id INT NULL,
  observaciones VARCHAR(255) NULL,
  observacion_proveedor VARCHAR(255) NULL,
  adicionales VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_caracteristica (
  inicio DATETIME NULL,
  fin DATETIME NULL,
  observacion_inicio VARCHAR(255) NULL,
  observacion_fin VARCHAR(255) NULL,
  baja TINYINT(1) NULL,
  caracteristica_id INT NULL,
  orden_id INT NULL,
  usuario_inicio_id INT NULL,
  usuario_fin_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_costo_material (
  orden_id INT NOT NULL,
  costo_material_id INT NOT NULL,
  importe DECIMAL(18,4) NULL,
  cliente TINYINT(1) NULL,
  PRIMARY KEY (orden_id, costo_material_id)
);
CREATE TABLE IF NOT EXISTS orden_entrega (
  id INT NOT NULL AUTO_INCREMENT,
  nro_orden VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL,
  sucursal_id INT NULL,
  fecha_entrega DATETIME NULL,
  horario VARCHAR(255) NULL,
  direccion VARCHAR(255) NULL,
  localidad_id INT NULL,
  anulada DATETIME NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_entrega_linea (
  id INT NOT NULL AUTO_INCREMENT,
  orden_entrega_id INT NULL,
  factura_linea_id INT NULL,
  producto_id INT NULL,
  trabajo_precio_id INT NULL,
  servicio_id INT NULL,
  descripcion VARCHAR(255) NULL,
  cantidad DECIMAL(18,4) NULL,
  tipo_entrega VARCHAR(255) NULL,
  anulada DATETIME NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_entrega_retiro (
  id INT NOT NULL AUTO_INCREMENT,
  retira VARCHAR(255) NULL,
  fecha_retiro DATETIME NULL,
  observacion VARCHAR(255) NULL,
  usuario_id INT NULL,
  deposito_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_entrega_retiro_linea (
  orden_entrega_retiro_id INT NOT NULL,
  orden_entrega_linea_id INT NOT NULL,
  cantidad_entregada DECIMAL(18,4) NULL,
  remito_linea_id INT NULL,
  PRIMARY KEY (orden_entrega_retiro_id, orden_entrega_linea_id)
);
CREATE TABLE IF NOT EXISTS orden_extraordinaria (
  id INT NOT NULL AUTO_INCREMENT,
  orden_linea_id INT NULL,
  orden_trabajo_id INT NULL,
  orden_material_id INT NULL,
  proveedor_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_fornitura (
  bonificacion DECIMAL(18,4) NULL,
  fornitura_id INT NULL,
  orden_id INT NULL,
  promocion_linea_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_linea (
  id INT NOT NULL AUTO_INCREMENT,
  fechahora DATETIME NULL,
  estado ENUM('INGRESADA','EN LOGISTICA','ENVIADA','RECIBIDA','LISTA PARA ENTREGA','ENTREGADA','REINGRESADA') NULL,
  recibida TINYINT(1) NULL,
  nro_comprobante INT NULL,
  proveedor_id INT NULL,
  orden_id INT NULL,
  usuario_id INT NULL,
  comunicacion_linea_id INT NULL,
  sucursal_id INT NULL,
  sucursal_origen_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_material (
  cantidad DECIMAL(18,4) NULL,
  importe DECIMAL(18,4) NULL,
  pertenece VARCHAR(255) NULL,
  bonificacion DECIMAL(18,4) NULL,
  orden_id INT NULL,
  material_id INT NULL,
  promocion_linea_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_pago (
  id INT NOT NULL AUTO_INCREMENT,
  fechahora DATETIME NULL,
  nro_orden INT NULL,
  observaciones VARCHAR(255) NULL,
  anulado INT NULL,
  confirmado DATETIME NULL,
  proveedor_id INT NULL,
  comunicacion_linea_id INT NULL,
  proceso_id INT NULL,
  empresa_id INT NULL,
  pto_vta_id INT NULL,
  adicionales VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_pago_linea (
  id INT NOT NULL AUTO_INCREMENT,
  orden_pago_id INT NULL,
  fecha DATETIME NULL,
  descripcion VARCHAR(255) NULL,
  importe DECIMAL(18,4) NULL,
  adicionales VARCHAR(255) NULL,
  factura_id INT NULL,
  gasto_id INT NULL,
  orden_id INT NULL,
  libro_diario_id INT NULL,
  cuenta_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_pago_retencion (
  id INT NOT NULL AUTO_INCREMENT,
  fecha DATETIME NULL,
  nro_retencion VARCHAR(255) NULL,
  importe_retenido DECIMAL(18,4) NULL,
  orden_pago_id INT NULL,
  retencion_id INT NULL,
  proceso_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_pickeo (
  id INT NOT NULL AUTO_INCREMENT,
  fechahora DATETIME NULL,
  fechahora_fin DATETIME NULL,
  nro_orden VARCHAR(255) NULL,
  usuario_id INT NULL,
  usuario_pickeo_id INT NULL,
  estado VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_pickeo_entrega (
  id INT NOT NULL AUTO_INCREMENT,
  orden_pickeo_id INT NULL,
  orden_entrega_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_pickeo_linea (
  id INT NOT NULL AUTO_INCREMENT,
  orden_pickeo_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_produccion (
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_produccion_linea (
  orden_produccion_id INT NULL,
  cantidad_solicitada DECIMAL(18,4) NULL,
  cantidad_producida DECIMAL(18,4) NULL,
  producto_id INT NULL,
  responsable_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS orden_trabajo (
  id INT NOT NULL AUTO_INCREMENT,
  orden_id INT NULL,
  trabajo_precio_id INT NULL,
  presupuesto_linea_id INT NULL,
  promocion_linea_cliente_id INT NULL,
  precio_pactado DECIMAL(18,4) NULL,
  bonificacion_cliente DECIMAL(18,4) NULL,
  costo_pactado DECIMAL(18,4) NULL,
  anulado DATETIME NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS ordencompra (
  id INT NOT NULL AUTO_INCREMENT,
  fecha DATETIME NULL,
  nro_orden VARCHAR(255) NULL,
  tipo_orden VARCHAR(255) NULL,
  fecha_entrega DATETIME NULL,
  tipo ENUM('COMPRA','NC COMPRA','ND COMPRA') NULL,
  observaciones VARCHAR(255) NULL,
  fechahora_auth DATETIME NULL,
  estado VARCHAR(255) NULL,
  fechahora_recepcion DATETIME NULL,
  adicionales VARCHAR(255) NULL,
  proveedor_id INT NULL,
  sucursal_id INT NULL,
  usuario_id INT NULL,
  usuario_auth_id INT NULL,
  gasto_id INT NULL,
  factura_id INT NULL,
  usuario_solicita_id INT NULL,
  usuario_compra_id INT NULL,
  usuario_recibe_id INT NULL,
  nro_comprobante VARCHAR(255) NULL,
  nomb_sucursal VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS ordencompra_linea (
  id INT NOT NULL AUTO_INCREMENT,
  descripcion VARCHAR(255) NULL,
  cantidad DECIMAL(18,4) NULL,
  importe DECIMAL(18,4) NULL,
  vencimiento DATETIME NULL,
  iva DECIMAL(18,4) NULL,
  bonif1 DECIMAL(18,4) NULL,
  bonif2 DECIMAL(18,4) NULL,
  bonif3 DECIMAL(18,4) NULL,
  bonif4 DECIMAL(18,4) NULL,
  ordencompra_id INT NULL,
  producto_id INT NULL,
  gasto_tipo_id INT NULL,
  entidad_id INT NULL,
  sucursal_id INT NULL,
  impuesto_id INT NULL,
  servicio_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS pago_prov_proceso (
  id INT NOT NULL AUTO_INCREMENT,
  pago_prov_id INT NULL,
  orden_pago_id INT NULL,
  retencion_id INT NULL,
  proceso_id INT NULL,
  importe DECIMAL(18,4) NULL,
  conciliado TINYINT(1) NULL,
  reg_real TINYINT(1) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS pedido (
  id INT NOT NULL AUTO_INCREMENT,
  nro VARCHAR(255) NULL,
  cliente_sucursal_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS pedido_linea (
  id INT NOT NULL AUTO_INCREMENT,
  pedido_id INT NULL,
  factura_linea_id INT NULL,
  cantidad DECIMAL(18,4) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS prefactura_impuesto (
  factura_id INT NOT NULL,
  impuesto_id INT NOT NULL,
  importe DECIMAL(18,4) NULL,
  PRIMARY KEY (factura_id, impuesto_id)
);
CREATE TABLE IF NOT EXISTS prefactura_linea (
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS preorden_entrega (
  fechahora DATETIME NULL,
  nro_orden VARCHAR(255) NULL,
  nro_factura VARCHAR(255) NULL,
  retira_orden DATETIME NULL,
  observacion VARCHAR(255) NULL,
  fecha_entrega DATE NULL,
  horario VARCHAR(255) NULL,
  log_cambios VARCHAR(255) NULL,
  entidad_id INT NULL,
  cliente_sucursal_id INT NULL,
  baja TINYINT(1) NULL,
  usuario_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS preorden_entrega_linea (
  cod_bar VARCHAR(255) NULL,
  descripcion VARCHAR(255) NULL,
  cantidad DECIMAL(18,4) NULL,
  tipo_entrega VARCHAR(255) NULL,
  deposito_id INT NULL,
  preorden_entrega_id INT NULL,
  prefactura_linea_id INT NULL,
  producto_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS presupuesto (
  id INT NOT NULL AUTO_INCREMENT,
  nro_presupuesto VARCHAR(255) NULL,
  entidad_id INT NULL,
  comunicacion_linea_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS presupuesto_caracteristica (
  id INT NOT NULL AUTO_INCREMENT,
  inicio DATETIME NULL,
  fin DATETIME NULL,
  observacion_inicio VARCHAR(255) NULL,
  observacion_fin VARCHAR(255) NULL,
  baja TINYINT(1) NULL,
  caracteristica_id INT NULL,
  presupuesto_id INT NULL,
  usuario_inicio_id INT NULL,
  usuario_fin_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS presupuesto_linea (
  id INT NOT NULL AUTO_INCREMENT,
  presupuesto_id INT NULL,
  producto_id INT NULL,
  cantidad DECIMAL(18,4) NULL,
  precio DECIMAL(18,4) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS producto_cantidad (
  id INT NOT NULL AUTO_INCREMENT,
  cantidad DECIMAL(18,4) NULL,
  deposito_id INT NULL,
  producto_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS promocion (
  id INT NOT NULL AUTO_INCREMENT,
  descripcion VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL,
  cliente_categoria_id INT NULL,
  marketing_id INT NULL,
  desde DATETIME NULL,
  hasta DATETIME NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS promocion_linea (
  id INT NOT NULL AUTO_INCREMENT,
  promocion_id INT NULL,
  producto_id INT NULL,
  descripcion VARCHAR(255) NULL,
  descuento DECIMAL(18,4) NULL,
  tipo VARCHAR(255) NULL,
  aplicable_a VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS pto_vta_fiscal (
  pto_vta_id INT NOT NULL,
  marca VARCHAR(255) NULL,
  modelo INT NULL,
  baudios INT NULL,
  transporte VARCHAR(255) NULL,
  puerto INT NULL,
  PRIMARY KEY (pto_vta_id)
);
CREATE TABLE IF NOT EXISTS recibo (
  id INT NOT NULL AUTO_INCREMENT,
  nro_recibo VARCHAR(255) NULL,
  tipo VARCHAR(50) NULL,
  fechahora DATETIME NULL,
  entidad_id INT NULL,
  usuario_id INT NULL,
  proceso_id INT NULL,
  anulado INT NULL,
  conciliado TINYINT(1) NULL,
  comunicacion_linea_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS recibo_caracteristica (
  id INT NOT NULL AUTO_INCREMENT,
  inicio DATETIME NULL,
  fin DATETIME NULL,
  observacion_inicio VARCHAR(255) NULL,
  observacion_fin VARCHAR(255) NULL,
  baja TINYINT(1) NULL,
  caracteristica_id INT NULL,
  recibo_id INT NULL,
  usuario_inicio_id INT NULL,
  usuario_fin_id INT NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS remito (
  id INT NOT NULL AUTO_INCREMENT,
  num_remito VARCHAR(255) NULL,
  fechahora DATETIME NULL,
  pertenece VARCHAR(255) NULL,
  entregado DATETIME NULL,
  anulado TINYINT(1) NULL,
  comunicacion_linea_id INT NULL,
  sucursal_origen_id INT NULL,
  sucursal_destino_id INT NULL,
  entidad_origen_id INT NULL,
  entidad_destino_id INT NULL,
  transporte_id INT NULL,
  cliente_sucursal_id INT NULL,
  usuario_id INT NULL,
  pto_vta_id INT NULL,
  observaciones VARCHAR(255) NULL,
  adicionales VARCHAR(255) NULL,
  excluir_control_factura TINYINT(1) NULL,
  tipo VARCHAR(255) NULL,
  nro_acta VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS remito_linea (
  id INT NOT NULL AUTO_INCREMENT,
  remito_id INT NULL,
  descripcion VARCHAR(255) NULL,
  cantidad DECIMAL(18,4) NULL,
  precio DECIMAL(18,4) NULL,
  adicionales VARCHAR(255) NULL,
  producto_stk_id INT NULL,
  deposito_origen_id INT NULL,
  deposito_destino_id INT NULL,
  factura_linea_id INT NULL,
  producto_id INT NULL,
  cod_bar VARCHAR(255) NULL,
  servicio_id INT NULL,
  trabajo_precio_id INT NULL,
  remito_linea_id INT NULL,
  pedido_linea_id INT NULL,
  gasto_tipo_id INT NULL,
  anulada DATETIME NULL,
  fecha_entrega DATETIME NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS rendicion_proceso (
  id INT NOT NULL AUTO_INCREMENT,
  factura_id INT NULL,
  proceso_id INT NULL,
  entidad_id INT NULL,
  fecha_hora DATETIME NULL,
  respuesta VARCHAR(255) NULL,
  fecha_rendicion DATE NULL,
  cuenta_id INT NULL,
  adicionales VARCHAR(300) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS reserva (
  id INT NOT NULL AUTO_INCREMENT,
  nro_reserva VARCHAR(255) NULL,
  inicio DATETIME NULL,
  fin DATETIME NULL,
  checkin DATETIME NULL,
  checkout DATETIME NULL,
  cancelado DATETIME NULL,
  habitacion_id INT NULL,
  cliente_id INT NULL,
  pto_vta_id INT NULL,
  usuario_id INT NULL,
  observaciones VARCHAR(255) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS reserva_linea (
  id INT NOT NULL AUTO_INCREMENT,
  reserva_id INT NULL,
  factura_linea_id INT NULL,
  cantidad DECIMAL(18,4) NULL,
  precio DECIMAL(18,4) NULL,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS trabajo_precio (
  id INT NOT NULL AUTO_INCREMENT,
  nro_trabajo VARCHAR(255) NULL,
  variacion VARCHAR(255) NULL,
  trabajo_id INT NULL,
  moneda_id INT NULL,
  PRIMARY KEY (id)
);
-- ===== end sales


-- ===== treasury: banks, cheques, cards, payments, gift cards, suppliers, expenses

-- Banks: banks, branches and their accounts, operations and their cheques and vouchers,
-- reconciliations, bank notes.
CREATE TABLE IF NOT EXISTS banco (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  nro_banco INT NULL,
  orden INT NULL
);
CREATE TABLE IF NOT EXISTS banco_sucursal (
  banco_sucursal_id INT NOT NULL PRIMARY KEY,
  numero INT NULL,
  banco_id INT NULL,
  nombre VARCHAR(80) NULL
);
CREATE TABLE IF NOT EXISTS banco_sucursal_cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  numero VARCHAR(50) NULL,
  banco_sucursal_id INT NULL,
  cuenta_id INT NULL,
  moneda_id INT NULL,
  empresa_id INT NULL,
  baja DATETIME NULL
);
CREATE TABLE IF NOT EXISTS banco_operacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_referencia VARCHAR(15) NULL,
  fechahora DATETIME NULL,
  fecha_diferida DATE NULL,
  tipo VARCHAR(50) NULL,
  importe DECIMAL(18,2) NULL,
  observacion VARCHAR(200) NULL,
  usuario_id INT NULL,
  banco_sucursal_cuenta_origen_id INT NULL,
  banco_sucursal_cuenta_destino_id INT NULL,
  proceso_id INT NULL,
  cuenta_id INT NULL,
  usuario_realiza_id INT NULL,
  saldo DECIMAL(18,2) NULL
);
CREATE TABLE IF NOT EXISTS banco_operacion_cheque (
  banco_operacion_id INT NOT NULL,
  cheque_id INT NOT NULL,
  PRIMARY KEY (banco_operacion_id, cheque_id)
);
CREATE TABLE IF NOT EXISTS banco_operacion_comprobante (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  banco_operacion_id INT NULL,
  pago_cuenta_id INT NULL
);
CREATE TABLE IF NOT EXISTS banco_conciliacion (
  libro_diario_id INT NOT NULL PRIMARY KEY,
  banco_conciliado DATETIME NULL,
  observaciones VARCHAR(250) NULL,
  usuario_id INT NULL
);
CREATE TABLE IF NOT EXISTS billete (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_serie VARCHAR(18) NULL,
  denominacion INT NULL,
  moneda_id INT NULL
);
CREATE TABLE IF NOT EXISTS billete_movimiento (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  tipo VARCHAR(50) NULL,
  fechahora DATETIME NULL,
  billete_id INT NULL,
  proceso_id INT NULL,
  sucursal_id INT NULL
);
CREATE TABLE IF NOT EXISTS cheque_movimiento (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  movimiento_estado_id INT NULL,
  cheque_id INT NULL,
  sucursal_id INT NULL,
  entidad_id INT NULL,
  prestamo_linea_id INT NULL,
  prestamo_id INT NULL,
  pago_id INT NULL,
  pago_prov_id INT NULL,
  tarjeta_liquidacion_id INT NULL,
  transferencia_linea_id INT NULL,
  factura_linea_id INT NULL,
  banco_operacion_id INT NULL,
  libro_diario_id INT NULL,
  caja_operacion_id INT NULL,
  cheque_movimiento_id INT NULL
);
CREATE TABLE IF NOT EXISTS precheque (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_emision DATE NULL,
  vencimiento DATE NULL,
  nro_cheque VARCHAR(30) NULL,
  banco VARCHAR(80) NULL,
  importe DECIMAL(18,2) NULL,
  pertenece VARCHAR(50) NULL,
  conciliacion_banco TINYINT(1) NULL,
  conciliacion_prov TINYINT(1) NULL,
  pago_prov_id INT NULL,
  pago_id INT NULL
);
CREATE TABLE IF NOT EXISTS mesa_entrada_moneda (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,2) NULL,
  mesa_entrada_linea_id INT NULL,
  moneda_id INT NULL
);
CREATE TABLE IF NOT EXISTS moneda_historico (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  cotizacion DECIMAL(18,4) NULL,
  moneda_id INT NULL,
  usuario_id INT NULL
);
CREATE TABLE IF NOT EXISTS operacion_moneda (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY
);
CREATE TABLE IF NOT EXISTS operacion_moneda_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,2) NULL,
  cotizacion DECIMAL(18,4) NULL,
  operacion_moneda_id INT NULL,
  pago_id INT NULL
);
CREATE TABLE IF NOT EXISTS transferencia_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  transferencia_id INT NULL,
  importe DECIMAL(18,2) NULL,
  moneda_id INT NULL,
  cheque_id INT NULL,
  pago_tarjeta_id INT NULL,
  pago_vale_id INT NULL,
  pago_cuenta_id INT NULL
);

-- Cards: plans, accounts and restrictions, shops and posnets, batches, promotions, perceptions,
-- settlements with their lines, expenses and credits.
CREATE TABLE IF NOT EXISTS tarjeta_banco (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  banco_id INT NULL,
  tarjeta_id INT NULL,
  codigo INT NULL,
  adicionales TEXT NULL,
  baja DATETIME NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_cobro (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  tarjeta_id INT NULL,
  plan VARCHAR(60) NULL,
  cuota INT NULL,
  tipo VARCHAR(50) NULL,
  pago_dias INT NULL,
  dia_cierre INT NULL,
  dia_cobro INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  orden SMALLINT NULL,
  desde DATE NULL,
  hasta DATE NULL,
  formula VARCHAR(250) NULL,
  localidad_id INT NULL,
  tarjeta_cobro_id INT NULL,
  tarjeta_id INT NULL,
  tarjeta_percepcion_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_restriccion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80) NULL,
  condicion VARCHAR(50) NULL,
  valor DECIMAL(18,2) NULL,
  logico VARCHAR(50) NULL,
  tarjeta_cuenta_id INT NULL,
  tarjeta_restriccion_padre_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_comercio (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_comercio VARCHAR(30) NULL,
  tarjeta_id INT NULL,
  banco_sucursal_cuenta_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_comercio_posnet (
  posnet_id INT NOT NULL,
  tarjeta_comercio_id INT NOT NULL,
  PRIMARY KEY (posnet_id, tarjeta_comercio_id)
);
CREATE TABLE IF NOT EXISTS tarjeta_empresa_banco (
  tarjeta_id INT NOT NULL,
  empresa_id INT NOT NULL,
  banco_sucursal_cuenta_id INT NULL,
  PRIMARY KEY (tarjeta_id, empresa_id)
);
CREATE TABLE IF NOT EXISTS lote (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_cierre DATETIME NULL,
  posnet_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_percepcion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fx_name VARCHAR(60) NULL,
  descripcion VARCHAR(150) NULL,
  tipo VARCHAR(50) NULL,
  cuenta_id INT NULL,
  centro_costo_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_promocion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NOT NULL,
  desde DATE NOT NULL,
  hasta DATE NOT NULL,
  dias VARCHAR(20) NOT NULL,
  porcentaje_comercio DECIMAL(18,2) NULL,
  porcentaje_banco DECIMAL(18,2) NULL,
  porcentaje_tarjeta DECIMAL(18,2) NULL,
  tope_cliente DECIMAL(18,2) NULL,
  tope_comercio DECIMAL(18,2) NULL,
  detalle VARCHAR(255) NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_banco_promocion (
  tarjeta_banco_id INT NOT NULL,
  tarjeta_promocion_id INT NOT NULL,
  PRIMARY KEY (tarjeta_banco_id, tarjeta_promocion_id)
);
CREATE TABLE IF NOT EXISTS tarjeta_promocion_comercio (
  tarjeta_comercio_id INT NOT NULL,
  tarjeta_promocion_id INT NOT NULL,
  PRIMARY KEY (tarjeta_comercio_id, tarjeta_promocion_id)
);
CREATE TABLE IF NOT EXISTS tarjeta_promocion_percepcion (
  tarjeta_promocion_id INT NOT NULL,
  tarjeta_percepcion_id INT NOT NULL,
  PRIMARY KEY (tarjeta_promocion_id, tarjeta_percepcion_id)
);
CREATE TABLE IF NOT EXISTS tarjeta_promocion_plan (
  tarjeta_promocion_id INT NOT NULL,
  tarjeta_cobro_id INT NOT NULL,
  sin_percepcion TINYINT(1) NULL,
  predeterminada TINYINT(1) NULL,
  PRIMARY KEY (tarjeta_promocion_id, tarjeta_cobro_id)
);
CREATE TABLE IF NOT EXISTS tarjeta_promocion_sucursal (
  sucursal_id INT NOT NULL,
  tarjeta_promocion_id INT NOT NULL,
  PRIMARY KEY (sucursal_id, tarjeta_promocion_id)
);
CREATE TABLE IF NOT EXISTS tarjeta_cupon_gastos (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,2) NULL,
  formula VARCHAR(250) NULL,
  pago_tarjeta_id INT NULL,
  tarjeta_percepcion_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_liquidacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha DATE NULL,
  fechapago DATE NULL,
  tipo_pago VARCHAR(50) NULL,
  nro_establecimiento VARCHAR(30) NULL,
  nro_liquidacion VARCHAR(30) NULL,
  tarjeta_id INT NULL,
  proceso_id INT NULL,
  tarjeta_comercio_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_liquidacion_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  tarjeta_liquidacion_id INT NULL,
  pago_tarjeta_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_liquidacion_gastos (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,2) NULL,
  formula VARCHAR(250) NULL,
  tarjeta_liquidacion_id INT NULL,
  tarjeta_percepcion_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_liquidacion_gastos_extra (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,2) NULL,
  tarjeta_liquidacion_id INT NULL,
  gasto_tipo_id INT NULL,
  impuesto_id INT NULL
);
CREATE TABLE IF NOT EXISTS tarjeta_liquidacion_acreditacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,2) NULL,
  tarjeta_liquidacion_id INT NULL,
  ingreso_tipo_id INT NULL
);
CREATE TABLE IF NOT EXISTS ingreso_tipo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(60) NULL,
  pertenece VARCHAR(50) NULL,
  cuenta_id INT NULL,
  centro_costo_id INT NULL
);

-- Payments of each kind, coupons, digital accounts, gift cards, credit and debit notes.
CREATE TABLE IF NOT EXISTS pago_tarjeta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cupon INT NULL,
  lote INT NULL,
  cuotas INT NULL,
  conciliado TINYINT(1) NULL,
  fecha DATETIME NULL,
  vencimiento DATE NULL,
  controlado DATETIME NULL,
  porcentaje_comercio DECIMAL(18,2) NULL,
  porcentaje_banco DECIMAL(18,2) NULL,
  porcentaje_tarjeta DECIMAL(18,2) NULL,
  tope_cliente DECIMAL(18,2) NULL,
  adicionales TEXT NULL,
  pago_id INT NULL,
  lote_id INT NULL,
  tarjeta_cobro_id INT NULL,
  tarjeta_banco_id INT NULL,
  tarjeta_promocion_id INT NULL,
  pago_tarjeta_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_tarjeta_movimiento (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  pago_tarjeta_id INT NULL,
  usuario_id INT NULL,
  movimiento_estado_id INT NULL,
  sucursal_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_digital (
  pago_id INT NOT NULL,
  cuenta_digital_id INT NOT NULL,
  nro_cupon VARCHAR(30) NULL,
  cheksum VARCHAR(250) NULL,
  fecha_pago DATE NULL,
  importe_bruto DECIMAL(18,2) NULL,
  importe_comision DECIMAL(18,2) NULL,
  json VARCHAR(600) NULL,
  PRIMARY KEY (pago_id, cuenta_digital_id)
);
CREATE TABLE IF NOT EXISTS cuenta_digital (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_alta DATE NULL,
  usuario VARCHAR(30) NULL,
  numero_cuenta VARCHAR(30) NULL,
  cuenta_id INT NULL,
  entidad_id INT NULL,
  url VARCHAR(250) NULL
);
CREATE TABLE IF NOT EXISTS pago_vale (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cuotas SMALLINT NULL,
  entidad_id INT NULL,
  pago_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_vale_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_comprobante VARCHAR(20) NULL,
  cuota SMALLINT NULL,
  importe DECIMAL(18,2) NULL,
  vencimiento DATE NULL,
  pago_vale_id INT NULL,
  cobrado TINYINT(1) NULL
);
CREATE TABLE IF NOT EXISTS gift_card (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  codigo VARCHAR(10) NULL,
  importe_inicial DECIMAL(18,2) NULL,
  saldo DECIMAL(18,2) NULL,
  estado VARCHAR(15) NULL,
  fechahora DATETIME NULL,
  vencimiento DATE NULL,
  sucursal_id INT NULL,
  usuario_id INT NULL,
  factura_linea_id INT NULL,
  observacion VARCHAR(255) NULL
);
CREATE TABLE IF NOT EXISTS gift_card_movimiento (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  gift_card_id INT NULL,
  tipo VARCHAR(15) NULL,
  importe DECIMAL(18,2) NULL,
  saldo DECIMAL(18,2) NULL,
  fechahora DATETIME NULL,
  sucursal_id INT NULL,
  usuario_id INT NULL,
  proceso_id INT NULL,
  pago_id INT NULL,
  observacion VARCHAR(255) NULL
);
CREATE TABLE IF NOT EXISTS pago_gift_card (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  pago_id INT NULL,
  gift_card_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_referencia VARCHAR(30) NULL,
  fechahora DATETIME NULL,
  banco_sucursal_cuenta_id INT NULL,
  pago_id INT NULL,
  orden_pago_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_retencion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha DATE NULL,
  nro_retencion VARCHAR(30) NULL,
  importe_retenido DECIMAL(18,2) NULL,
  importe_neto DECIMAL(18,2) NULL,
  adicionales TEXT NULL,
  pago_id INT NULL,
  retencion_id INT NULL,
  factura_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_detalle (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cuota SMALLINT NULL,
  importe DECIMAL(18,2) NULL,
  vencimiento DATE NULL,
  forma_pago_id INT NULL,
  gasto_id INT NULL,
  factura_id INT NULL
);
CREATE TABLE IF NOT EXISTS cupon (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_alta DATE NULL,
  codigo VARCHAR(20) NULL,
  contrato_id INT NULL,
  factura_id INT NULL
);
CREATE TABLE IF NOT EXISTS cupon_pago (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha_pago DATE NULL,
  fechahora DATETIME NULL,
  importe DECIMAL(18,2) NULL,
  controlsum VARCHAR(60) NULL,
  cupon_id INT NULL,
  factura_id INT NULL,
  proceso_id INT NULL
);
CREATE TABLE IF NOT EXISTS cred_deb (
  cred_deb_linea_id INT NOT NULL PRIMARY KEY,
  observaciones VARCHAR(200) NULL,
  factura_linea_id INT NULL,
  caracteristica_id INT NULL
);
CREATE TABLE IF NOT EXISTS cred_deb_tipo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(120) NULL,
  aplicable VARCHAR(50) NULL,
  tipo_nota VARCHAR(50) NULL,
  tipo VARCHAR(50) NULL,
  tiene_gastos TINYINT(1) NULL,
  cuenta_id INT NULL
);

-- Pre-payments announced on a pre-invoice.
CREATE TABLE IF NOT EXISTS prefactura_pago (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY
);
CREATE TABLE IF NOT EXISTS prepago_ctacte (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cuotas SMALLINT NULL,
  interes DECIMAL(18,2) NULL,
  vencimiento DATE NULL,
  pago_id INT NULL
);
CREATE TABLE IF NOT EXISTS prepago_cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_referencia VARCHAR(15) NULL,
  fechahora DATETIME NULL,
  prefactura_pago_id INT NULL,
  banco_sucursal_cuenta_id INT NULL
);
CREATE TABLE IF NOT EXISTS prepago_retencion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha DATE NULL,
  nro_retencion VARCHAR(20) NULL,
  importe_retenido DECIMAL(18,2) NULL,
  importe_neto DECIMAL(18,2) NULL,
  prefactura_pago_id INT NULL,
  retencion_id INT NULL
);
CREATE TABLE IF NOT EXISTS prepago_tarjeta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cupon INT NULL,
  lote INT NULL,
  cuotas INT NULL,
  conciliado TINYINT(1) NULL,
  fecha DATETIME NULL,
  vencimiento DATE NULL,
  controlado DATETIME NULL,
  porcentaje_comercio DECIMAL(18,2) NULL,
  porcentaje_banco DECIMAL(18,2) NULL,
  porcentaje_tarjeta DECIMAL(18,2) NULL,
  tope_cliente DECIMAL(18,2) NULL,
  adicionales TEXT NULL,
  pago_id INT NULL,
  lote_id INT NULL,
  tarjeta_cobro_id INT NULL,
  tarjeta_banco_id INT NULL,
  tarjeta_promocion_id INT NULL
);
CREATE TABLE IF NOT EXISTS prepago_vale (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cuotas SMALLINT NULL,
  entidad_id INT NULL,
  prefactura_pago_id INT NULL
);
CREATE TABLE IF NOT EXISTS prepago_vale_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_comprobante VARCHAR(20) NULL,
  cuota SMALLINT NULL,
  importe DECIMAL(18,2) NULL,
  vencimiento DATE NULL,
  cobrado TINYINT(1) NULL,
  prepago_vale_id INT NULL
);

-- Suppliers, their payments and withholdings, expenses, loans' payment lines.
CREATE TABLE IF NOT EXISTS proveedor (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  razon_social VARCHAR(150) NULL,
  fnombre VARCHAR(150) NULL,
  condimpgan VARCHAR(50) NULL,
  condicioniva VARCHAR(50) NULL,
  legajo INT NULL,
  direccion_empresa VARCHAR(150) NULL,
  cupo DECIMAL(18,2) NULL,
  codigo VARCHAR(30) NULL,
  baja DATETIME NULL,
  entidad_id INT NULL,
  adicionales TEXT NULL
);
CREATE TABLE IF NOT EXISTS proveedor_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  categoria VARCHAR(70) NULL,
  padre_id INT NULL
);
CREATE TABLE IF NOT EXISTS proveedor_proveedor_categoria (
  proveedor_id INT NOT NULL,
  proveedor_categoria_id INT NOT NULL,
  adicionales TEXT NULL,
  PRIMARY KEY (proveedor_id, proveedor_categoria_id)
);
CREATE TABLE IF NOT EXISTS proveedor_cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(60) NULL,
  tipo VARCHAR(60) NULL,
  banco VARCHAR(60) NULL,
  cbu VARCHAR(30) NULL,
  cuit VARCHAR(30) NULL,
  proveedor_id INT NULL
);
CREATE TABLE IF NOT EXISTS proveedor_moneda (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  proveedor_id INT NULL,
  moneda_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_prov (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  importe DECIMAL(18,2) NULL,
  fecha DATE NULL,
  apagar DECIMAL(18,2) NULL,
  cotizacion DECIMAL(18,4) NULL,
  deposito TINYINT(1) NULL,
  anulado TINYINT(1) NULL,
  orden_pago_id INT NULL,
  forma_pago_id INT NULL,
  proceso_id INT NULL,
  apagar_moneda_id INT NULL,
  conciliado TINYINT(1) NULL,
  libro_diario_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_prov_cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_referencia VARCHAR(30) NULL,
  fechahora DATETIME NULL,
  pago_prov_id INT NULL,
  entidad_cuenta_id INT NULL,
  banco_sucursal_cuenta_id INT NULL,
  usuario_id INT NULL,
  pago_cuenta_id INT NULL
);
CREATE TABLE IF NOT EXISTS pago_prov_tarjeta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  pago_prov_id INT NULL,
  tarjeta_plastico_id INT NULL,
  cupon VARCHAR(30) NULL,
  cuotas INT NULL
);
CREATE TABLE IF NOT EXISTS retencion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(100) NULL,
  tipo VARCHAR(50) NULL,
  tributo VARCHAR(50) NULL,
  porc_inscripto DECIMAL(18,4) NULL,
  porc_noinscripto DECIMAL(18,4) NULL,
  minimo_inscripto DECIMAL(18,2) NULL,
  minimo_noinscripto DECIMAL(18,2) NULL,
  provincia_id INT NULL,
  empresa_id INT NULL
);
CREATE TABLE IF NOT EXISTS percepcion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  codigo VARCHAR(30) NULL,
  iibb VARCHAR(30) NULL,
  impuesto_id INT NULL,
  rubro_id INT NULL,
  provincia_id INT NULL
);
CREATE TABLE IF NOT EXISTS entidad_retencion_percepcion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  retencion_id INT NULL,
  entidad_id INT NULL,
  alta DATETIME NULL,
  baja DATETIME NULL,
  percepcion_id INT NULL
);
CREATE TABLE IF NOT EXISTS gasto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha DATE NULL,
  tipo VARCHAR(50) NULL,
  comprobante VARCHAR(30) NULL,
  descripcion VARCHAR(100) NULL,
  anulado TINYINT(1) NULL,
  vencimiento DATE NULL,
  recordatorio INT NULL,
  conciliado TINYINT(1) NULL,
  proveedor_id INT NULL,
  proceso_id INT NULL
);
CREATE TABLE IF NOT EXISTS gasto_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  gasto_id INT NULL,
  cantidad INT NULL,
  descripcion VARCHAR(100) NULL,
  importe DECIMAL(18,2) NULL,
  iva DECIMAL(18,2) NULL,
  sucursal_id INT NULL,
  gasto_tipo_id INT NULL,
  impuesto_id INT NULL,
  moneda_id INT NULL,
  vto DATE NULL,
  libro_diario_id INT NULL
);
CREATE TABLE IF NOT EXISTS gasto_tipo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  tipo VARCHAR(50) NULL,
  cuenta_id INT NULL,
  baja TINYINT(1) NULL
);
CREATE TABLE IF NOT EXISTS prestamo_linea (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  prestamo_id INT NULL,
  forma_pago_id INT NULL,
  importe DECIMAL(18,2) NULL
);
CREATE TABLE IF NOT EXISTS forma_pago_combinacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  convenio_id INT NULL,
  tarjeta_promocion_id INT NULL
);

-- ===== end treasury


-- ===== accounting: journal, ledgers, VAT book, accounts, loans, commissions

-- Keys that the code reads back through LastInsertedId are AUTO_INCREMENT, also where the caller
-- gives the key (an explicit value comes back as given). Columns bound as MySqlDbType.Enum whose
-- values the code does not name are VARCHAR.

-- The journal's amounts, flags and ids are NOT NULL DEFAULT 0: its queries add and compare them in
-- SQL, and dbTABLAS writes a 0 as NULL where a column allows NULL.
CREATE TABLE IF NOT EXISTS libro_diario (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cuota INT NOT NULL DEFAULT 0,
  cuotas INT NOT NULL DEFAULT 0,
  debe DECIMAL(15,4) NOT NULL DEFAULT 0,
  haber DECIMAL(15,4) NOT NULL DEFAULT 0,
  conciliado TINYINT(1) NOT NULL DEFAULT 0,
  vencimiento DATETIME NULL,
  reg_real TINYINT(1) NOT NULL DEFAULT 1,
  comprobante VARCHAR(60) NOT NULL DEFAULT '',
  cuenta_id INT NOT NULL DEFAULT 0,
  proceso_id INT NOT NULL DEFAULT 0,
  sucursal_id INT NOT NULL DEFAULT 0,
  entidad_id INT NOT NULL DEFAULT 0,
  moneda_id INT NOT NULL DEFAULT 0,
  adicionales TEXT NULL,
  KEY (cuenta_id), KEY (proceso_id), KEY (entidad_id), KEY (comprobante)
);

CREATE TABLE IF NOT EXISTS asiento_linea (
  id SMALLINT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  asiento_id MEDIUMINT UNSIGNED NULL,
  orden SMALLINT UNSIGNED NULL,
  imputa VARCHAR(20) NULL,
  cuenta_id INT UNSIGNED NULL,
  entidad_id INT UNSIGNED NULL,
  moneda_id MEDIUMINT UNSIGNED NULL
);

CREATE TABLE IF NOT EXISTS centro_costo (
  entidad_id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(80) NULL,
  descripcion VARCHAR(250) NULL
);

CREATE TABLE IF NOT EXISTS libro_iva (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  empresa_id INT NULL,
  periodo DATE NULL
);

CREATE TABLE IF NOT EXISTS libro_iva_linea (
  libro_diario_id INT UNSIGNED NOT NULL PRIMARY KEY,
  fechahora DATETIME NULL,
  conciliado TINYINT(1) NULL DEFAULT 0,
  excluir TINYINT(1) NULL DEFAULT 0,
  libro_iva_id INT UNSIGNED NULL,
  usuario_id INT UNSIGNED NULL
);

-- Bank expenses: the VAT purchase list checks whether a process has one.
CREATE TABLE IF NOT EXISTS banco_gasto (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  proceso_id INT NULL,
  KEY (proceso_id)
);

CREATE TABLE IF NOT EXISTS entidad_cuenta (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(60) NULL,
  tipo VARCHAR(20) NULL,
  banco VARCHAR(60) NULL,
  cbu VARCHAR(30) NULL,
  cuit VARCHAR(13) NULL,
  entidad_id INT UNSIGNED NULL
);

CREATE TABLE IF NOT EXISTS entidad_caracteristica (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  entidad_id INT UNSIGNED NULL,
  caracteristica_id MEDIUMINT UNSIGNED NULL,
  inicio DATETIME NULL,
  fin DATETIME NULL,
  usuario_inicio_id INT NULL,
  usuario_fin_id INT NULL
);

CREATE TABLE IF NOT EXISTS bienes_uso (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  bien_uso_mejora_id INT UNSIGNED NULL,
  fechaalta DATETIME NULL,
  nro_serie VARCHAR(20) NULL,
  descripcion VARCHAR(150) NULL,
  valor_nuevo DECIMAL(12,2) NULL,
  vida_util INT NULL,
  amortizacion DECIMAL(12,2) NULL,
  fechabaja DATE NULL,
  rubro_id MEDIUMINT UNSIGNED NULL,
  proceso_id INT UNSIGNED NULL
);

CREATE TABLE IF NOT EXISTS prestamo (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nro_prestamo VARCHAR(20) NULL,
  fecha DATE NULL,
  vencimiento DATE NULL,
  cuotas SMALLINT UNSIGNED NULL,
  interes DECIMAL(7,2) NULL,
  tipo VARCHAR(20) NULL,
  sucursal_id MEDIUMINT UNSIGNED NULL,
  proceso_id INT UNSIGNED NULL,
  proceso_recibido_id INT UNSIGNED NULL,
  entidad_id INT UNSIGNED NULL
);

CREATE TABLE IF NOT EXISTS dato_crediticio (
  entidad_id INT NOT NULL PRIMARY KEY,
  habita_desde DATETIME NULL,
  estado_propiedad VARCHAR(60) NULL,
  propietario VARCHAR(100) NULL,
  pago_propiedad VARCHAR(60) NULL,
  fecha_fin DATETIME NULL,
  relacion_laboral VARCHAR(60) NULL,
  jubilado_caja VARCHAR(60) NULL,
  nro_beneficiario INT NULL,
  ingresos DECIMAL(12,2) NULL,
  ingresos_demostrables DECIMAL(12,2) NULL,
  otros_ingresos DECIMAL(12,2) NULL,
  tipopropiedad VARCHAR(60) NULL,
  tipo_propietario VARCHAR(60) NULL,
  domicilio_propiedad VARCHAR(150) NULL,
  domicilio_propiedad2 VARCHAR(150) NULL,
  valor_propiedad DECIMAL(12,2) NULL,
  valor_propiedad2 DECIMAL(12,2) NULL,
  renta_mensual DECIMAL(12,2) NULL,
  renta_mensual2 DECIMAL(12,2) NULL,
  gravamen DECIMAL(12,2) NULL,
  gravamen2 DECIMAL(12,2) NULL,
  ayn_acreedor_hipotecario VARCHAR(100) NULL,
  rodado_marca VARCHAR(60) NULL,
  rodado_modelo VARCHAR(60) NULL,
  patente VARCHAR(20) NULL,
  valor DECIMAL(12,2) NULL,
  tipo_propietario_rodado VARCHAR(60) NULL,
  referenciascomerciales TEXT NULL,
  autoriza_referencia TINYINT(1) NULL DEFAULT 0,
  lugar_trabajo VARCHAR(150) NULL,
  fecha_ingreso DATETIME NULL,
  observaciones TEXT NULL,
  adicionales TEXT NULL
);

CREATE TABLE IF NOT EXISTS ayuda_economica_tipo (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  cuota_min INT NULL,
  cuota_max INT NULL,
  gastos_fijo DECIMAL(12,2) NULL,
  gastos_porc DECIMAL(7,2) NULL,
  tasa_interes DECIMAL(7,2) NULL,
  tasa_minima DECIMAL(7,2) NULL,
  tasa_maxima DECIMAL(7,2) NULL,
  capital_minimo DECIMAL(12,2) NULL,
  capital_maximo DECIMAL(12,2) NULL,
  margen DECIMAL(7,2) NULL,
  vigencia DATETIME NULL,
  edad_maxima INT NULL,
  punitorio DECIMAL(7,2) NULL,
  punitorio_quita_max DECIMAL(7,2) NULL,
  dia_vencimiento INT NULL,
  orden INT NULL,
  gasto_cuota_fijo DECIMAL(12,2) NULL,
  gasto_cuota_porc DECIMAL(7,2) NULL,
  impuesto_id INT NULL,
  cuenta_capital_id INT NULL,
  cuenta_interes_id INT NULL,
  cuenta_iva_id INT NULL,
  cuenta_punitorio_id INT NULL,
  cuenta_iva_punitorio_id INT NULL,
  cuenta_gasto_cuota_fijo_id INT NULL,
  cuenta_gasto_cuota_porc_id INT NULL,
  cuenta_iva_gastos_cuota_id INT NULL
);

CREATE TABLE IF NOT EXISTS ayuda_economica (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  cupo_historico_id INT NULL,
  proceso_id INT NULL,
  proceso_anula_id INT NULL
);

CREATE TABLE IF NOT EXISTS ayuda_renovacion (
  ayuda_economica_id INT UNSIGNED NOT NULL PRIMARY KEY,
  quita DECIMAL(10,2) NULL,
  gastos DECIMAL(10,2) NULL,
  recibo_id INT NULL
);

CREATE TABLE IF NOT EXISTS ayuda_renovacion_linea (
  ayuda_economica_id INT UNSIGNED NOT NULL,
  libro_diario_id INT UNSIGNED NOT NULL,
  importe DECIMAL(10,2) NULL,
  PRIMARY KEY (ayuda_economica_id, libro_diario_id)
);

CREATE TABLE IF NOT EXISTS ayuda_cancela_ter (
  ayuda_economica_id INT NOT NULL,
  cancela_ter_id INT NOT NULL,
  monto DECIMAL(10,2) NULL,
  libera_cupo DECIMAL(10,2) NULL,
  entidad_id INT NULL,
  pago_id INT NULL,
  PRIMARY KEY (ayuda_economica_id, cancela_ter_id)
);

CREATE TABLE IF NOT EXISTS convenio (
  entidad_id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL,
  alta_convenio DATETIME NULL,
  baja_convenio DATETIME NULL,
  comision DECIMAL(7,2) NULL,
  tipo_comprobante VARCHAR(20) NULL,
  cuenta_id INT NULL,
  centro_costo_id INT NULL,
  tienetelefono TINYINT(1) NOT NULL DEFAULT 0,
  tienemail TINYINT(1) NOT NULL DEFAULT 0,
  tieneanio TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS cupo_historico (
  id INT UNSIGNED NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fechahora DATETIME NULL,
  cupo_ley DECIMAL(10,2) NULL,
  utilizado DECIMAL(10,2) NULL,
  html_ecom TEXT NULL,
  entidad_id INT NULL
);

CREATE TABLE IF NOT EXISTS comision (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(60) NULL,
  periodo ENUM('DIARIO','SEMANAL','QUINCENAL','MENSUAL') NULL,
  fijo DECIMAL(12,2) NULL DEFAULT 0,
  porcentaje DECIMAL(10,2) NULL DEFAULT 0,
  cuenta_id INT NULL,
  proceso_cat_id INT NULL,
  fecha_vigencia DATE NULL,
  tipo VARCHAR(20) NULL,
  fecha_hasta_vigencia DATE NULL
);

CREATE TABLE IF NOT EXISTS comision_condicion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(100) NULL,
  tipo VARCHAR(40) NULL,
  limite_inf DECIMAL(12,2) NULL,
  limite_sup DECIMAL(12,2) NULL,
  sucursal_id INT NULL,
  producto_id INT NULL,
  rubro_id INT NULL,
  marca_id INT NULL,
  cliente_categoria_id INT NULL,
  cuotas INT NULL,
  objetivo DECIMAL(12,2) NULL
);

CREATE TABLE IF NOT EXISTS comision_comision_condicion (
  comision_condicion_id INT NOT NULL,
  comision_id INT NOT NULL,
  orden INT NULL,
  PRIMARY KEY (comision_condicion_id, comision_id)
);

CREATE TABLE IF NOT EXISTS comision_devengada (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  fecha DATETIME NULL,
  importe DECIMAL(12,2) NULL,
  total_calculo DECIMAL(12,2) NULL,
  comision_id INT NULL,
  rubro_id INT NULL,
  servicio_id INT NULL,
  usuario_id INT NULL,
  proceso_id INT NULL,
  devengado_proceso_id INT NULL
);

CREATE TABLE IF NOT EXISTS comision_forma_pago (
  comision_id SMALLINT UNSIGNED NOT NULL,
  forma_pago_id INT UNSIGNED NOT NULL,
  PRIMARY KEY (comision_id, forma_pago_id)
);

CREATE TABLE IF NOT EXISTS comision_marca (
  comision_id SMALLINT UNSIGNED NOT NULL,
  marca_id INT UNSIGNED NOT NULL,
  PRIMARY KEY (comision_id, marca_id)
);

CREATE TABLE IF NOT EXISTS comision_producto (
  comision_id SMALLINT UNSIGNED NOT NULL,
  producto_id INT UNSIGNED NOT NULL,
  PRIMARY KEY (comision_id, producto_id)
);

CREATE TABLE IF NOT EXISTS comision_rubro (
  rubro_id MEDIUMINT UNSIGNED NOT NULL,
  comision_id SMALLINT UNSIGNED NOT NULL,
  PRIMARY KEY (rubro_id, comision_id)
);

CREATE TABLE IF NOT EXISTS comision_sucursal (
  comision_id SMALLINT UNSIGNED NOT NULL,
  sucursal_id MEDIUMINT UNSIGNED NOT NULL,
  PRIMARY KEY (comision_id, sucursal_id)
);

CREATE TABLE IF NOT EXISTS comision_servicio (
  comision_id INT NOT NULL,
  servicio_id INT NOT NULL,
  PRIMARY KEY (comision_id, servicio_id)
);

CREATE TABLE IF NOT EXISTS comision_lista_precio (
  comision_id INT NOT NULL,
  lista_precio_id INT NOT NULL,
  PRIMARY KEY (comision_id, lista_precio_id)
);

CREATE TABLE IF NOT EXISTS comision_cliente_categoria (
  comision_id INT NOT NULL,
  cliente_categoria_id INT NOT NULL,
  PRIMARY KEY (comision_id, cliente_categoria_id)
);

CREATE TABLE IF NOT EXISTS usuario_comision (
  usuario_id INT NOT NULL,
  comision_id INT NOT NULL,
  PRIMARY KEY (usuario_id, comision_id)
);

-- spCotizar(moneda, importe): the amount in pesos at the currency's latest rate in
-- moneda_historico; an amount with no rate stays as it is.
DELIMITER //
CREATE OR REPLACE FUNCTION spCotizar(p_moneda_id INT, p_importe DECIMAL(20,4)) RETURNS DECIMAL(20,4)
  READS SQL DATA
BEGIN
  RETURN p_importe * IFNULL((SELECT cotizacion FROM moneda_historico WHERE moneda_id = p_moneda_id ORDER BY fechahora DESC LIMIT 1), 1);
END //
DELIMITER ;


-- ===== end accounting


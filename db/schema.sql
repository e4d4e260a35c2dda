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
  tipo VARCHAR(255) NULL,
  cod_area VARCHAR(255) NULL,
  numero VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS marca (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL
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
  moneda_depende_id INT NULL
);

CREATE TABLE IF NOT EXISTS cuenta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  madre_id INT NULL,
  imputable TINYINT(1) NOT NULL DEFAULT 0,
  moneda_id INT NULL,
  tipo VARCHAR(255) NULL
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
  cuenta_id INT NULL
);

CREATE TABLE IF NOT EXISTS tarjeta (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  tipo VARCHAR(255) NULL
);

CREATE TABLE IF NOT EXISTS servicio (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  descripcion VARCHAR(255) NULL,
  cuenta_id INT NULL
);

CREATE TABLE IF NOT EXISTS cliente_categoria (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  categoria VARCHAR(255) NULL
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
  nombre VARCHAR(255) NULL,
  sucursal_id INT NULL
);

CREATE TABLE IF NOT EXISTS caja_operacion (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  caja_id INT NULL,
  usuario_id INT NULL,
  apertura DATETIME NULL,
  cierre DATETIME NULL
);

CREATE TABLE IF NOT EXISTS contrato (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  numero VARCHAR(255) NULL,
  cliente_id INT NULL,
  fecha DATETIME NULL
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
  fecha DATETIME NULL,
  vencimiento DATETIME NULL,
  pertenece VARCHAR(255) NULL,
  banco_sucursal_cuenta_id INT NULL,
  tarjeta_liquidacion_id INT NULL
);

CREATE TABLE IF NOT EXISTS empresa (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  nombre VARCHAR(255) NULL,
  entidad_id INT NULL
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
  observacion TEXT NULL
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
  ltj VARCHAR(255) NULL,
  mem VARCHAR(255) NULL,
  user_id INT NULL,
  adicionales TEXT NULL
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
  baja TINYINT(1) NOT NULL DEFAULT 0
);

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
  equipo_estado_id INT NULL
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



-- ===== end stock


-- ===== sales: invoices, delivery notes, orders, fiscal lots, contracts, bookings



-- ===== end sales


-- ===== treasury: banks, cheques, cards, payments, gift cards, suppliers, expenses



-- ===== end treasury


-- ===== accounting: journal, ledgers, VAT book, accounts, loans, commissions



-- ===== end accounting


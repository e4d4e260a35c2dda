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
  fecha DATETIME NULL,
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
  modo_cotizacion TINYINT(1) NULL,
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
  factura_id INT NULL,
  moneda_id INT NULL,
  importe DECIMAL(18,4) NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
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
  factura_linea_id INT NULL,
  moneda_id INT NULL,
  conciliado TINYINT(1) NULL,
  importe DECIMAL(18,4) NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura_linea_remito_linea (
  factura_linea_id INT NULL,
  remito_linea_id INT NULL,
  cantidad DECIMAL(18,4) NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS factura_pendiente (
  factura_linea_id INT NOT NULL,
  producto_id INT NULL,
  pendiente TINYINT(1) NULL,
  cantidad DECIMAL(18,4) NULL,
  id INT NULL,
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
  forma_pago_id INT NULL,
  sucursal_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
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
CREATE TABLE IF NOT EXISTS modelo_imp_fiscal (
  id INT NOT NULL AUTO_INCREMENT,
  modelo VARCHAR(255) NULL,
  marca VARCHAR(255) NULL,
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
  fechahora DATETIME NULL,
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
  orden_id INT NULL,
  costo_material_id INT NULL,
  importe DECIMAL(18,4) NULL,
  cliente TINYINT(1) NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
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
  orden_entrega_retiro_id INT NULL,
  orden_entrega_linea_id INT NULL,
  cantidad_entregada DECIMAL(18,4) NULL,
  remito_linea_id INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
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
  factura_id INT NULL,
  impuesto_id INT NULL,
  importe DECIMAL(18,4) NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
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
  fecha_entrega DATETIME NULL,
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
  pto_vta_id INT NULL,
  marca VARCHAR(255) NULL,
  modelo INT NULL,
  baudios INT NULL,
  transporte VARCHAR(255) NULL,
  puerto INT NULL,
  id INT NOT NULL AUTO_INCREMENT,
  PRIMARY KEY (id)
);
CREATE TABLE IF NOT EXISTS recibo (
  id INT NOT NULL AUTO_INCREMENT,
  nro_recibo VARCHAR(255) NULL,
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
  respuesta VARCHAR(255) NULL,
  adicionales VARCHAR(255) NULL,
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



-- ===== end treasury


-- ===== accounting: journal, ledgers, VAT book, accounts, loans, commissions



-- ===== end accounting


-- Test data: the ERP user with which the tests activate their station (password Clave-Prueba).
USE erp;
INSERT INTO sf_guard_user (username, algorithm, password, is_active, first_name, last_name)
VALUES ('prueba', 'md5', MD5(LOWER('Clave-Prueba')), 1, 'Usuario', 'Prueba');
-- The base currency, the peso (id 1), so that a currency a test adds never takes its id.
INSERT INTO moneda (id, nombre, simbolo, cotizacion) VALUES (1, 'PESO', '$', 1);

-- Esquema de la base central Parkingestion (en SQL Server en producción; aquí en MariaDB, a la que
-- llega el T-SQL del programa a través del sustituto de stubs/sqlserver). Solo las columnas que usa
-- src/Program.vb. Las tres vista_ se dejan como tablas: sus definiciones no forman parte del programa.
DROP DATABASE IF EXISTS Parkingestion;
CREATE DATABASE Parkingestion CHARACTER SET utf8mb4;
USE Parkingestion;

CREATE TABLE parking (
  idparking INT PRIMARY KEY, nombre VARCHAR(100) NOT NULL, activo TINYINT(1) NOT NULL,
  connectionstring2 VARCHAR(255) NULL, equipos VARCHAR(50) NULL, ip VARCHAR(50) NULL,
  bbdd_user VARCHAR(50) NULL, bbdd_pass VARCHAR(50) NULL, imasdtres_id INT NULL, equinsa_codins VARCHAR(20) NULL);

CREATE TABLE gstr_prctj (idparking INT PRIMARY KEY, porcentaje DOUBLE NOT NULL, recibo TINYINT(1) NOT NULL);

CREATE TABLE historico_facturado (
  idparking INT NOT NULL, dia DATE NOT NULL, total INT, rotacion INT, abonado_reserva INT,
  facturado DOUBLE, fabonado DOUBLE, freservas DOUBLE, fcaja DOUBLE, fbanco DOUBLE,
  cbabonado DOUBLE, retiradas DOUBLE, frotacionapps DOUBLE, PRIMARY KEY (idparking, dia));

CREATE TABLE gestoria_facturas (
  ge_id_parking INT, ge_id_pa VARCHAR(50), ge_id_operacion BIGINT, ge_fecha DATETIME,
  ge_factura VARCHAR(100), ge_cliente VARCHAR(255), ge_nif VARCHAR(50), ge_cp VARCHAR(50),
  ge_forma_pago VARCHAR(50), ge_datafono DECIMAL(18,2), ge_caja DECIMAL(18,2), ge_total DECIMAL(18,2));

CREATE TABLE gestoria LIKE gestoria_facturas;

CREATE TABLE exit_operacion (idoperacion INT PRIMARY KEY, idparking INT NOT NULL, fecha DATETIME NOT NULL);

CREATE TABLE exit_transaccion (
  idtransaccion INT PRIMARY KEY, idoperaciones INT NOT NULL, fecha DATETIME NOT NULL,
  importe DECIMAL(18,2) NOT NULL, tarjeta TINYINT(1) NOT NULL, pendiente TINYINT(1) NOT NULL,
  banco TINYINT(1) NOT NULL, concepto VARCHAR(50) NOT NULL);

CREATE TABLE exit_tickets (idticket INT PRIMARY KEY, idtransaccion INT NOT NULL);

CREATE TABLE conceptos (nombre VARCHAR(50) PRIMARY KEY, gasto TINYINT(1) NOT NULL);

CREATE TABLE vista_reservas_final (
  empresa VARCHAR(50), idparking INT, fecha_correo DATETIME, salida DATETIME,
  Importe DECIMAL(18,2), anulada DATETIME NULL);

CREATE TABLE vista_facturas (
  parking INT, idoperacion BIGINT, idcliente INT NULL, Factura VARCHAR(100), fecha_factura DATETIME,
  importe DECIMAL(18,2) NULL, tarjeta INT NULL, tipo_pago VARCHAR(50) NULL, `Nombre cliente` VARCHAR(255),
  `NIF/CIF` VARCHAR(50), `Código postal cliente` VARCHAR(50) NULL);

CREATE TABLE vista_recolectar_datos_total (
  idparking INT, idoperacion BIGINT, fecha_hora DATETIME, factura VARCHAR(100) NULL,
  `Importe de facturas` DECIMAL(18,2), `Nombre cliente` VARCHAR(255), `NIF/CIF` VARCHAR(50),
  `Código postal cliente` VARCHAR(50), tipo_pago VARCHAR(50), `Importe datafono sin facturas` DECIMAL(18,2),
  `Importe sin datafono ni facturas` DECIMAL(18,2), importe_tratado DECIMAL(18,2));

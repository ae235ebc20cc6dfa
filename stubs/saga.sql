-- Sustituto de la base saga de Equinsa (SQL Server <ip>\SAGA en cada parking), en MariaDB y
-- alcanzada a través del sustituto de SQL Server. Solo las tablas y columnas que consulta src/Program.vb.
DROP DATABASE IF EXISTS saga;
CREATE DATABASE saga CHARACTER SET utf8mb4;
USE saga;
CREATE TABLE cob (codins INT, cod INT, fechor DATETIME, codforpag INT, mos VARCHAR(100), codcliaso INT NULL,
  codfac INT NULL, imptot DECIMAL(18,2), solcop TINYINT(1), PRIMARY KEY (codins, cod));
CREATE TABLE detcob (codins INT, codcob INT, codgrupro INT, imptot DECIMAL(18,2));
CREATE TABLE grupro (cod INT PRIMARY KEY, des VARCHAR(100), codtipsop INT);
CREATE TABLE cli (cod INT PRIMARY KEY, nom VARCHAR(255), nif VARCHAR(50) NULL, codpos VARCHAR(10));
CREATE TABLE opecaj (codtipopecaj INT, con VARCHAR(255), fechor DATETIME, imptot DECIMAL(18,2));
CREATE TABLE entsal (codgrupro INT, fechor DATETIME, imp DECIMAL(18,2));

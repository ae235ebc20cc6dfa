-- Sustituto de la base MySQL parkapp de MisParkings (cadena misparkings de src/App.config), en MariaDB.
-- Solo las tablas y columnas que consulta src/Program.vb.
DROP DATABASE IF EXISTS parkapp;
CREATE DATABASE parkapp CHARACTER SET utf8mb4;
USE parkapp;
CREATE TABLE parkings (id INT PRIMARY KEY, name VARCHAR(100));
CREATE TABLE complete_bookings (id INT PRIMARY KEY, id_parking INT, id_operator INT NULL, operator VARCHAR(50) NULL,
  start_datetime DATETIME, end_datetime DATETIME, final_price DECIMAL(18,2), id_booking_state INT);
CREATE TABLE access_operations (id INT PRIMARY KEY, start_datetime DATETIME, end_datetime DATETIME, price DECIMAL(18,2) NULL,
  id_booking INT NULL);
CREATE TABLE access (id INT PRIMARY KEY, id_access_operation INT, id_parking INT, id_access_direction INT);
CREATE TABLE access_credentials (id_access INT, number VARCHAR(20), type VARCHAR(20));
CREATE TABLE access_extra_fields (id_access INT, field_name VARCHAR(50), value VARCHAR(50));

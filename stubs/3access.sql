-- Sustituto de la base MySQL 3access de ImasDtres (una por parking, en su ip), en MariaDB.
-- Solo las tablas y columnas que consulta src/Program.vb; los nombres conservan sus mayúsculas.
DROP DATABASE IF EXISTS `3access`;
CREATE DATABASE `3access` CHARACTER SET utf8mb4;
USE `3access`;
CREATE TABLE payment (pa_id INT PRIMARY KEY, pa_amount DECIMAL(18,2), pa_method INT, pa_dateTime DATETIME,
  pa_cancelled TINYINT(1), pa_refunded TINYINT(1));
CREATE TABLE payment_product (ppr_pa_id INT, ppr_pr_cost DECIMAL(18,2), ppr_pr_desc VARCHAR(255));
CREATE TABLE cashTransaction (ct_te_id INT, ct_amount DECIMAL(18,2), ct_type INT, ct_dateTime DATETIME, ct_comment VARCHAR(255));
CREATE TABLE terminal (te_id INT PRIMARY KEY, te_type INT);
CREATE TABLE access (ass_id INT PRIMARY KEY, ass_cr_id INT NULL, ass_direction INT, ass_datetime DATETIME);
CREATE TABLE client (cl_id INT PRIMARY KEY, cl_name VARCHAR(100), cl_surname VARCHAR(100), cl_fiscalId VARCHAR(50) NULL,
  cl_addr_pcode VARCHAR(10) NULL);
CREATE TABLE invoice (in_id INT PRIMARY KEY, in_type INT, in_dateTime DATETIME, in_number INT NULL, in_id_reference INT NULL,
  in_number_print VARCHAR(50) NULL, in_cl_id INT NULL, in_pa_Id INT NULL, in_pa_method INT, in_isPrinted TINYINT(1),
  in_pa_amount DECIMAL(18,2), in_isPaid TINYINT(1));

-- Novophar's FoxPro tables, as the Novophar ODBC web service stand-in reads them.
CREATE DATABASE novophar;
USE novophar;
CREATE TABLE historico (ORDHIS INT, ARTHIS VARCHAR(13), FECHHIS DATETIME, CLIHIS INT, VENDHIS VARCHAR(10), CANTHIS INT, PVPHIS DECIMAL(12,2), MODOHIS CHAR(1));
CREATE TABLE clientes (CODCLI INT PRIMARY KEY, FIDECLI VARCHAR(30));
CREATE TABLE articulos (CODIGO VARCHAR(13) PRIMARY KEY, NOMBRE VARCHAR(200));
CREATE USER 'novophar'@'127.0.0.1' IDENTIFIED BY 'clave';
CREATE USER 'novophar'@'localhost' IDENTIFIED BY 'clave';
GRANT ALL ON novophar.* TO 'novophar'@'127.0.0.1';
GRANT ALL ON novophar.* TO 'novophar'@'localhost';

-- Farmanager (MySQL): the tables and columns the program's queries read.
CREATE DATABASE farmanager;
USE farmanager;
CREATE TABLE ges301 (idoperacion INT PRIMARY KEY, idcliente INT, tfechahora DATETIME, idempleado INT, bimporte DECIMAL(12,2));
CREATE TABLE ges302 (idoperacion INT, idarticulo INT, carticulo VARCHAR(20), cnombre VARCHAR(200), iunidades INT, bpvp DECIMAL(12,2), bdtolinea DECIMAL(12,2), bimporte DECIMAL(12,2));
CREATE TABLE ges051 (idcliente INT PRIMARY KEY, cnumafili VARCHAR(30));
CREATE TABLE ges101 (idarticulo INT PRIMARY KEY, cnombre VARCHAR(200), bpvp1 DECIMAL(12,2), bpvp2 DECIMAL(12,2), bpvp3 DECIMAL(12,2), bpvp4 DECIMAL(12,2), bpmf DECIMAL(12,2));
CREATE TABLE ges103 (idarticulo INT, ccodigo VARCHAR(20));
CREATE TABLE ges106 (idarticulo INT, ccodigo VARCHAR(20), istock INT);
CREATE USER 'farmanager'@'127.0.0.1' IDENTIFIED BY 'clave';
CREATE USER 'farmanager'@'localhost' IDENTIFIED BY 'clave';
GRANT ALL ON farmanager.* TO 'farmanager'@'127.0.0.1';
GRANT ALL ON farmanager.* TO 'farmanager'@'localhost';

-- Unycop's Access files, one database for each ODBC data source (Ventas, Clientes, Farmacos, Tablas):
-- the tables and columns the program's queries read. Amounts are in cents, as the program divides
-- them by 100. The Unycop ODBC proxy logs in with its own account.
CREATE DATABASE Ventas;
CREATE TABLE Ventas.Ventas (Id_Venta INT PRIMARY KEY, Fecha DATETIME, Vendedor VARCHAR(10), Cliente INT, NPuesto VARCHAR(20), Importe INT, Tipo INT);
CREATE TABLE Ventas.Lineas_Venta (Id_Venta INT, Id_Farmaco INT, Cantidad INT, PVP INT, Importe INT, DescLin INT);
CREATE DATABASE Clientes;
CREATE TABLE Clientes.Clientes (Id_Cliente INT PRIMARY KEY, Clave VARCHAR(30), Profesion VARCHAR(30), Correo VARCHAR(60), Seg_Social VARCHAR(30));
CREATE DATABASE Farmacos;
CREATE TABLE Farmacos.Farmacos (Id_Farmaco INT PRIMARY KEY, Denominacion VARCHAR(200), Existencias INT, Stock INT, PVP INT, PVF INT, PCMedio INT, PC_U_Entrada INT);
CREATE DATABASE Tablas;
CREATE TABLE Tablas.Codigo_Barra (Id_Farmaco INT, Cod_Barra VARCHAR(20));
CREATE USER 'unycop'@'127.0.0.1' IDENTIFIED BY 'clave';
CREATE USER 'unycop'@'localhost' IDENTIFIED BY 'clave';
GRANT ALL ON Ventas.* TO 'unycop'@'127.0.0.1';
GRANT ALL ON Clientes.* TO 'unycop'@'127.0.0.1';
GRANT ALL ON Farmacos.* TO 'unycop'@'127.0.0.1';
GRANT ALL ON Tablas.* TO 'unycop'@'127.0.0.1';
GRANT ALL ON Ventas.* TO 'unycop'@'localhost';
GRANT ALL ON Clientes.* TO 'unycop'@'localhost';
GRANT ALL ON Farmacos.* TO 'unycop'@'localhost';
GRANT ALL ON Tablas.* TO 'unycop'@'localhost';

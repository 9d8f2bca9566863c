-- The SQL Server databases (Farmatic, Next and Consejo) that the SQL Server stand-in runs on MariaDB:
-- the tables and columns the program's queries read. The stand-in logs in with the program's user.
CREATE DATABASE Farmatic;
USE Farmatic;
CREATE TABLE Venta (IdVenta INT PRIMARY KEY, XClie_IdCliente INT, FechaHora DATETIME, XVend_IdVendedor VARCHAR(10), Maquina VARCHAR(20), TotalVenta DECIMAL(12,2));
CREATE TABLE LineaVenta (IdVenta INT, IdNLinea INT, Codigo VARCHAR(13), Descripcion VARCHAR(200), Cantidad INT, PVP DECIMAL(12,2), ImporteBruto DECIMAL(12,2), DescuentoLinea DECIMAL(12,2), DescuentoOpera DECIMAL(12,2), ImporteNeto DECIMAL(12,2), TipoLinea CHAR(1), RecetaPendiente CHAR(1));
CREATE TABLE Cliente (IdCliente INT PRIMARY KEY, FIS_FAX VARCHAR(30));
CREATE TABLE Articu (IdArticu VARCHAR(13) PRIMARY KEY, Descripcion VARCHAR(200), PVP DECIMAL(12,2), PUC DECIMAL(12,2), StockActual INT, StockMaximo INT, StockMinimo INT);
CREATE TABLE Sinonimo (IdArticu VARCHAR(13), Sinonimo VARCHAR(20));

CREATE DATABASE Next;
USE Next;
CREATE TABLE Ventas (IdVenta INT PRIMARY KEY, IdCliente INT, Fecha DATETIME, IdVendedor VARCHAR(10), NPuesto VARCHAR(20), Importe DECIMAL(12,2), Descuento DECIMAL(12,2), TotalPvp DECIMAL(12,2));
CREATE TABLE LineasVenta (IdVenta INT, IdLineaVenta INT, idArticulo INT, Denominacion VARCHAR(200), Cantidad INT, PVP DECIMAL(12,2), Importe DECIMAL(12,2), DescLin DECIMAL(12,2), Existencias INT, idTipoOpVenta INT);
CREATE TABLE ClientesCodigosIdentFidelizacion (IdCliente INT, Codigo VARCHAR(30));
CREATE TABLE Articulos (IdArticulo INT PRIMARY KEY, Denominacion VARCHAR(200), Pvp DECIMAL(12,2), PrecioCoste DECIMAL(12,2), Existencias INT, Minimo INT, Trabajado INT);
CREATE TABLE CodigoBarrasAuxiliares (IdArticulo INT, CodigoBarrasAuxiliares VARCHAR(20));

CREATE DATABASE Consejo;
USE Consejo;
CREATE TABLE LABOR (Codigo VARCHAR(10) PRIMARY KEY, Nombre VARCHAR(100), Direccion VARCHAR(100), Ciudad VARCHAR(50), Provincia VARCHAR(50), CodigoPostal VARCHAR(10), Telefono VARCHAR(20));
CREATE TABLE Espepara (Codigo VARCHAR(10) PRIMARY KEY, Nombre VARCHAR(100), Presentacion VARCHAR(100), Laboratorio VARCHAR(10), GrupoTerapeutico VARCHAR(20), Aportacion VARCHAR(10), Pactivos VARCHAR(100), Cantidades VARCHAR(100), EFG VARCHAR(5));
CREATE TABLE Acti (Codigo INT PRIMARY KEY, Nombre VARCHAR(100), Formula VARCHAR(100), Peso DECIMAL(12,3), Terato INT);
CREATE TABLE GRUPOS (CodigoGrupo VARCHAR(10) PRIMARY KEY, Tipo VARCHAR(10), Descripcion VARCHAR(100));

CREATE USER 'sa'@'127.0.0.1' IDENTIFIED BY 'clave';
CREATE USER 'sa'@'localhost' IDENTIFIED BY 'clave';
GRANT ALL ON Farmatic.* TO 'sa'@'127.0.0.1';
GRANT ALL ON Next.* TO 'sa'@'127.0.0.1';
GRANT ALL ON Consejo.* TO 'sa'@'127.0.0.1';
GRANT ALL ON Farmatic.* TO 'sa'@'localhost';
GRANT ALL ON Next.* TO 'sa'@'localhost';
GRANT ALL ON Consejo.* TO 'sa'@'localhost';

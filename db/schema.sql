-- The program's two databases in their plainest form, only the tables and columns that the code and
-- its stand-ins use, with the rows a start needs; loaded anew by setup.sh. MariaDB stands in for
-- SQL Server: the DataManager talks to it in sql_mode MSSQL.
SET NAMES utf8mb4;
DROP DATABASE IF EXISTS conf;
DROP DATABASE IF EXISTS data;
DROP DATABASE IF EXISTS dbo;
CREATE DATABASE conf CHARACTER SET utf8mb4;
CREATE DATABASE data CHARACTER SET utf8mb4;
CREATE DATABASE dbo CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS obrivia@'%' IDENTIFIED BY 'obrivia';
GRANT ALL ON conf.* TO obrivia@'%';
GRANT ALL ON data.* TO obrivia@'%';
GRANT ALL ON dbo.* TO obrivia@'%';

USE conf;
-- Each object name's table, key and connection.
CREATE TABLE Objects (ObjectName VARCHAR(100) PRIMARY KEY, Descrip VARCHAR(200), Origin VARCHAR(100) NOT NULL,
  ViewKeys VARCHAR(100) NOT NULL, ConnectionStringId VARCHAR(100) NOT NULL);
INSERT INTO Objects VALUES
  ('SysObject', 'Objetos', 'Objects', 'ObjectName', 'ConfConnectionString'),
  ('sysJobs', 'Tareas', 'Jobs', 'JobName', 'ConfConnectionString'),
  ('sysUser', 'Usuarios', 'AspNetUsers', 'Id', 'ConfConnectionString'),
  ('Empleados', 'Empleados', 'Empleados', 'IdEmpleado', 'DataConnectionString'),
  ('Albaranes', 'Albaranes de venta', 'Albaranes', 'IdAlbaran', 'DataConnectionString');
CREATE TABLE Settings (SettingName VARCHAR(100) PRIMARY KEY, SettingValue VARCHAR(500));
INSERT INTO Settings VALUES ('PushAPIKey', NULL);
CREATE TABLE Jobs (JobName VARCHAR(100) PRIMARY KEY, Enabled TINYINT(1) NOT NULL);
INSERT INTO Jobs VALUES ('sat_notificaciones_push', 0), ('SendPushMessages', 0);
CREATE TABLE AspNetUsers (Id CHAR(36) PRIMARY KEY, RoleId VARCHAR(50), ProfileName VARCHAR(50), Email VARCHAR(256),
  EmailConfirmed TINYINT(1), Name VARCHAR(100), SurName VARCHAR(100), UserName VARCHAR(256) NOT NULL,
  Reference VARCHAR(50), SubReference VARCHAR(50), CultureId VARCHAR(10), PhoneNumberConfirmed TINYINT(1),
  TwoFactorEnabled TINYINT(1), AccessFailedCount INT);
INSERT INTO AspNetUsers (Id, RoleId, ProfileName, Email, UserName, Reference, SubReference, CultureId)
  VALUES ('00000000-0000-0000-0000-000000000001', 'admins', 'default', 'admin@localhost', 'admin', '1', '1', 'es-ES');
-- The report of each object that prints.
CREATE TABLE Objects_Reports (ObjectName VARCHAR(100) NOT NULL, ReportName VARCHAR(100) NOT NULL);
INSERT INTO Objects_Reports VALUES ('Albaranes', 'AlbaranVenta');

USE data;
CREATE TABLE Departamentos (IdDepartamento INT PRIMARY KEY, IdDelegacion INT);
INSERT INTO Departamentos VALUES (1, 1), (2, 2);
CREATE TABLE Empleados (IdEmpleado INT PRIMARY KEY, Nombre VARCHAR(100), Apellidos VARCHAR(100), E_Mail VARCHAR(256),
  IdDepartamento INT);
INSERT INTO Empleados VALUES (1, 'Admin', 'Sistema', 'admin@localhost', 1), (2, 'Ana', 'García', 'Ana.Garcia@localhost', 2),
  (3, 'Luis', 'Pérez', NULL, 2);
CREATE TABLE Almacenes_Empleados (IdEmpleado INT, IdAlmacen INT, PRIMARY KEY (IdEmpleado, IdAlmacen));
CREATE TABLE Albaranes (IdAlbaran INT PRIMARY KEY, Cliente VARCHAR(100));
INSERT INTO Albaranes VALUES (1, 'Cliente uno'), (2, 'Cliente dos');
CREATE TABLE TempAsis_Terminales_Impresoras (IdDoc INT AUTO_INCREMENT PRIMARY KEY, IdTerminal INT, Impresora VARCHAR(200),
  ReportName VARCHAR(100));
CREATE TABLE TempAsis_Temp_Impresoras_Crystal (Impresora VARCHAR(200));
CREATE TABLE Articulos (IdArticulo VARCHAR(50) PRIMARY KEY, Descrip VARCHAR(200));
INSERT INTO Articulos VALUES ('M1', 'Carretilla elevadora 1');
CREATE TABLE Articulos_Maquinas (IdArticulo VARCHAR(50) PRIMARY KEY, IdTipoMaquina INT, IdSubtipoMaq INT);
INSERT INTO Articulos_Maquinas VALUES ('M1', 2, 1);
CREATE TABLE PDA_Sesiones (IdDocSesion INT AUTO_INCREMENT PRIMARY KEY, IdAplicacion VARCHAR(50), IdEmpleado INT,
  IdDelegacion INT, IdTerminal INT, IdMaquina VARCHAR(50), IdAlmacen INT, Abierta TINYINT(1) NOT NULL);

DELIMITER //
-- Stand-in for the ERP database's own procedure: opens a PDA session for the employee and returns the
-- instruction that makes its id the connection's context.
CREATE PROCEDURE pSGA_PDA_Sesion(IdAplicacion VARCHAR(50), IdEmpleado INT, IdDelegacion INT, IdTerminal INT,
  IdMaquina VARCHAR(50), IdAlmacen INT)
BEGIN
  IF NOT EXISTS (SELECT 1 FROM Empleados e WHERE e.IdEmpleado = IdEmpleado) THEN
    SELECT NULL AS SQLInstruction, CONCAT('El empleado ', IdEmpleado, ' no existe') AS ErrorMsg;
  ELSE
    INSERT INTO PDA_Sesiones (IdAplicacion, IdEmpleado, IdDelegacion, IdTerminal, IdMaquina, IdAlmacen, Abierta)
      VALUES (IdAplicacion, IdEmpleado, IdDelegacion, IdTerminal, IdMaquina, IdAlmacen, 1);
    SELECT CONCAT('SET @IdDocSesion = ', LAST_INSERT_ID()) AS SQLInstruction, NULL AS ErrorMsg;
  END IF;
END //
-- Stand-in for the ERP database's own procedure: closes the employee's open PDA session and returns
-- the instruction that clears the connection's context.
CREATE PROCEDURE pSGA_PDA_Sesion_LogOut(IdAplicacion VARCHAR(50), IdEmpleado INT, IdDelegacion INT)
BEGIN
  UPDATE PDA_Sesiones s SET s.Abierta = 0
    WHERE s.IdAplicacion = IdAplicacion AND s.IdEmpleado = IdEmpleado AND s.IdDelegacion = IdDelegacion;
  SELECT 'SET @IdDocSesion = NULL' AS SQLInstruction, NULL AS ErrorMsg;
END //
-- Stand-in for the ERP database's own procedure: Mensaje stays empty only for an open session that
-- matches every value passed.
CREATE PROCEDURE pSGA_PDA_Sesion_Check(IdDocSesion INT, IdAplicacion VARCHAR(50), IdEmpleado INT, IdTerminal INT,
  IdMaquina VARCHAR(50), IdAlmacen INT, OUT Mensaje VARCHAR(200))
BEGIN
  SET Mensaje = IF(EXISTS (SELECT 1 FROM PDA_Sesiones s WHERE s.IdDocSesion = IdDocSesion AND s.Abierta = 1
    AND s.IdAplicacion = IdAplicacion AND s.IdEmpleado = IdEmpleado AND s.IdTerminal = IdTerminal
    AND s.IdMaquina = IdMaquina AND s.IdAlmacen = IdAlmacen), '', 'La sesión de la PDA no está abierta. Vuelva a loguearse.');
END //
-- Stand-in for the ERP database's own function: the PDA session id that the connection's context holds.
CREATE FUNCTION dbo.fundameIdDocsesion() RETURNS INT NOT DETERMINISTIC RETURN @IdDocSesion //
DELIMITER ;

-- Point-of-sale schema and sample data for the SQL Server stand-in, loaded at each start.
-- Times are counted back from the start; passwords are encrypted with the employees' passphrase.
CREATE TABLE Cajas (IdCaja int PRIMARY KEY, Descripcion varchar(50));
CREATE TABLE GrupoProductos (IdGrupo int PRIMARY KEY, NomGrupo varchar(50));
CREATE TABLE Productos (IdProducto int PRIMARY KEY, NomProducto varchar(100), IdGrupo int, Inactivo int);
CREATE TABLE Empleados (IdEmpleado int PRIMARY KEY, Nombre varchar(50), Apellidos varchar(50), PassEncriptado varchar(200), Inactivo int);
CREATE TABLE Permisos (IdEmpleado int, IdFuncion int, Permitido int);
CREATE VIEW vPermisos AS SELECT E.IdEmpleado, Nombre, Apellidos, Inactivo, PassEncriptado, IdFuncion, Permitido FROM Empleados E INNER JOIN Permisos P ON E.IdEmpleado = P.IdEmpleado;
CREATE TABLE Mesas (IdMesa int PRIMARY KEY, Mesa varchar(20), StatusMesa int, IdCaja int);
CREATE TABLE Comandas (IdComanda int PRIMARY KEY, IdProducto int, NumComanda int, NumCheque int, Cantidad int, Modificadores varchar(500), Enviada datetime, Tiempo int, IdMesa int, IdEmpleado int, Servida datetime, QueHizo int, EnProduccion datetime);
CREATE TABLE Parametros (IdParametro int PRIMARY KEY, Valor varchar(200));
CREATE TABLE AvisosAKDS (IdAvisoKDS int PRIMARY KEY, Mensaje varchar(200), Leido datetime);
CREATE TABLE Comanderas_ProductosListos (IdComanda int, Listo datetime);

INSERT INTO Cajas VALUES (1, 'Caja Principal'), (2, 'Barra');
INSERT INTO GrupoProductos VALUES (1, 'Bebidas'), (2, 'Cocina'), (3, 'Postres');
INSERT INTO Productos VALUES (1, 'Tacos al pastor', 2, 0), (2, 'Sopa de tortilla', 2, 0), (3, 'Agua de horchata', 1, NULL), (4, 'Flan', 3, 0), (5, 'Enchiladas', 2, 1), (6, 'Café americano', 1, 0);
INSERT INTO Empleados VALUES (1, 'Ana', 'López', EncryptByPassPhrase('PLACEHOLDER_PASSPHRASE', '1234'), 0),
  (2, 'Luis', 'Pérez', EncryptByPassPhrase('PLACEHOLDER_PASSPHRASE', '5678'), NULL),
  (3, 'Marta', 'Ruiz', EncryptByPassPhrase('PLACEHOLDER_PASSPHRASE', '9999'), 1);
INSERT INTO Permisos VALUES (1, 1, 1), (1, 2, 1), (2, 1, 1), (2, 2, 0), (3, 1, 1);
INSERT INTO Parametros VALUES (1, 'Restaurante de prueba'), (2, '16');
-- Mesas: 0 libre, 1 abierta, 2 pagada
INSERT INTO Mesas VALUES (1, 'M1', 0, 1), (2, 'M2', 1, 1), (3, 'M3', 2, 1), (4, 'B1', 1, 2);
-- QueHizo: 0 encabezada, 1 enviada, 2 para llevar, 6 en preparación
INSERT INTO Comandas VALUES
  (1, 1, 101, 0, 2, 'Sin cebolla' || char(13) || char(10) || 'Extra salsa', datetime('now', 'localtime', '-3 minutes'), 1, 2, 1, NULL, 1, NULL),
  (2, 3, 101, 0, 1, NULL, datetime('now', 'localtime', '-3 minutes'), 1, 2, 1, NULL, 1, NULL),
  (3, 2, 101, 0, 1, '', datetime('now', 'localtime', '-3 minutes'), 2, 2, 1, NULL, 1, NULL),
  (4, 4, 102, 55, 1, NULL, datetime('now', 'localtime', '-20 minutes'), 1, 3, 2, datetime('now', 'localtime', '-10 minutes'), 1, NULL),
  (5, 1, 102, 55, 1, NULL, datetime('now', 'localtime', '-20 minutes'), 1, 3, 2, NULL, 1, NULL),
  (6, 6, 103, 0, 1, NULL, datetime('now', 'localtime', '-8 minutes'), 1, 4, 1, NULL, 2, NULL),
  (7, 2, 103, 0, 1, NULL, datetime('now', 'localtime', '-8 minutes'), 1, 4, 1, NULL, 2, NULL),
  (8, 1, 104, 0, 3, NULL, datetime('now', 'localtime', '-40 minutes'), 1, 2, 2, NULL, 6, datetime('now', 'localtime', '-30 minutes')),
  (9, 3, 105, 0, 1, NULL, datetime('now', 'localtime', '-1 minutes'), 1, 2, 1, NULL, 0, NULL);
INSERT INTO AvisosAKDS VALUES (1, 'Aviso ya leído', datetime('now', 'localtime', '-60 minutes')), (2, 'Falta la sopa de la mesa M2', NULL);

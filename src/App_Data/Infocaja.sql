-- Infocaja: the tables and the view that Movil reads and writes.
CREATE TABLE Empleados (IdEmpleado INT PRIMARY KEY, Nombre VARCHAR(50), Apellidos VARCHAR(50), Inactivo BIT, PassEncriptado VARBINARY(256));
CREATE TABLE PermisosEmpleados (IdEmpleado INT REFERENCES Empleados(IdEmpleado), IdFuncion INT, Permitido BIT, PRIMARY KEY (IdEmpleado, IdFuncion));
GO
CREATE VIEW vPermisos AS
SELECT E.IdEmpleado, E.Nombre, E.Apellidos, P.IdFuncion, P.Permitido, E.Inactivo, E.PassEncriptado
FROM Empleados E INNER JOIN PermisosEmpleados P ON E.IdEmpleado = P.IdEmpleado;
GO
CREATE TABLE Parametros (IdParametro INT PRIMARY KEY, Descripcion VARCHAR(100), Valor VARCHAR(100));
CREATE TABLE Numeros (IdNumero INT PRIMARY KEY, Descripcion VARCHAR(100), Valor INT);
CREATE TABLE Estados (IdEstado INT PRIMARY KEY, Descripcion VARCHAR(100), Valor VARCHAR(100));
CREATE TABLE Motivos (IdMotivo INT PRIMARY KEY, Descripcion VARCHAR(100));
CREATE TABLE Versiones (Programa VARCHAR(50) PRIMARY KEY, Version VARCHAR(20));
CREATE TABLE Errores (IdError INT IDENTITY(1,1) PRIMARY KEY, Fecha DATETIME, Texto VARCHAR(2000), Tipo CHAR(1));
CREATE TABLE Cajas (IdCaja INT PRIMARY KEY, Descripcion VARCHAR(50), Codigo VARCHAR(100), ImpresoraCheques VARCHAR(100),
  ImpresoraFacturas VARCHAR(100), PaperSize INT, TieneLectoraDeTarjeta BIT, LeePedidosInternet BIT, IdPrecioEspecial INT);
CREATE TABLE GrupoProductos (IdGrupo INT PRIMARY KEY, NomGrupo VARCHAR(50), Familia CHAR(1), IncluirEnComandaMaestra BIT);
CREATE TABLE Productos (IdProducto INT PRIMARY KEY, NomProducto VARCHAR(100), IdGrupo INT REFERENCES GrupoProductos(IdGrupo),
  Precio MONEY, MinMod INT DEFAULT 0, MaxMod INT DEFAULT 0);
CREATE TABLE PaquetesProductos (IdPaquete INT REFERENCES Productos(IdProducto), IdProducto INT REFERENCES Productos(IdProducto), Cantidad DECIMAL(10,2));
CREATE TABLE GruposModificadores (IdGrupoModificador INT PRIMARY KEY, NombreGrupo VARCHAR(50), Minimo INT DEFAULT 0, Maximo INT DEFAULT 0);
CREATE TABLE Modificadores (IdModificador INT PRIMARY KEY, CodigoModificador VARCHAR(20), Descripcion VARCHAR(100), Precio MONEY,
  IdGrupoModificador INT REFERENCES GruposModificadores(IdGrupoModificador));
CREATE TABLE ModificadoresProductos (IdProducto INT REFERENCES Productos(IdProducto), IdModificador INT REFERENCES Modificadores(IdModificador));
CREATE TABLE GrupoModificadoresProductos (IdGrupoModificador INT REFERENCES GruposModificadores(IdGrupoModificador),
  IdProducto INT REFERENCES Productos(IdProducto), Minimo INT, Maximo INT);
CREATE TABLE Mesas (IdMesa INT PRIMARY KEY, Mesa VARCHAR(20));
CREATE TABLE Comandas (IdComanda INT IDENTITY(1,1) PRIMARY KEY, IdMesa INT NOT NULL REFERENCES Mesas(IdMesa), NumComanda INT,
  IdProducto INT NOT NULL REFERENCES Productos(IdProducto), Cantidad DECIMAL(10,2), Modificadores VARCHAR(1000),
  CodigosModificadores VARCHAR(500), Cantidades VARCHAR(500), Tiempo INT, Persona INT, IdEmpleado INT, QueHizo INT DEFAULT 0, Fecha DATETIME);
CREATE TABLE Impresoras (IdImpresora INT PRIMARY KEY, Descripcion VARCHAR(50), ImprimeComandaMaestra VARCHAR(10));
CREATE TABLE ImpresorasPorCaja (IdImpresora INT REFERENCES Impresoras(IdImpresora), IdCaja INT REFERENCES Cajas(IdCaja), NombreEnCaja VARCHAR(100));
CREATE TABLE ImpresorasPorGrupoProducto (IdImpresora INT REFERENCES Impresoras(IdImpresora), IdGrupo INT NULL, IdProducto INT NULL);
CREATE TABLE Estaciones (IdEstacion INT PRIMARY KEY, Descripcion VARCHAR(50), IdCaja INT);
CREATE TABLE EstacionesMesas (IdEstacionMesa INT IDENTITY(1,1) PRIMARY KEY, IdEstacion INT REFERENCES Estaciones(IdEstacion), Mesa VARCHAR(20));

-- Datos de ejemplo con las tablas de Administracion.construirBD de Admin que lee BRARAVAN.AdministracionInterface.
CREATE TABLE Grupo (idGrupo VARCHAR(100) NOT NULL, Descripcion TEXT NULL, PRIMARY KEY(idGrupo));
CREATE TABLE Sistema (idSistema VARCHAR(100) NOT NULL, Descripcion TEXT NULL, PRIMARY KEY(idSistema));
CREATE TABLE Usuario (idUsuario VARCHAR(100) NOT NULL, Grupo_idGrupo VARCHAR(100) NOT NULL, Pasword VARCHAR(100) NOT NULL, PRIMARY KEY(idUsuario), FOREIGN KEY(Grupo_idGrupo) REFERENCES Grupo(idGrupo));
CREATE TABLE Componente (NombreComponente VARCHAR(100) NOT NULL, Sistema_idSistema VARCHAR(100) NOT NULL, Descripcion TEXT NULL, PRIMARY KEY(NombreComponente, Sistema_idSistema), FOREIGN KEY(Sistema_idSistema) REFERENCES Sistema(idSistema));
CREATE TABLE Usuario_tiene_Componente (Usuario_idUsuario VARCHAR(100) NOT NULL, Componente_NombreComponente VARCHAR(100) NOT NULL, Componente_Sistema_idSistema VARCHAR(100) NOT NULL, Estado_idEstado INTEGER NOT NULL, PRIMARY KEY(Usuario_idUsuario, Componente_NombreComponente, Componente_Sistema_idSistema));
INSERT INTO Grupo VALUES ('Ventas', 'Ventas');
INSERT INTO Sistema VALUES ('Facturas', 'Facturación');
INSERT INTO Usuario VALUES ('ana', 'Ventas', 'secreto');
INSERT INTO Componente VALUES ('btnGuardar', 'Facturas', 'Guardar factura');
INSERT INTO Usuario_tiene_Componente VALUES ('ana', 'btnGuardar', 'Facturas', 21);

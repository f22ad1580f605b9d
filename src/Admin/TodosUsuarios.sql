-- Base de la tabla Usuario que usan TodosUsuariosTableAdapters.UsuarioTableAdapter y la caché local
-- (AdministradorConnectionString). No es el Usuario que crea Administracion.construirBD.
CREATE TABLE Usuario (idUsuario INT NOT NULL, Grupo_idGrupo INT NOT NULL, NombreUsuario VARCHAR(100) NULL, Password_2 VARCHAR(100) NULL, PRIMARY KEY (idUsuario));

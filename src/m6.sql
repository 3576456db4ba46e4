-- Schema of the m6 database (e.g. "Ventas_m6"): the tables, procedures and functions that
-- Dralefen.Datos calls, with a new database's base rows. Plain T-SQL in batches split by GO.

-- Languages, labels and pictures ------------------------------------------------------------

CREATE TABLE m6Idiomas (idIdioma int PRIMARY KEY, Nombre nvarchar(50) NOT NULL, ISO varchar(5) NOT NULL)
CREATE TABLE m6Labels (idLabel int NOT NULL, idIdioma int NOT NULL, Texto nvarchar(255) NOT NULL, PRIMARY KEY (idLabel, idIdioma))
CREATE TABLE m6Pictures (auPicture int IDENTITY(1,1) PRIMARY KEY, Picture varbinary(max))
GO
INSERT m6Idiomas (idIdioma, Nombre, ISO) VALUES (1, N'Español', 'es'), (2, N'English', 'en')
GO
-- A label in a language, else in the first language that has it.
CREATE FUNCTION dbo.m6FLabel(@idLabel int, @Idioma int) RETURNS nvarchar(255) AS
BEGIN
    RETURN (SELECT TOP 1 Texto FROM m6Labels WHERE idLabel = @idLabel ORDER BY CASE WHEN idIdioma = @Idioma THEN 0 ELSE 1 END, idIdioma)
END
GO
CREATE PROCEDURE m6GetImage @ID int AS
    SELECT Picture FROM m6Pictures WHERE auPicture = @ID
GO

-- Look, version and sign-in parameters ------------------------------------------------------

CREATE TABLE m6Colores (idColor varchar(10) PRIMARY KEY, R tinyint NOT NULL, G tinyint NOT NULL, B tinyint NOT NULL)
CREATE TABLE m6Aplicaciones_Colores (idAplicación varchar(128) NOT NULL, idColor varchar(10) NOT NULL, R tinyint NOT NULL, G tinyint NOT NULL, B tinyint NOT NULL, PRIMARY KEY (idAplicación, idColor))
CREATE TABLE m6Logos (idLogo int PRIMARY KEY, Imagen varbinary(max))
CREATE TABLE m6Aplicaciones_Logos (idAplicación varchar(128) NOT NULL, idLogo int NOT NULL, Imagen varbinary(max), PRIMARY KEY (idAplicación, idLogo))
CREATE TABLE m6Versión (idVersión int PRIMARY KEY, Fecha datetime NOT NULL, Descripción nvarchar(100))
CREATE TABLE m6LogInParams (ID int PRIMARY KEY, LDAPServer varchar(255) NOT NULL)
-- Special screens (FormInicial, FormLog, FormMensajes, FormSAT): the form id under its key.
CREATE TABLE m6Configuración (Clave varchar(50) PRIMARY KEY, Valor int)
GO
INSERT m6Versión (idVersión, Fecha, Descripción) VALUES (1, '2026-12-16 00:00:00.000', N'1.0 m6')
INSERT m6LogInParams (ID, LDAPServer) VALUES (1, '')
GO
CREATE PROCEDURE m6FormInicial @Form int OUTPUT AS
    SELECT @Form = Valor FROM m6Configuración WHERE Clave = 'FormInicial'
GO
CREATE PROCEDURE m6FormLog @Form int OUTPUT AS
    SELECT @Form = Valor FROM m6Configuración WHERE Clave = 'FormLog'
GO
CREATE PROCEDURE m6FormMensajes @Form int OUTPUT AS
    SELECT @Form = Valor FROM m6Configuración WHERE Clave = 'FormMensajes'
GO
CREATE PROCEDURE m6FormSAT @Form int OUTPUT AS
    SELECT @Form = Valor FROM m6Configuración WHERE Clave = 'FormSAT'
GO

-- Profiles, users, menu titles and options -------------------------------------------------

CREATE TABLE m6Perfiles (idPerfil varchar(5) PRIMARY KEY, idLabel int NOT NULL, Server varchar(128), BDD varchar(128),
    AccesoLog bit NOT NULL DEFAULT 0, AccesoSat bit NOT NULL DEFAULT 0, m6 bit NOT NULL DEFAULT 0, Externo varchar(255),
    Imagen varbinary(max), FormPrincipal int, TítuloPrincipal int)
CREATE TABLE m6Usuarios (idUsuario varchar(50) PRIMARY KEY, Password varchar(128) NOT NULL)
CREATE TABLE m6Usuarios_Perfiles (idUsuario varchar(50) NOT NULL, idPerfil varchar(5) NOT NULL, PRIMARY KEY (idUsuario, idPerfil))
CREATE TABLE m6Forms (auForm int IDENTITY(1,1) PRIMARY KEY, idTipoForm char(1) NOT NULL, idLabel int NOT NULL)
CREATE TABLE m6Títulos (auTítulo int IDENTITY(1,1) PRIMARY KEY, idLabel int NOT NULL, Imagen varbinary(max), idImagen int)
CREATE TABLE m6Perfiles_Títulos (idPerfil varchar(5) NOT NULL, idTítulo int NOT NULL, PRIMARY KEY (idPerfil, idTítulo))
CREATE TABLE m6Opciones (auOpción int IDENTITY(1,1) PRIMARY KEY, idForm int NOT NULL, idLabel int NOT NULL, VarVisible varchar(128), SP varchar(128), idImagen int)
CREATE TABLE m6Perfiles_Títulos_Opciones (idPerfil varchar(5) NOT NULL, idTítulo int NOT NULL, idOpción int NOT NULL,
    Orden int NOT NULL DEFAULT 0, Defecto bit NOT NULL DEFAULT 0, PRIMARY KEY (idPerfil, idTítulo, idOpción))
-- Visible = 2 hides an option from a profile or a model.
CREATE TABLE m6Opciones_Perfiles (idOpción int NOT NULL, idPerfil varchar(5) NOT NULL, Visible tinyint NOT NULL, PRIMARY KEY (idOpción, idPerfil))
CREATE TABLE m6Opciones_Modelos (idOpción int NOT NULL, idModelo varchar(128) NOT NULL, Visible tinyint NOT NULL, PRIMARY KEY (idOpción, idModelo))
-- Saved filters (environments) of a user, profile and form.
CREATE TABLE m6Usuarios_Perfiles_Entorno (idUsuario varchar(50) NOT NULL, idPerfil varchar(5) NOT NULL, idForm int NOT NULL,
    Nombre nvarchar(100) NOT NULL, Filtro nvarchar(max), PRIMARY KEY (idUsuario, idPerfil, idForm, Nombre))
GO
-- The profile, when that user has it and the password is the user's; no row otherwise.
CREATE PROCEDURE m6Perfil_Datos @Perfil varchar(5), @Usuario varchar(50), @Password varchar(128), @m6Idioma int AS
BEGIN
    SET NOCOUNT ON
    SELECT dbo.m6FLabel(P.idLabel, @m6Idioma) AS Descripción, P.Server, P.BDD, P.AccesoLog, P.AccesoSat, P.m6, P.Externo, P.Imagen
    FROM m6Perfiles P
        INNER JOIN m6Usuarios_Perfiles UP ON UP.idPerfil = P.idPerfil
        INNER JOIN m6Usuarios U ON U.idUsuario = UP.idUsuario
    WHERE P.idPerfil = @Perfil AND U.idUsuario = @Usuario AND U.Password = @Password
END
GO
-- The profile's options by title, but those its profile or model marks Visible = 2.
CREATE PROCEDURE m6Perfil_Opciones @Perfil varchar(5), @Usuario varchar(50), @m6Idioma int, @Modelo varchar(128) AS
BEGIN
    SET NOCOUNT ON
    SELECT PTO.idTítulo, O.idForm, dbo.m6FLabel(O.idLabel, @m6Idioma) AS Descripción, F.idTipoForm, PTO.Defecto, O.VarVisible,
        Pic.Picture AS Imagen, O.SP
    FROM m6Perfiles_Títulos_Opciones PTO
        INNER JOIN m6Opciones O ON PTO.idOpción = O.auOpción
        INNER JOIN m6Forms F ON O.idForm = F.auForm
        LEFT JOIN m6Pictures Pic ON O.idImagen = Pic.auPicture
    WHERE PTO.idPerfil = @Perfil
        AND O.auOpción NOT IN (SELECT idOpción FROM m6Opciones_Perfiles WHERE idPerfil = @Perfil AND Visible = 2)
        AND O.auOpción NOT IN (SELECT idOpción FROM m6Opciones_Modelos WHERE idModelo = @Modelo AND Visible = 2)
    ORDER BY PTO.idTítulo, PTO.Orden
END
GO
CREATE PROCEDURE m6FormPrincipal @Perfil varchar(5), @Form int OUTPUT AS
    SELECT @Form = FormPrincipal FROM m6Perfiles WHERE idPerfil = @Perfil
GO
CREATE PROCEDURE m6TítuloPrincipal @Perfil varchar(5), @Título int OUTPUT AS
    SELECT @Título = TítuloPrincipal FROM m6Perfiles WHERE idPerfil = @Perfil
GO

-- Errors and the portal user of a session --------------------------------------------------

-- Messages by error number and language; number 0 is the general one.
CREATE TABLE m6Errores (Number int NOT NULL, idIdioma int NOT NULL, Mensaje varchar(256) NOT NULL, PRIMARY KEY (Number, idIdioma))
CREATE TABLE m6LogErrores (auError int IDENTITY(1,1) PRIMARY KEY, Fecha datetime NOT NULL DEFAULT (GETDATE()), Number int,
    Idioma int, ErrorSQL varchar(2048), Variables varchar(2048))
CREATE TABLE m6UserPortal (SPID int PRIMARY KEY, m6UserPortal varchar(128) NOT NULL, Fecha datetime NOT NULL DEFAULT (GETDATE()))
GO
INSERT m6Errores (Number, idIdioma, Mensaje) VALUES (0, 1, 'Se ha producido un error.'), (0, 2, 'An error has occurred.')
GO
-- Logs the error and gives back the message kept for its number and language, or the general one.
CREATE PROCEDURE m6LogErrorIns @ErrorSQL varchar(2048), @Variables varchar(2048), @Number int, @Idioma int, @Msg varchar(256) OUTPUT AS
BEGIN
    SET NOCOUNT ON
    INSERT m6LogErrores (Number, Idioma, ErrorSQL, Variables) VALUES (@Number, @Idioma, @ErrorSQL, @Variables)
    SET @Msg = ISNULL((SELECT Mensaje FROM m6Errores WHERE Number = @Number AND idIdioma = @Idioma),
                      (SELECT Mensaje FROM m6Errores WHERE Number = 0 AND idIdioma = @Idioma))
END
GO
-- Records the session (@@SPID) of a portal user, so that the procedures it runs next can read who calls.
CREATE PROCEDURE m6SPIDIns @m6UserPortal varchar(128) AS
BEGIN
    SET NOCOUNT ON
    DELETE m6UserPortal WHERE SPID = @@SPID
    INSERT m6UserPortal (SPID, m6UserPortal) VALUES (@@SPID, @m6UserPortal)
END
GO

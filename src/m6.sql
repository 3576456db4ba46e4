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

-- Screens: controls, their actions, options, actions, multiforms and dashboards -------------

CREATE TABLE m6Controls (auControl int IDENTITY(1,1) PRIMARY KEY, idTipoControl varchar(50) NOT NULL, idLabel int NOT NULL)
CREATE TABLE m6Forms_Controls (idForm int NOT NULL, idControl int NOT NULL, Orden int NOT NULL DEFAULT 0, Columna int NOT NULL DEFAULT 0,
    Código bit NOT NULL DEFAULT 0, Obligatorio bit NOT NULL DEFAULT 0, Visible bit NOT NULL DEFAULT 1, Enabled bit NOT NULL DEFAULT 1,
    LogChange bit NOT NULL DEFAULT 0, NewLine bit NOT NULL DEFAULT 0, SoloAlta bit NOT NULL DEFAULT 0, VarSet bit NOT NULL DEFAULT 0,
    Tamaño int NOT NULL DEFAULT 0, Parámetros nvarchar(max), Defecto nvarchar(255), LinkDB varchar(128), idFormD int, idImagen int,
    CSSColumns varchar(100), CSSControl varchar(100), ToolTip nvarchar(255), PRIMARY KEY (idForm, idControl))
-- A profile's or a model's override of a control's Visible, Enabled or Obligatorio (NULL keeps it).
CREATE TABLE m6Controls_Perfiles (idControl int NOT NULL, idPerfil varchar(5) NOT NULL, Visible bit, Enabled bit, Obligatorio bit, PRIMARY KEY (idControl, idPerfil))
CREATE TABLE m6Controls_Modelos (idControl int NOT NULL, idModelo varchar(128) NOT NULL, Visible bit, Enabled bit, Obligatorio bit, PRIMARY KEY (idControl, idModelo))
-- The checks a user sets: a mandatory or a hidden control of a form.
CREATE TABLE m6FormControls_ObligatorioNoVisible (idForm int NOT NULL, idControl int NOT NULL, Obligatorio bit NOT NULL, NoVisible bit NOT NULL, PRIMARY KEY (idForm, idControl))
CREATE TABLE m6Forms_Controls_Acciones (idForm int NOT NULL, idControl int NOT NULL, idAcción varchar(50) NOT NULL, Evento varchar(50) NOT NULL,
    ObjetoDB varchar(128), PRIMARY KEY (idForm, idControl, idAcción, Evento))
CREATE TABLE m6Forms_Opciones (idForm int NOT NULL, idOpción int NOT NULL, Orden int NOT NULL DEFAULT 0, Defecto bit NOT NULL DEFAULT 0, PRIMARY KEY (idForm, idOpción))
CREATE TABLE m6Forms_Acciones (idForm int NOT NULL, idAcción varchar(50) NOT NULL, idLabel int NOT NULL, Orden int NOT NULL DEFAULT 0, idImagen int,
    ToolTip nvarchar(255), Final int NOT NULL DEFAULT 0, FormLink int NOT NULL DEFAULT 0, ObjetoDB varchar(128), ObjetoDBFinal varchar(128),
    EnabledSel bit NOT NULL DEFAULT 1, EnabledUpd bit NOT NULL DEFAULT 1, EnabledIns bit NOT NULL DEFAULT 1, m6LoginAcción int,
    m6LoginUserID varchar(128), m6LoginUserPassword varchar(128), m6LoginUserMail varchar(255), m6LoginActivo varchar(10), PRIMARY KEY (idForm, idAcción))
CREATE TABLE m6Multiforms (idMultiform int NOT NULL, idForm int NOT NULL, Fila int NOT NULL DEFAULT 0, Columna int NOT NULL DEFAULT 0,
    Filas int NOT NULL DEFAULT 1, Columnas int NOT NULL DEFAULT 1, VSplit bit NOT NULL DEFAULT 0, HSplit bit NOT NULL DEFAULT 0, PRIMARY KEY (idMultiform, idForm))
CREATE TABLE m6Paneles (idForm int NOT NULL, idPanel int NOT NULL, idLabel int NOT NULL, Fila int NOT NULL DEFAULT 0, Columna int NOT NULL DEFAULT 0,
    Filas int NOT NULL DEFAULT 1, Columnas int NOT NULL DEFAULT 1, PRIMARY KEY (idForm, idPanel))
GO
-- A control's label.
CREATE FUNCTION dbo.m6FControl(@idControl int, @Idioma int) RETURNS nvarchar(255) AS
BEGIN
    RETURN (SELECT dbo.m6FLabel(idLabel, @Idioma) FROM m6Controls WHERE auControl = @idControl)
END
GO
-- A profile's override of a control's property, else the value given.
CREATE FUNCTION dbo.m6ControlPerfil(@idControl int, @Perfil varchar(5), @Propiedad varchar(20), @Valor bit) RETURNS bit AS
BEGIN
    RETURN (ISNULL((SELECT CASE @Propiedad WHEN 'Visible' THEN Visible WHEN 'Enabled' THEN Enabled WHEN 'Obligatorio' THEN Obligatorio END
                    FROM m6Controls_Perfiles WHERE idControl = @idControl AND idPerfil = @Perfil), @Valor))
END
GO
-- A model's override of a control's property, else the value given.
CREATE FUNCTION dbo.m6ControlModelo(@idControl int, @Modelo varchar(128), @Propiedad varchar(20), @Valor bit) RETURNS bit AS
BEGIN
    RETURN (ISNULL((SELECT CASE @Propiedad WHEN 'Visible' THEN Visible WHEN 'Enabled' THEN Enabled WHEN 'Obligatorio' THEN Obligatorio END
                    FROM m6Controls_Modelos WHERE idControl = @idControl AND idModelo = @Modelo), @Valor))
END
GO
-- The user's checks: a hidden control reads not visible, a mandatory one mandatory; else the value given.
CREATE FUNCTION dbo.m6FormControlObligatorioNoVisible(@Form int, @idControl int, @Propiedad varchar(20), @Valor bit) RETURNS bit AS
BEGIN
    RETURN (CASE
        WHEN @Propiedad = 'Visible' AND EXISTS (SELECT * FROM m6FormControls_ObligatorioNoVisible WHERE idForm = @Form AND idControl = @idControl AND NoVisible = 1) THEN 0
        WHEN @Propiedad = 'Obligatorio' AND EXISTS (SELECT * FROM m6FormControls_ObligatorioNoVisible WHERE idForm = @Form AND idControl = @idControl AND Obligatorio = 1) THEN 1
        ELSE @Valor END)
END
GO
CREATE PROCEDURE m6Form_Datos @Form int, @m6Idioma int AS
    SELECT idTipoForm AS Tipo, dbo.m6FLabel(idLabel, @m6Idioma) AS Título FROM m6Forms WHERE auForm = @Form
GO
CREATE PROCEDURE m6Form_Controls @Form int, @m6Idioma int, @m6Perfil varchar(5), @m6Modelo varchar(128) AS
BEGIN
    SET NOCOUNT ON
    SELECT FC.idControl, dbo.m6FControl(FC.idControl, @m6Idioma) AS Label, C.idTipoControl AS m6Control, FC.Orden, FC.Columna, FC.Código,
        dbo.m6FormControlObligatorioNoVisible(FC.idForm, FC.idControl, 'Obligatorio',
            dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Obligatorio', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Obligatorio', FC.Obligatorio))) AS Obligatorio,
        dbo.m6FormControlObligatorioNoVisible(FC.idForm, FC.idControl, 'Visible',
            dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Visible', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Visible', FC.Visible))) AS Visible,
        dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Enabled', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Enabled', FC.Enabled)) AS Enabled,
        FC.LogChange, FC.NewLine, FC.SoloAlta, FC.VarSet, FC.Tamaño, FC.Parámetros, FC.Defecto, FC.LinkDB, FC.idFormD, Pic.Picture AS Imagen,
        FC.CSSColumns, FC.CSSControl, FC.ToolTip
    FROM m6Forms_Controls FC
        INNER JOIN m6Controls C ON FC.idControl = C.auControl
        LEFT JOIN m6Pictures Pic ON FC.idImagen = Pic.auPicture
    WHERE FC.idForm = @Form
    ORDER BY FC.Orden
END
GO
CREATE PROCEDURE m6Form_Controls_Acciones @Form int, @Control int, @m6Perfil varchar(5) AS
    SELECT idAcción, Evento, ObjetoDB FROM m6Forms_Controls_Acciones WHERE idForm = @Form AND idControl = @Control
GO
-- The form's options, but those its profile or model marks Visible = 2.
CREATE PROCEDURE m6Form_Opciones @Form int, @m6Idioma int, @m6Perfil varchar(5), @m6Modelo varchar(128) AS
BEGIN
    SET NOCOUNT ON
    SELECT O.auOpción, O.idForm, dbo.m6FLabel(O.idLabel, @m6Idioma) AS Descripción, F.idTipoForm, FO.Defecto, O.VarVisible, Pic.Picture AS Imagen, O.SP
    FROM m6Forms_Opciones FO
        INNER JOIN m6Opciones O ON FO.idOpción = O.auOpción
        INNER JOIN m6Forms F ON O.idForm = F.auForm
        LEFT JOIN m6Pictures Pic ON O.idImagen = Pic.auPicture
    WHERE FO.idForm = @Form
        AND O.auOpción NOT IN (SELECT idOpción FROM m6Opciones_Perfiles WHERE idPerfil = @m6Perfil AND Visible = 2)
        AND O.auOpción NOT IN (SELECT idOpción FROM m6Opciones_Modelos WHERE idModelo = @m6Modelo AND Visible = 2)
    ORDER BY FO.Orden
END
GO
CREATE PROCEDURE m6Form_Acciones @Form int, @m6Idioma int, @m6Perfil varchar(5), @m6Modelo varchar(128) AS
BEGIN
    SET NOCOUNT ON
    SELECT A.idAcción, dbo.m6FLabel(A.idLabel, @m6Idioma) AS Descripción, Pic.Picture AS Image, A.ToolTip, A.Final, A.FormLink, A.ObjetoDB,
        A.ObjetoDBFinal, A.EnabledSel, A.EnabledUpd, A.EnabledIns, A.m6LoginAcción, A.m6LoginUserID, A.m6LoginUserPassword, A.m6LoginUserMail, A.m6LoginActivo
    FROM m6Forms_Acciones A
        LEFT JOIN m6Pictures Pic ON A.idImagen = Pic.auPicture
    WHERE A.idForm = @Form
    ORDER BY A.Orden
END
GO
CREATE PROCEDURE m6Multiform_Forms @Form int, @m6Idioma int AS
    SELECT M.idForm, dbo.m6FLabel(F.idLabel, @m6Idioma) AS Label, F.idTipoForm, M.Fila, M.Columna, M.Filas, M.Columnas, M.VSplit, M.HSplit
    FROM m6Multiforms M INNER JOIN m6Forms F ON M.idForm = F.auForm
    WHERE M.idMultiform = @Form
    ORDER BY M.Fila, M.Columna
GO
CREATE PROCEDURE m6Dashboard_Panels @Form int, @m6Idioma int AS
    SELECT idPanel, dbo.m6FLabel(idLabel, @m6Idioma) AS Label, Fila, Columna, Filas, Columnas FROM m6Paneles WHERE idForm = @Form ORDER BY Fila, Columna
GO
-- The user's saved filters of a form.
CREATE PROCEDURE m6Perfil_Opciones_Usuario @Perfil varchar(5), @Usuario varchar(50), @Form int AS
    SELECT Nombre, Filtro FROM m6Usuarios_Perfiles_Entorno WHERE idPerfil = @Perfil AND idUsuario = @Usuario AND idForm = @Form ORDER BY Nombre
GO

-- Saved filters, last and top record, locks ------------------------------------------------

CREATE TABLE m6LastTop (auLastTop int IDENTITY(1,1) PRIMARY KEY, idPerfil varchar(5) NOT NULL, idUsuario varchar(50) NOT NULL, idForm int NOT NULL,
    Código varchar(128) NOT NULL, Fecha datetime NOT NULL DEFAULT (GETDATE()))
CREATE TABLE m6Locks (Clave varchar(20) NOT NULL, Código varchar(128) NOT NULL, m6User varchar(50) NOT NULL, Fecha datetime NOT NULL, PRIMARY KEY (Clave, Código))
GO
-- Saves a named filter, replacing the one of the same name.
CREATE PROCEDURE m6GrabarPerfilOpcionesUsuario @Perfil varchar(5), @Usuario varchar(50), @Form int, @Nombre nvarchar(100), @Filtro nvarchar(max) AS
BEGIN
    SET NOCOUNT ON
    IF EXISTS (SELECT * FROM m6Usuarios_Perfiles_Entorno WHERE idUsuario = @Usuario AND idPerfil = @Perfil AND idForm = @Form AND Nombre = @Nombre)
        UPDATE m6Usuarios_Perfiles_Entorno SET Filtro = @Filtro WHERE idUsuario = @Usuario AND idPerfil = @Perfil AND idForm = @Form AND Nombre = @Nombre
    ELSE
        INSERT m6Usuarios_Perfiles_Entorno (idUsuario, idPerfil, idForm, Nombre, Filtro) VALUES (@Usuario, @Perfil, @Form, @Nombre, @Filtro)
END
GO
CREATE PROCEDURE m6BorrarPerfilOpcionesUsuario @Perfil varchar(5), @Usuario varchar(50), @Form int, @Nombre nvarchar(100) AS
    DELETE m6Usuarios_Perfiles_Entorno WHERE idUsuario = @Usuario AND idPerfil = @Perfil AND idForm = @Form AND Nombre = @Nombre
GO
-- Records that the user opened that record of the form.
CREATE PROCEDURE m6SetLastTop @Perfil varchar(5), @Usuario varchar(50), @Form int, @Código varchar(128) AS
    INSERT m6LastTop (idPerfil, idUsuario, idForm, Código) VALUES (@Perfil, @Usuario, @Form, @Código)
GO
-- The code recorded last.
CREATE PROCEDURE m6GetLast @Perfil varchar(5), @Usuario varchar(50), @Form int, @Ret varchar(max) OUTPUT AS
    SELECT TOP 1 @Ret = Código FROM m6LastTop WHERE idPerfil = @Perfil AND idUsuario = @Usuario AND idForm = @Form ORDER BY auLastTop DESC
GO
-- The code recorded most often (the latest among equals).
CREATE PROCEDURE m6GetTop @Perfil varchar(5), @Usuario varchar(50), @Form int, @Ret varchar(max) OUTPUT AS
    SELECT TOP 1 @Ret = Código FROM m6LastTop WHERE idPerfil = @Perfil AND idUsuario = @Usuario AND idForm = @Form
    GROUP BY Código ORDER BY count(*) DESC, max(auLastTop) DESC
GO
-- Locking takes the lock unless another user holds it: then @Usuario and @Fecha tell who and since when.
-- Unlocking releases the caller's lock.
CREATE PROCEDURE m6LockM6Form @Lock bit, @Clave varchar(20), @Código varchar(128), @m6User char(5), @Fecha datetime OUTPUT, @Usuario char(5) OUTPUT AS
BEGIN
    SET NOCOUNT ON
    SET @Fecha = NULL
    SET @Usuario = NULL
    IF @Lock = 1
    BEGIN
        SELECT @Usuario = m6User, @Fecha = Fecha FROM m6Locks WHERE Clave = @Clave AND Código = @Código AND m6User <> @m6User
        IF @Fecha IS NULL
        BEGIN
            DELETE m6Locks WHERE Clave = @Clave AND Código = @Código
            INSERT m6Locks (Clave, Código, m6User, Fecha) VALUES (@Clave, @Código, @m6User, GETDATE())
        END
    END
    ELSE
        DELETE m6Locks WHERE Clave = @Clave AND Código = @Código AND m6User = @m6User
END
GO

-- Messages, tasks and audit ----------------------------------------------------------------

-- Each user's copy of a message: received (ER 'R') or sent ('E'), pending (PL 'P') or read ('L').
CREATE TABLE m6MensajesM6 (auMensaje int IDENTITY(1,1) PRIMARY KEY, m6User varchar(50) NOT NULL, ER char(1) NOT NULL, PL char(1) NOT NULL,
    Usuario varchar(50) NOT NULL, Texto nvarchar(max), Fecha datetime NOT NULL DEFAULT (GETDATE()))
-- Message texts by code and language.
CREATE TABLE m6Mensajes (Código varchar(50) NOT NULL, idIdioma int NOT NULL, Mensaje nvarchar(max) NOT NULL, PRIMARY KEY (Código, idIdioma))
CREATE TABLE m6TareasM6 (auTarea int IDENTITY(1,1) PRIMARY KEY, Usuario varchar(50) NOT NULL, Texto nvarchar(max), FechaHora datetime, Avisar bit NOT NULL DEFAULT 0)
CREATE TABLE m6LogM6 (auLog int IDENTITY(1,1) PRIMARY KEY, Fecha datetime NOT NULL DEFAULT (GETDATE()), m6User varchar(50), Form int, LinkDB varchar(128),
    ValorA nvarchar(max), ValorP nvarchar(max), VarSets nvarchar(max), NavList nvarchar(max), Código varchar(128), Acción varchar(50))
CREATE TABLE m6LogPrintExport (auLog int IDENTITY(1,1) PRIMARY KEY, Fecha datetime NOT NULL DEFAULT (GETDATE()), Usuario varchar(50), Mail varchar(255),
    Form int, ObjetoDB varchar(128), Registros int, Vars nvarchar(max), Filter nvarchar(max), Nav nvarchar(max))
GO
-- The text of the messages that tasks send, which MensajeM6Tarea moves to sent.
INSERT m6Mensajes (Código, idIdioma, Mensaje) VALUES ('Tasks', 1, N'Tareas'), ('Tasks', 2, N'Tasks')
GO
-- @m6User sends @Texto to @Usuario: a sent copy for the one, a pending received copy for the other.
CREATE PROCEDURE m6MensajesM6Envía @m6User varchar(50), @Usuario varchar(50), @Texto nvarchar(max) AS
BEGIN
    SET NOCOUNT ON
    INSERT m6MensajesM6 (m6User, ER, PL, Usuario, Texto) VALUES (@m6User, 'E', 'L', @Usuario, @Texto)
    INSERT m6MensajesM6 (m6User, ER, PL, Usuario, Texto) VALUES (@Usuario, 'R', 'P', @m6User, @Texto)
END
GO
CREATE PROCEDURE m6MensajesM6Usuario @m6User varchar(50), @ER char(1), @PL char(1) AS
    SELECT auMensaje, Usuario, Texto, Fecha FROM m6MensajesM6 WHERE m6User = @m6User AND ER = @ER AND PL = @PL ORDER BY Fecha, auMensaje
GO
CREATE PROCEDURE m6Mensaje @Mensaje varchar(50), @m6Idioma int AS
    SELECT Mensaje FROM m6Mensajes WHERE Código = @Mensaje AND idIdioma = @m6Idioma
GO
-- Moves to sent the user's received messages whose text is @Mensaje (the "Tasks" message).
CREATE PROCEDURE m6MensajesM6Tarea @m6User varchar(50), @Mensaje nvarchar(max) AS
    UPDATE m6MensajesM6 SET ER = 'E' WHERE m6User = @m6User AND ER = 'R' AND Texto = @Mensaje
GO
CREATE PROCEDURE m6TareaM6Crea @Usuario varchar(50), @Texto nvarchar(max), @FechaHora datetime, @Avisar bit AS
    INSERT m6TareasM6 (Usuario, Texto, FechaHora, Avisar) VALUES (@Usuario, @Texto, @FechaHora, @Avisar)
GO
CREATE PROCEDURE m6LogM6Grava @m6User varchar(50), @Form int, @LinkDB varchar(128), @ValorA nvarchar(max), @ValorP nvarchar(max),
    @VarSets nvarchar(max), @NavList nvarchar(max), @Código varchar(128), @Acción varchar(50) AS
    INSERT m6LogM6 (m6User, Form, LinkDB, ValorA, ValorP, VarSets, NavList, Código, Acción)
    VALUES (@m6User, @Form, @LinkDB, @ValorA, @ValorP, @VarSets, @NavList, @Código, @Acción)
GO
CREATE PROCEDURE m6SetLogPrintExport @Usuario varchar(50), @Mail varchar(255), @Form int, @ObjetoDB varchar(128), @Registros int,
    @Vars nvarchar(max), @Filter nvarchar(max), @Nav nvarchar(max) AS
    INSERT m6LogPrintExport (Usuario, Mail, Form, ObjetoDB, Registros, Vars, Filter, Nav) VALUES (@Usuario, @Mail, @Form, @ObjetoDB, @Registros, @Vars, @Filter, @Nav)
GO

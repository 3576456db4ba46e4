''' <summary>
''' Jobs 6, 7, 8, 11, 13 and 19 of shared/jobs.md: sign-in profile, look, server facts, special
''' screens, the error log and the portal user, against src/m6.sql in the stand-in.
''' </summary>
Public Class InicioTests

    <Fact>
    Public Sub LeerPerfil3DevuelveElPerfilConTitulosOpcionesYEntornos()
        ' Label 901 has a text for language 1 and one for language 2; the profile is read in
        ' language 2 below, so its description is 'Sales'.
        Sql(M6, "INSERT m6Labels VALUES (901, 1, 'Ventas'), (901, 2, 'Sales'), (902, 1, 'Clientes'), (903, 1, 'Pedidos'), (904, 1, 'Oculta')")
        ' The new picture's id is read back as the largest auPicture, so the option's procedure
        ' can return it.
        Dim nImagen As Integer = CInt(Sql(M6, "INSERT m6Pictures (Picture) VALUES (@p0); SELECT max(auPicture) AS id FROM m6Pictures", New Byte() {7, 7}).Rows(0)("id"))
        ' Only AccesoLog is set here, and the test expects AccesoSat to come back false.
        Sql(M6, "INSERT m6Perfiles (idPerfil, idLabel, Server, BDD, AccesoLog, m6, Externo) VALUES ('VEN', 901, 'SRV', 'Ventas', 1, 1, 'x')")
        Sql(M6, "INSERT m6Usuarios VALUES ('ana', 'clave'); INSERT m6Usuarios_Perfiles VALUES ('ana', 'VEN')")
        Sql(M6, "INSERT m6Títulos (idLabel) VALUES (902); INSERT m6Perfiles_Títulos SELECT 'VEN', max(auTítulo) FROM m6Títulos")
        Sql(M6, "INSERT m6Forms (idTipoForm, idLabel) VALUES ('F', 903)")
        Sql(M6, "INSERT m6Opciones (idForm, idLabel, SP) SELECT max(auForm), 903, 'pImagenOpcion' FROM m6Forms; " &
                "INSERT m6Opciones (idForm, idLabel) SELECT max(auForm), 904 FROM m6Forms")
        ' Both options hang from the profile's title, but only option 903 is expected in the
        ' profile, so the extra m6Opciones_Perfiles row for 904 keeps it out.
        Sql(M6, "INSERT m6Perfiles_Títulos_Opciones (idPerfil, idTítulo, idOpción, Defecto) SELECT 'VEN', (SELECT max(auTítulo) FROM m6Títulos), auOpción, 1 FROM m6Opciones WHERE idLabel IN (903, 904); " &
                "INSERT m6Opciones_Perfiles SELECT auOpción, 'VEN', 2 FROM m6Opciones WHERE idLabel = 904")
        ' This Entorno row belongs to user 'portal', the last argument given to LeerPerfil3, which
        ' is how its filter reaches the profile.
        Sql(M6, "INSERT m6Usuarios_Perfiles_Entorno VALUES ('portal', 'VEN', 5, 'Mis pedidos', 'Estado=1')")
        ' The option's procedure only returns the picture id, and the option's Imagen must equal
        ' the bytes stored under that id.
        Sql(App, "CREATE PROCEDURE pImagenOpcion @m6Idioma int, @m6Perfil varchar(5), @m6Modelo varchar(20), @m6User varchar(50), @m6BDD varchar(50), @Empresa varchar(10) AS RETURN " & nImagen)

        ' The 2 is the language and 'portal' the user whose Entorno rows are read.
        Dim oPerfil As Datos.PerfilDatos = Datos.LeerPerfil3(Server, "", App, "VEN", "ana", "clave", 2, "", "E1", "portal")

        Assert.Equal("Sales", oPerfil.Descripcion)
        Assert.True(oPerfil.AccesoLog)
        Assert.False(oPerfil.AccesoSat)
        Assert.Equal("Clientes", Assert.Single(oPerfil.Titulos).Descripcion)
        Dim oOpcion As Datos.Opcion = Assert.Single(oPerfil.Opciones)
        Assert.Equal("Pedidos", oOpcion.Descripcion)
        Assert.Equal("F"c, oOpcion.TipoForm)
        Assert.Equal(New Byte() {7, 7}, oOpcion.Imagen)
        Assert.Equal("Estado=1", Assert.Single(oPerfil.Entornos).Filtro)
        ' A wrong password gives Nothing rather than a profile.
        Assert.Null(Datos.LeerPerfil3(Server, "", App, "VEN", "ana", "otra", 1, "", "E1", "portal"))
        ' A language past tinyint fails the titles' read alone: the profile comes without titles.
        Dim oSinTitulos As Datos.PerfilDatos = Datos.LeerPerfil3(Server, "", App, "VEN", "ana", "clave", 256, "", "E1", "portal")
        Assert.Empty(oSinTitulos.Titulos)
        Assert.Equal("Pedidos", Assert.Single(oSinTitulos.Opciones).Descripcion)
        ' When the profile itself can't be read (here a database without the m6 objects), there is no profile.
        Assert.Null(Datos.LeerPerfil3(Server, "", App & "_Standard", "VEN", "ana", "clave", 1, "", "E1", "portal"))
    End Sub

    <Fact>
    Public Sub IdiomasColoresYLogosGeneralesOPorAplicacion()
        ' Back1 is set only in general and Fore1 only for Tienda, so the general read has no Fore1
        ' while the Tienda read does.
        Sql(M6, "INSERT m6Colores VALUES ('Back1', 1, 2, 3), ('Otro', 9, 9, 9); INSERT m6Aplicaciones_Colores VALUES ('Tienda', 'Fore1', 4, 5, 6)")
        ' Logo 2 is general and logo 4 is Tienda's, and the Tienda read is expected to have no
        ' Logo2, so an application's logos replace the general ones rather than adding to them.
        Sql(M6, "INSERT m6Logos VALUES (2, @p0); INSERT m6Aplicaciones_Logos VALUES ('Tienda', 4, @p0)", New Byte() {1})

        ' Languages come in the order es, then en.
        Assert.Equal({"es", "en"}, Datos.GetIdiomas(Server, "", App).Select(Function(i) i.ISO))
        Assert.Equal(3, Datos.LeerColores(Server, "", App, "").Back1.B)
        Assert.Null(Datos.LeerColores(Server, "", App, "").Fore1)
        Assert.Equal(6, Datos.LeerColores(Server, "", App, "Tienda").Fore1.B)
        Assert.NotNull(Datos.LeerLogos(Server, "", App, "").Logo2)
        Assert.NotNull(Datos.LeerLogos(Server, "", App, "Tienda").Logo4)
        Assert.Null(Datos.LeerLogos(Server, "", App, "Tienda").Logo2)
    End Sub

    <Fact>
    Public Sub VersionYParametrosDelServidor()
        ' CStr renders the date in the current culture, so the expected text follows the machine's
        ' date format and is followed by the version in brackets.
        Assert.Equal(CStr(New Date(2026, 12, 16)) & " (v1)", Datos.LeerVersion(Server, "", App))
        Assert.Equal("1.0", Datos.VersionStd(Server, "", App))
        ' Params is read by column name.
        Assert.Equal(1, CInt(Datos.Params(Server, "", App)("ID")))
        Assert.Equal("", Datos.ADFSServer(Server, "", App))
        ' App with _Standard appended also gives an empty ADFS server rather than failing.
        Assert.Equal("", Datos.ADFSServer(Server, "", App & "_Standard"))
    End Sub

    <Fact>
    Public Sub PantallasEspecialesDevuelvenLaConfiguradaOCero()
        ' With no m6Configuración row yet, the screen reads give 0.
        Assert.Equal(0, Datos.GetFormSAT(Server, "", App))
        Sql(M6, "INSERT m6Configuración VALUES ('FormInicial', 11), ('FormLog', 12), ('FormMensajes', 13), ('FormSAT', 14)")
        Sql(M6, "INSERT m6Perfiles (idPerfil, idLabel, FormPrincipal, TítuloPrincipal) VALUES ('PRI', 1, 21, 22), ('NADA', 1, NULL, NULL)")

        ' Each getter reads its own key of m6Configuración: FormInicial gives 11, FormLog 12,
        ' FormMensajes 13 and FormSAT 14.
        Assert.Equal({11, 12, 13, 14}, {Datos.GetFormInicial(Server, "", App), Datos.GetFormLogks(Server, "", App), Datos.GetFormMessages(Server, "", App), Datos.GetFormSAT(Server, "", App)})
        Assert.Equal(21, Datos.GetFormPrincipal(Server, "", App, "PRI"))
        Assert.Equal(22, Datos.GetTituloPrincipal(Server, "", App, "PRI"))
        ' A profile whose FormPrincipal is NULL gives 0.
        Assert.Equal(0, Datos.GetFormPrincipal(Server, "", App, "NADA"))
    End Sub

    <Fact>
    Public Sub UnErrorSeRegistraYDevuelveElMensajeDeSuNumeroOElGeneral()
        Sql(M6, "INSERT m6Errores VALUES (51000, 1, 'La cantidad no es válida.')")
        ' The procedure throws 51000, the one number given a text in m6Errores, and that text is
        ' for language 1.
        Sql(App, "CREATE PROCEDURE pRechaza @Cantidad int AS THROW 51000, 'Cantidad rechazada', 1")

        ' m6Idioma 1 picks which m6Errores text comes back.
        Dim oRechaza As Datos.DatosBDD = Datos.ActualizarBDD(App, Server, "", App, "pRechaza", Vars("m6Idioma", "1", "Cantidad", "5"), SinImagenes(), False)
        ' No m6Errores row matches this error, so the general text in language 2 is returned.
        Dim oSinTabla As Datos.DatosTable = Datos.DeSQLaTable("", App, Server, "", App, "SELECT * FROM NoExiste", Vars("m6Idioma", "2"), SinImagenes(), False)

        Assert.Equal("La cantidad no es válida.", oRechaza.MsgError)
        Assert.Equal("An error has occurred.", oSinTabla.MsgError)
        ' Each error is also logged with its SQL text and the variables it was called with.
        Dim oLog As DataRow = Sql(M6, "SELECT * FROM m6LogErrores WHERE Number = 51000").Rows(0)
        Assert.Contains("Cantidad rechazada", CStr(oLog("ErrorSQL")))
        ' The variables are written as name=value pairs, each ending in ^, in the order given.
        Assert.Equal("m6Idioma=1^Cantidad=5^", CStr(oLog("Variables")))
    End Sub

    <Fact>
    Public Sub ConM6UserPortalElProcedimientoSabeQuienLoLlama()
        ' The procedure looks up the portal user stored for its own session id, so that value has
        ' to be written on the same connection before the call.
        Sql(App, "CREATE PROCEDURE pQuienLlama @Ret varchar(max) OUTPUT AS SET @Ret = (SELECT m6UserPortal FROM Ventas_m6.dbo.m6UserPortal WHERE SPID = @@SPID)")

        Dim o As Datos.DatosBDD = Datos.ObtenerOutputSP("", App, Server, "", App, "pQuienLlama", Vars("m6UserPortal", "maria", "m6BDD", App), False)

        ' 'maria' only comes back if the m6UserPortal variable was stored for the session that ran
        ' the procedure.
        Assert.Equal("maria", o.Valor)
    End Sub

End Class

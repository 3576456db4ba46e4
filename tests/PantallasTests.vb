''' <summary>Jobs 9, 10, 12 and 20 of shared/jobs.md: screen definitions, their parts, checks and keys.</summary>
Public Class PantallasTests

    ''' <summary>
    ''' This is the profile given to every read and stored with the saved filter, so the filter
    ''' matches those reads.
    ''' </summary>
    Private Const Perfil As String = "PAN"
    Private nImagen As Integer
    ''' <summary>
    ''' These are the ids of the rows made in the constructor, used by the tests' inserts and
    ''' asserts.
    ''' </summary>
    Private nForm, nTexto, nBoton, nOpcion As Integer

    ''' <summary>A form of type H with a text box (and its action), a button with a picture, a label, an
    ''' option, an action, a multiform part, a dashboard panel and a saved filter.</summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so the IF guard keeps these labels from being
        ' inserted a second time.
        Sql(M6, "IF NOT EXISTS (SELECT * FROM m6Labels WHERE idLabel = 950) " &
                "INSERT m6Labels VALUES (950, 1, 'Pedido'), (951, 1, 'Cliente'), (952, 1, 'Buscar'), (953, 1, 'Nota'), (954, 1, 'Lineas'), (955, 1, 'Grabar'), (956, 1, 'Resumen')")
        ' Each id is taken back as the largest value of its identity column right after its
        ' insert.
        nImagen = CInt(Sql(M6, "INSERT m6Pictures (Picture) VALUES (@p0); SELECT max(auPicture) AS id FROM m6Pictures", New Byte() {5}).Rows(0)("id"))
        nForm = CInt(Sql(M6, "INSERT m6Forms (idTipoForm, idLabel) VALUES ('H', 950); SELECT max(auForm) AS id FROM m6Forms").Rows(0)("id"))
        nTexto = CInt(Sql(M6, "INSERT m6Controls (idTipoControl, idLabel) VALUES ('m6Text', 951); SELECT max(auControl) AS id FROM m6Controls").Rows(0)("id"))
        nBoton = CInt(Sql(M6, "INSERT m6Controls (idTipoControl, idLabel) VALUES ('m6Button', 952); SELECT max(auControl) AS id FROM m6Controls").Rows(0)("id"))
        Dim nNota As Integer = CInt(Sql(M6, "INSERT m6Controls (idTipoControl, idLabel) VALUES ('m6Label', 953); SELECT max(auControl) AS id FROM m6Controls").Rows(0)("id"))
        ' The text box opens form 77 with tooltip 'Nombre'; the button's Parámetros end, after
        ' three '·'-separated fields, with the picture id, and its Imagen2 is expected to hold
        ' that picture's bytes.
        Sql(M6, "INSERT m6Forms_Controls (idForm, idControl, Orden, Parámetros, idFormD, ToolTip) VALUES (@p0, @p1, 1, '', 77, 'Nombre'), (@p0, @p2, 2, @p4, NULL, NULL), (@p0, @p3, 3, '', NULL, NULL)",
            nForm, nTexto, nBoton, nNota, "a·b·c·" & nImagen)
        ' This is the text box's click action 'Buscar', calling pBuscar.
        Sql(M6, "INSERT m6Forms_Controls_Acciones VALUES (@p0, @p1, 'Buscar', 'Click', 'pBuscar')", nForm, nTexto)
        ' The option opens this same form and shows label 954 with the picture.
        nOpcion = CInt(Sql(M6, "INSERT m6Opciones (idForm, idLabel, idImagen) VALUES (@p0, 954, @p1); SELECT max(auOpción) AS id FROM m6Opciones", nForm, nImagen).Rows(0)("id"))
        Sql(M6, "INSERT m6Forms_Opciones (idForm, idOpción, Defecto) VALUES (@p0, @p1, 1)", nForm, nOpcion)
        ' The login fields, action 3 and user u1, are read back by LasPartesDelFormularioUnaAUna.
        Sql(M6, "INSERT m6Forms_Acciones (idForm, idAcción, idLabel, ObjetoDB, m6LoginAcción, m6LoginUserID) VALUES (@p0, 'Grabar', 955, 'pGrabar', 3, 'u1')", nForm)
        ' The multiform and the panel both use the form's own id; VSplit 1 comes back as True and
        ' panel label 956 as 'Resumen'.
        Sql(M6, "INSERT m6Multiforms (idMultiform, idForm, Filas, VSplit, HSplit) VALUES (@p0, @p0, 2, 1, 0); INSERT m6Paneles VALUES (@p0, 1, 956, 0, 0, 1, 2)", nForm)
        ' The saved filter is for user ana, profile PAN and this form, the same values Leer
        ' passes.
        Sql(M6, "INSERT m6Usuarios_Perfiles_Entorno VALUES ('ana', @p1, @p0, 'Abiertos', 'Estado=1')", nForm, Perfil)
    End Sub

    Private Function Leer(Optional aClaves As List(Of Datos.Clave) = Nothing) As Datos.DatosForm
        ' Language 1, profile PAN and user ana; the 'Perfil' text only becomes the title for form
        ' 0, as the menu test shows, and aClaves is passed on as given, Nothing when omitted.
        Return Datos.LeerForm2(Server, "", App, nForm, 1, Perfil, "ana", "", "Perfil", "E1", aClaves)
    End Function

    <Fact>
    Public Sub LeerForm2DevuelveElFormularioCompleto()
        Dim o As Datos.DatosForm = Leer()

        Assert.Equal("H"c, o.Form.Tipo)
        Assert.Equal("Pedido", o.Form.Titulo)
        ' Controls come in their Orden, 1 to 3.
        Assert.Equal({"Cliente", "Buscar", "Nota"}, o.Controles.Select(Function(c) c.Label))
        Dim oTexto As Datos.Control = o.Controles(0)
        Assert.Equal("m6Text", oTexto.Tipo)
        ' Without a row in m6FormControls_ObligatorioNoVisible a control is visible, enabled and
        ' not required.
        Assert.True(oTexto.Visible AndAlso oTexto.Enabled AndAlso Not oTexto.Obligatorio)
        Assert.Equal(77, oTexto.FormD)
        Assert.Equal("pBuscar", Assert.Single(oTexto.AccionesControl).ObjetoDB)
        ' The button's Imagen2 comes from the picture id in its Parámetros.
        Assert.Equal(New Byte() {5}, o.Controles(1).Imagen2)
        Assert.Equal("Lineas", Assert.Single(o.Opciones).Descripcion)
        Dim oAccion As Datos.Accion = Assert.Single(o.Acciones)
        Assert.Equal("Grabar", oAccion.Descripcion)
        ' The insert gives no value for it, yet EnableIns is expected to be True.
        Assert.True(oAccion.EnableIns)
        Assert.True(Assert.Single(o.MultiForms).VSplit)
        Assert.Equal("Resumen", Assert.Single(o.Dashboards).Label)
        Assert.Equal("Estado=1", Assert.Single(o.OpcionesUsuario).Filtro)
        ' Each read of the button's picture gives its connection back, so reading again opens no more.
        Dim nConexiones As Integer = ConexionesAbiertas()
        For i As Integer = 1 To 3
            Leer()
        Next
        ' The lower bound of 0 lets other connections close in the meantime; only a count above
        ' the first one fails.
        Assert.InRange(ConexionesAbiertas(), 0, nConexiones)
    End Sub

    <Fact>
    Public Sub LeerForm2DelFormularioCeroDevuelveElMenu()
        ' Profile MEN gets a title labelled 956 ('Resumen') that holds the option, and form 0
        ' reads that menu.
        Sql(M6, "INSERT m6Títulos (idLabel) VALUES (956); INSERT m6Perfiles_Títulos SELECT 'MEN', max(auTítulo) FROM m6Títulos")
        Sql(M6, "INSERT m6Perfiles_Títulos_Opciones (idPerfil, idTítulo, idOpción) SELECT 'MEN', max(auTítulo), @p0 FROM m6Títulos", nOpcion)

        ' Form 0 with profile MEN: 'Menú' becomes the menu's title.
        Dim o As Datos.DatosForm = Datos.LeerForm2(Server, "", App, 0, 1, "MEN", "ana", "", "Menú", "E1", Nothing)

        Assert.Equal("Menú", o.Form.Titulo)
        ' The title comes first, as an entry of its own, and then its option: 'Resumen', then
        ' 'Lineas'.
        Assert.Equal({"Resumen", "Lineas"}, o.Opciones.Select(Function(p) p.Descripcion))
        ' The title entry and its option carry the same ID.
        Assert.Equal(o.Opciones(0).ID, o.Opciones(1).ID)
        ' The option keeps the form it opens and its picture bytes.
        Assert.Equal(nForm, o.Opciones(1).Form)
        Assert.Equal(New Byte() {5}, o.Opciones(1).Imagen)
    End Sub

    <Fact>
    Public Sub LasClavesSoloQuitanYCambianAlAlcanzarSuValor()
        ' Facturas holds 1 and 2, so the value '2' reaches the key below and '3' does not; the
        ' guard lets each test instance run this.
        Sql(App, "IF OBJECT_ID('Facturas') IS NULL BEGIN CREATE TABLE Facturas (id int) INSERT Facturas VALUES (1), (2) END")
        ' Once reached, the key removes action pGrabar and option nOpcion, and gives the text box
        ' Visible 2, Obligatorio 1 and Click 2, which hide it, make it required and take its FormD
        ' to 0.
        Dim Clave = Function(sValor As String) New List(Of Datos.Clave) From {New Datos.Clave With {.TableName = "Facturas", .Valor = sValor,
            .ObjetosDB = New List(Of String) From {"pGrabar"}, .Opciones = New List(Of Integer) From {nOpcion},
            .Controls = New List(Of Datos.ControlK) From {New Datos.ControlK With {.ID = nTexto, .Visible = 2, .Obligatorio = 1, .Click = 2}}}}

        Dim oAlcanzada As Datos.DatosForm = Leer(Clave("2"))
        Dim oSinAlcanzar As Datos.DatosForm = Leer(Clave("3"))

        Assert.Empty(oAlcanzada.Acciones)
        Assert.Empty(oAlcanzada.Opciones)
        Assert.False(oAlcanzada.Controles(0).Visible)
        Assert.True(oAlcanzada.Controles(0).Obligatorio)
        Assert.Equal(0, oAlcanzada.Controles(0).FormD)
        ' With value '3' the key isn't reached, so the form stays as defined.
        Assert.Single(oSinAlcanzar.Acciones)
        Assert.Single(oSinAlcanzar.Opciones)
        Assert.True(oSinAlcanzar.Controles(0).Visible)
    End Sub

    <Fact>
    Public Sub LasPartesDelFormularioUnaAUna()
        Assert.Equal("Pedido", Datos.LeerDatosForm(Server, "", App, nForm, 1).Titulo)
        ' A form id with no row gives a blank type instead of failing.
        Assert.Equal(" "c, Datos.LeerDatosForm(Server, "", App, -1, 1).Tipo)
        Dim oAccion As Datos.Accion = Assert.Single(Datos.LeerFormAcciones(Server, "", App, nForm, 1, Perfil, ""))
        Assert.Equal(3, oAccion.m6LoginAcción)
        Assert.Equal("u1", oAccion.m6LoginUserID)
        Dim aControles As List(Of Datos.Control) = Datos.LeerFormControles(Server, "", App, nForm, 1, Perfil, "")
        ' All three controls come back, and the text box keeps its action.
        Assert.Equal(3, aControles.Count)
        Assert.Equal("Buscar", Assert.Single(aControles(0).AccionesControl).Accion)
        ' An option whose label has no text comes with an empty description, and the options after it still come.
        Sql(M6, "INSERT m6Opciones (idForm, idLabel) VALUES (@p0, 959); INSERT m6Forms_Opciones (idForm, idOpción, Orden) SELECT @p0, max(auOpción), 1 FROM m6Opciones", nForm)
        Dim aOpciones As List(Of Datos.Opcion) = Datos.LeerFormOpciones2(Server, "", App, nForm, 1, Perfil, "", "ana", "E1")
        Assert.Equal({"Lineas", ""}, aOpciones.Select(Function(p) p.Descripcion))
        Dim oOpcion As Datos.Opcion = aOpciones(0)
        ' Defecto was set in m6Forms_Opciones, and TipoForm is the type of the form the option
        ' opens.
        Assert.True(oOpcion.Defecto)
        Assert.Equal("H"c, oOpcion.TipoForm)
    End Sub

    <Fact>
    Public Sub MarcarYDesmarcarObligatoriosYOcultos()
        ' One control is listed as one that can be made required, and it starts unchecked.
        Assert.False(Assert.Single(Datos.GetFormControlsObligatorios(Server, "", App, nForm, 1, Perfil, "")).Check)

        ' Each Act call returns True when its mark is stored.
        Assert.True(Datos.ActFormControlsObligatorios("", App, Server, "", App, nForm, nTexto, True))
        Assert.True(Datos.ActFormControlsNoVisible("", App, Server, "", App, nForm, nBoton, True))

        Assert.True(Assert.Single(Datos.GetFormControlsObligatorios(Server, "", App, nForm, 1, Perfil, "")).Check)
        Dim aOcultos As List(Of Datos.FormControlsCheck) = Datos.GetFormControlsNoVisible(Server, "", App, nForm, 1, Perfil, "")
        ' The text box isn't in the list of controls that can be hidden.
        Assert.DoesNotContain(aOcultos, Function(c) c.Control = nTexto)
        Assert.True(aOcultos.Single(Function(c) c.Control = nBoton).Check)
        ' A full read shows both marks: the text box required and the button hidden.
        Dim o As Datos.DatosForm = Leer()
        Assert.True(o.Controles(0).Obligatorio)
        Assert.False(o.Controles(1).Visible)

        ' Passing False removes each mark, so afterwards the form has no row left in
        ' m6FormControls_ObligatorioNoVisible.
        Datos.ActFormControlsObligatorios("", App, Server, "", App, nForm, nTexto, False)
        Datos.ActFormControlsNoVisible("", App, Server, "", App, nForm, nBoton, False)
        Assert.Equal(0, CInt(Sql(M6, "SELECT count(*) AS n FROM m6FormControls_ObligatorioNoVisible WHERE idForm = @p0", nForm).Rows(0)("n")))
    End Sub

End Class

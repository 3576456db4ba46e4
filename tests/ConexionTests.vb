''' <summary>Job 1 of shared/jobs.md: reaching the server, its failover partner and its name.</summary>
Public Class ConexionTests

    <Fact>
    Public Sub SinServidorLasLecturasDevuelvenSusValoresVacios()
        Dim sServer As String = "127.0.0.1," & PuertoLibre()

        ' Nothing listens on that loopback port, so both reads fail to connect and give their
        ' empty values instead of throwing: no languages, and a version of "?".
        Assert.Empty(Datos.GetIdiomas(sServer, "", App))
        Assert.Equal("?", Datos.LeerVersion(sServer, "", App))
    End Sub

    <Fact>
    Public Sub LaBaseM6SeDeduceDelNombreQueSePasa()
        For Each sBDD As String In {App, M6, M6 & "_Standard"}
            ' Each of the three names gives the same two languages, so the database read is
            ' derived from the name passed.
            Assert.Equal(2, Datos.GetIdiomas(Server, "", sBDD).Count)
        Next
    End Sub

    <Fact>
    Public Sub HelpServerDevuelveElNombreDelServidorOElQueSeLePasa()
        Dim sSinServidor As String = "127.0.0.1," & PuertoLibre()

        Assert.Equal(Nombre, Datos.HelpServer(Server, "", App))
        Assert.Equal(sSinServidor, Datos.HelpServer(sSinServidor, "", App))
    End Sub

    <Fact>
    Public Sub ConPrincipalCaidoSeConectaAlFailoverPartner()
        Dim oEspejo As New SqlServerStandIn.Server(0, "ESPEJO", Server)
        oEspejo.AddDatabase(App)
        Try
            ' The principal address points at a free port and the partner at ESPEJO, so getting
            ' ESPEJO as the server name shows the failover partner was used.
            Dim o As Datos.DatosTable = Datos.DeSQLaTable("", App, "127.0.0.1," & PuertoLibre(), "127.0.0.1," & oEspejo.Port, App, "SELECT @@SERVERNAME AS Servidor", Vars(), SinImagenes(), False)

            Assert.Equal("ESPEJO", CStr(o.Table.Tables(0).Rows(0)("Servidor")))
        Finally
            oEspejo.Stop()
        End Try
    End Sub

End Class

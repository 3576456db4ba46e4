''' <summary>Jobs 14 to 18 of shared/jobs.md: saved filters, last and top record, locks, messages, tasks, audit.</summary>
Public Class RegistroTests

    <Fact>
    Public Sub LosFiltrosGuardadosSeReemplazanYSeBorran()
        ' Filtros is a lambda, so each call rereads the saved options and the list can be compared
        ' before and after the deletion; each option is flattened to "Nombre=Filtro".
        Dim Filtros = Function() Datos.LeerForm2(Server, "", App, 4242, 1, "FIL", "ana", "", "", "", Nothing).OpcionesUsuario.Select(Function(f) f.Nombre & "=" & f.Filtro)

        Assert.True(Datos.GrabarPerfilEntornoUsuario("", App, Server, "", App, 4242, "FIL", "ana", "Abiertos", "Estado=1"))
        ' Saving the same name again replaces the earlier filter, so only "Abiertos=Estado=2" is
        ' listed.
        Assert.True(Datos.GrabarPerfilEntornoUsuario("", App, Server, "", App, 4242, "FIL", "ana", "Abiertos", "Estado=2"))
        Assert.True(Datos.GrabarPerfilEntornoUsuario("", App, Server, "", App, 4242, "FIL", "ana", "Todos", ""))
        Assert.Equal({"Abiertos=Estado=2", "Todos="}, Filtros())

        Assert.True(Datos.BorrarPerfilEntornoUsuario("", App, Server, "", App, 4242, "FIL", "ana", "Abiertos"))
        Assert.Equal({"Todos="}, Filtros())
    End Sub

    <Fact>
    Public Sub LeerLastTopDevuelveElUltimoOElMasRepetido()
        ' A1 is saved twice, so it is the most repeated code, while C3 is the last one saved.
        For Each sCodigo As String In {"A1", "B2", "A1", "C3"}
            Datos.GrabarLastTop("", App, Server, "", App, "LT", "eva", 7, sCodigo)
        Next

        ' "L" returns the last code saved and "T" the most repeated one.
        Assert.Equal("C3", Datos.LeerLastTop(Server, "", App, "L", "LT", "eva", 7))
        Assert.Equal("A1", Datos.LeerLastTop(Server, "", App, "T", "LT", "eva", 7))
        ' Key 8 has nothing saved, so an empty string comes back.
        Assert.Equal("", Datos.LeerLastTop(Server, "", App, "L", "LT", "eva", 8))
    End Sub

    <Fact>
    Public Sub LockM6FormBloqueaYDiceQuienTieneElBloqueo()
        Assert.Equal("", Datos.LockM6Form("", App, Server, "", App, True, "Pedidos", "P-1", "u1"))
        ' A repeated lock by the same user still returns an empty string, so the holder is not
        ' refused.
        Assert.Equal("", Datos.LockM6Form("", App, Server, "", App, True, "Pedidos", "P-1", "u1"))

        ' When another user asks, the reply carries the holder on its first line and the lock time
        ' on its second; the time must fall within a minute of now.
        Dim aOcupado As String() = Datos.LockM6Form("", App, Server, "", App, True, "Pedidos", "P-1", "u2").Split(vbCrLf)
        Assert.Equal("u1", aOcupado(0).TrimEnd())
        Assert.True(Math.Abs((CDate(aOcupado(1)) - Now).TotalMinutes) < 1)

        ' Once u1 unlocks, u2 can take the lock.
        Assert.Equal("", Datos.LockM6Form("", App, Server, "", App, False, "Pedidos", "P-1", "u1"))
        Assert.Equal("", Datos.LockM6Form("", App, Server, "", App, True, "Pedidos", "P-1", "u2"))
    End Sub

    <Fact>
    Public Sub LosMensajesSeEnvianSeListanYLosDeTareasPasanAEnviados()
        ' Each call rereads the pending messages of a user and keeps only the Texto column of the
        ' first table.
        Dim Pendientes = Function(sUser As String) Datos.LeerMensajeM6(Server, "", App, sUser).Table.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Texto")))

        Datos.EnviarMensajeM6("", App, Server, "", App, "rosa", "juan", "Hola")
        Datos.EnviarMensajeM6("", App, Server, "", App, "rosa", "juan", "Tareas")

        Assert.Equal({"Hola", "Tareas"}, Pendientes("rosa"))
        ' Both messages are listed under "rosa", the first of the two user arguments, and none
        ' under "juan".
        Assert.Empty(Pendientes("juan"))
        Assert.Equal("Tareas", Datos.LeerMensaje(Server, "", App, "", "Tasks", 1).Texto)
        ' MensajeM6Tarea takes the "Tareas" message out of the pending list and leaves "Hola".
        Datos.MensajeM6Tarea(App, Server, "", App, "rosa")
        Assert.Equal({"Hola"}, Pendientes("rosa"))
    End Sub

    <Fact>
    Public Sub CrearTareaM6SinInicioLaFechaConLaHoraActual()
        ' With Nothing as the start, the task is dated at the current time; an argument of 0 gives
        ' Avisar false and 15 gives true.
        Datos.CrearTareaM6("", App, Server, "", App, "teo", "Llamar", Nothing, 0)
        Datos.CrearTareaM6("", App, Server, "", App, "teo", "Visitar", New Date(2027, 1, 2, 9, 30, 0), 15)

        ' Ordering by auTarea puts "Llamar" at index 0.
        Dim aTareas As DataRowCollection = Sql(M6, "SELECT Texto, FechaHora, Avisar FROM m6TareasM6 WHERE Usuario = 'teo' ORDER BY auTarea").Rows
        Assert.True(Math.Abs((CDate(aTareas(0)("FechaHora")) - Now).TotalMinutes) < 1)
        Assert.False(CBool(aTareas(0)("Avisar")))
        Assert.Equal(New Date(2027, 1, 2, 9, 30, 0), CDate(aTareas(1)("FechaHora")))
        Assert.True(CBool(aTareas(1)("Avisar")))
    End Sub

    <Fact>
    Public Sub LogM6YLogPrintExportGrabanUnaFilaPorLlamada()
        Datos.LogM6("", App, Server, "", App, "lia", "Pedidos", 9, "antes", "después", "v=1", "1,2", "P-9", "Grabar")
        Datos.LogPrintExport("", App, Server, "", App, "lia", "lia@x.es", 9, "pPedidos", 120, "v=1", "Estado=1", "1,2")

        ' Assert.Single proves that each call writes exactly one row.
        Dim oLog As DataRow = Assert.Single(Sql(M6, "SELECT * FROM m6LogM6 WHERE m6User = 'lia'").Rows.Cast(Of DataRow)())
        Assert.Equal("después", CStr(oLog("ValorP")))
        Assert.Equal("Grabar", CStr(oLog("Acción")))
        Dim oExport As DataRow = Assert.Single(Sql(M6, "SELECT * FROM m6LogPrintExport WHERE Usuario = 'lia'").Rows.Cast(Of DataRow)())
        Assert.Equal(120, CInt(oExport("Registros")))
        Assert.Equal("Estado=1", CStr(oExport("Filter")))
    End Sub

End Class

''' <summary>Jobs 2-5 of shared/jobs.md: a caller's procedure or SQL, against the stand-in.</summary>
Public Class ProcedimientosTests

    ''' <summary>
    ''' xUnit runs the constructor before each test; the OBJECT_ID guard creates and fills Clientes
    ''' only once, so Ana gets id 1 and Luis id 2.
    ''' </summary>
    Public Sub New()
        Sql(App, "IF OBJECT_ID('Clientes') IS NULL BEGIN " &
                 "CREATE TABLE Clientes (id int IDENTITY(1,1) PRIMARY KEY, Nombre varchar(20), Alta datetime, Importe decimal(10,2), Activo bit, Foto varbinary(max)) " &
                 "INSERT Clientes (Nombre, Alta, Importe, Activo) VALUES ('Ana', '2024-01-10 00:00:00.000', 50, 1), ('Luis', '2024-03-01 00:00:00.000', 20, 1) END")
    End Sub

    <Fact>
    Public Sub DeSQLaTableDevuelveCadaSelectComoUnaTabla()
        Dim o As Datos.DatosTable = Datos.DeSQLaTable("", App, Server, "", App, "SELECT Nombre FROM Clientes WHERE id <= 2 ORDER BY id; SELECT count(*) AS n FROM Clientes WHERE id <= 2", Vars(), SinImagenes(), True)

        ' A batch that runs gives ReturnValue 0, and each SELECT becomes one table, in order.
        Assert.Equal(0, o.ReturnValue)
        Assert.Equal(2, o.Table.Tables.Count)
        Assert.Equal("Luis", CStr(o.Table.Tables(0).Rows(1)("Nombre")))
        Assert.Equal(2, CInt(o.Table.Tables(1).Rows(0)("n")))
        ' The SQL text that ran is written to the log.
        Assert.Contains("SELECT Nombre FROM Clientes", o.Log)
    End Sub

    <Fact>
    Public Sub DeSQLaTableConSqlErroneoDevuelveMenosUnoYElError()
        Dim o As Datos.DatosTable = Datos.DeSQLaTable("", App, Server, "", App, "SELECT * FROM NoExiste", Vars(), SinImagenes(), True)

        ' On failure ReturnValue is -1 and no DataSet comes back.
        Assert.Equal(-1, o.ReturnValue)
        Assert.Null(o.Table)
        ' Without an m6Idioma variable TratarErrorIns logs nothing and gives "-1".
        Assert.Equal("-1", o.MsgError)
        ' The server's error text reaches the log.
        Assert.Contains("Invalid object name 'NoExiste'", o.Log)
    End Sub

    <Fact>
    Public Sub DeSPaTableLlenaLosParametrosDesdeLasVariablesPorTipo()
        ' Each parameter has its own SQL type and is filled from the variable of the same name.
        Sql(App, "CREATE PROCEDURE pClientesDesde @Cliente varchar(20), @Desde datetime, @Importe decimal(10,2), @Activo bit AS " &
                 "BEGIN SELECT Nombre, Importe FROM Clientes WHERE Nombre = @Cliente AND Alta >= @Desde AND Importe >= @Importe AND Activo = @Activo; " &
                 "SELECT count(*) AS Total FROM Clientes WHERE Alta >= @Desde END")

        ' The variables are text and are converted to each parameter's type, such as '20' to
        ' decimal and '1' to bit.
        Dim o As Datos.DatosTable = Datos.DeSPaTable(App, Server, "", App, "pClientesDesde", Vars("Cliente", "Luis", "Desde", "2024-02-01", "Importe", "20", "Activo", "1"), SinImagenes(), True)

        Assert.Equal(0, o.ReturnValue)
        Assert.Equal(2, o.Table.Tables.Count)
        ' Only Luis meets all four conditions, so the first table holds his row.
        Assert.Equal(20.0, CDbl(o.Table.Tables(0).Rows(0)("Importe")))
        Assert.Equal(1, CInt(o.Table.Tables(1).Rows(0)("Total")))
        ' Each parameter is logged as '@Name = value', text in quotes, and all but the last end
        ' with a comma before the line break.
        Assert.Contains("@Cliente = 'Luis'," & vbCrLf, o.Log)
        Assert.Contains("@Activo = 1" & vbCrLf, o.Log)
    End Sub

    <Fact>
    Public Sub ActualizarBDDDevuelveElReturnYRellenaVaciosEImagenes()
        Sql(App, "CREATE PROCEDURE pAltaCliente @Nombre varchar(20), @Importe decimal(10,2), @Alta datetime, @Foto varbinary(max), @m6TimeOut int = 0 AS " &
                 "BEGIN INSERT Clientes (Nombre, Importe, Alta, Foto) VALUES (@Nombre, @Importe, @Alta, @Foto) RETURN (SELECT max(id) FROM Clientes) END")

        ' The empty Importe becomes 0 and the blank Alta NULL, and Foto, given neither as a
        ' variable nor as an image, is also NULL.
        Dim o As Datos.DatosBDD = Datos.ActualizarBDD(App, Server, "", App, "pAltaCliente", Vars("Nombre", "Eva", "Importe", "", "Alta", " "), SinImagenes(), True)

        ' Success leaves MsgError empty, and with no OUTPUT parameter Variable stays empty.
        Assert.Equal("", o.MsgError)
        ' The procedure returns the new id, which comes back in ReturnValue.
        Dim oFila As DataRow = Sql(App, "SELECT * FROM Clientes WHERE id = @p0", o.ReturnValue).Rows(0)
        Assert.Equal("Eva", CStr(oFila("Nombre")))
        Assert.Equal(0.0, CDbl(oFila("Importe")))
        Assert.True(IsDBNull(oFila("Alta")))
        Assert.True(IsDBNull(oFila("Foto")))
        Assert.Equal("", o.Variable)
        Assert.Contains("@RETURN_VALUE = " & o.ReturnValue, o.Log)
        ' The m6TimeOut variable is the command's timeout and goes to the procedure as its value.
        Sql(App, "CREATE PROCEDURE pTimeOut @m6TimeOut int = 0 AS RETURN @m6TimeOut")
        Assert.Equal(45, Datos.ActualizarBDD(App, Server, "", App, "pTimeOut", Vars("m6TimeOut", "45"), SinImagenes(), False).ReturnValue)
    End Sub

    <Fact>
    Public Sub ActualizarBDDConParametroOutputDevuelveElReturnEnValor()
        Sql(App, "CREATE PROCEDURE pCuentaClientes @Nombre varchar(20), @Foto varbinary(max), @Total int OUTPUT AS " &
                 "BEGIN SET @Total = (SELECT count(*) FROM Clientes) UPDATE Clientes SET Foto = @Foto WHERE Nombre = @Nombre RETURN 7 END")

        ' The '(Image)' value makes Foto take the bytes passed under the same name among the
        ' images.
        Dim o As Datos.DatosBDD = Datos.ActualizarBDD(App, Server, "", App, "pCuentaClientes", Vars("Nombre", "Ana", "Foto", "(Image)"), Imagen("Foto", {9, 8}), False)

        ' With an OUTPUT parameter, the return value 7 comes back as text in Valor, Variable names
        ' that parameter, and ReturnValue stays 0.
        Assert.Equal("Total", o.Variable)
        Assert.Equal("7", o.Valor)
        Assert.Equal(0, o.ReturnValue)
        Assert.Equal(New Byte() {9, 8}, CType(Sql(App, "SELECT Foto FROM Clientes WHERE Nombre = 'Ana'").Rows(0)("Foto"), Byte()))
    End Sub

    <Fact>
    Public Sub ObtenerOutputSPDevuelveRetComoTextoOComoBytes()
        ' Both procedures hand back their result through @Ret, one as text and one as bytes.
        Sql(App, "CREATE PROCEDURE pNombreCliente @id int, @Ret varchar(max) OUTPUT AS SET @Ret = (SELECT Nombre FROM Clientes WHERE id = @id)")
        Sql(App, "CREATE PROCEDURE pFotoCliente @Nombre varchar(20), @Ret varbinary(max) OUTPUT AS SET @Ret = (SELECT Foto FROM Clientes WHERE Nombre = @Nombre)")
        Sql(App, "UPDATE Clientes SET Foto = @p0 WHERE Nombre = 'Luis'", New Byte() {4, 5, 6})

        ' ObtenerOutputSP gives @Ret as text in Valor, and ObtenerOutputImageSP gives it as bytes
        ' in Image.
        Dim oTexto As Datos.DatosBDD = Datos.ObtenerOutputSP("", App, Server, "", App, "pNombreCliente", Vars("id", "2"), True)
        Dim oBytes As Datos.DatosBDD = Datos.ObtenerOutputImageSP("", App, Server, "", App, "pFotoCliente", Vars("Nombre", "Luis"), False)

        Assert.Equal("Luis", oTexto.Valor)
        Assert.Equal("Ret", oTexto.Variable)
        ' The output is logged unquoted as '@Ret = value'.
        Assert.Contains("@Ret = Luis", oTexto.Log)
        Assert.Equal(New Byte() {4, 5, 6}, oBytes.Image)
    End Sub

    <Fact>
    Public Sub ErrorDeUnProcedimientoLlegaAMsgErrorSinValor()
        ' RAISERROR at severity 16 makes the call fail.
        Sql(App, "CREATE PROCEDURE pFalla @Ret varchar(max) OUTPUT AS RAISERROR('No hay datos', 16, 1)")

        Dim o As Datos.DatosBDD = Datos.ObtenerOutputSP("", App, Server, "", App, "pFalla", Vars(), True)

        ' With no m6Idioma variable, MsgError is '-1' and Valor stays empty.
        Assert.Equal("-1", o.MsgError)
        Assert.Equal("", o.Valor)
        ' The server's message appears in brackets in the log.
        Assert.Contains("(No hay datos)", o.Log)
    End Sub

    <Fact>
    Public Sub LosTiposLleganYVuelvenComoSeEnviaron()
        ' There is one parameter for each type, and each is selected straight back so the round
        ' trip can be compared.
        Sql(App, "CREATE PROCEDURE pTipos @vc varchar(10), @ch char(3), @nv nvarchar(10), @i int, @ti tinyint, @b bit, @dt datetime, " &
                 "@de decimal(10,2), @f float, @vb varbinary(10), @vm varchar(max), @nulo datetime, @vacio varchar(5) AS " &
                 "SELECT @vc AS vc, @ch AS ch, @nv AS nv, @i AS i, @ti AS ti, @b AS b, @dt AS dt, @de AS de, @f AS f, @vb AS vb, @vm AS vm, @nulo AS nulo, @vacio AS vacio")
        ' At 9000 characters this is past the 8000-character limit of varchar(n), so @vm needs
        ' varchar(max).
        Dim sLargo As New String("x"c, 9000)

        Dim o As Datos.DatosTable = Datos.DeSPaTable(App, Server, "", App, "pTipos",
            Vars("vc", "abc", "ch", "xy", "nv", "ñandú", "i", "-5", "ti", "200", "b", "1", "dt", "2024-02-03 04:05:06", "de", "12.34",
                 "f", "1.5", "vb", "(Image)", "vm", sLargo, "nulo", "", "vacio", ""), Imagen("vb", {0, 255}), False)

        Dim r As DataRow = o.Table.Tables(0).Rows(0)
        Assert.Equal("abc", CStr(r("vc")))
        ' char(3) pads 'xy' with a trailing space, hence TrimEnd.
        Assert.Equal("xy", CStr(r("ch")).TrimEnd())
        Assert.Equal("ñandú", CStr(r("nv")))
        Assert.Equal(-5, CInt(r("i")))
        ' 200 fits in tinyint, whose range is 0 to 255.
        Assert.Equal(200, CInt(r("ti")))
        Assert.Equal(1, CInt(r("b")))
        Assert.Equal(New Date(2024, 2, 3, 4, 5, 6), CDate(r("dt")))
        Assert.Equal(12.34, CDbl(r("de")), 6)
        Assert.Equal(1.5, CDbl(r("f")))
        Assert.Equal(New Byte() {0, 255}, CType(r("vb"), Byte()))
        Assert.Equal(sLargo, CStr(r("vm")))
        ' An empty variable arrives as NULL for the datetime parameter and for the varchar
        ' parameter alike.
        Assert.True(IsDBNull(r("nulo")))
        Assert.True(IsDBNull(r("vacio")))
    End Sub

    <Fact>
    Public Sub ValorKSeCumpleAlAlcanzarElValor()
        Sql(App, "CREATE TABLE Licencias (id int)")
        Sql(App, "INSERT Licencias VALUES (1), (2), (3)")

        ' With rows 1, 2 and 3 in Licencias, the value '3' is reached and '4' is not.
        Assert.True(Datos.ValorK(Server, "", App, "Licencias", "3"))
        Assert.False(Datos.ValorK(Server, "", App, "Licencias", "4"))
    End Sub

End Class

Public Class SinServidorTests

    <Fact>
    Public Sub SinServidorLasLecturasDevuelvenSusValoresVacios()
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim nPuerto As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Dim sServer As String = "127.0.0.1," & nPuerto

        Assert.Empty(Datos.GetIdiomas(sServer, "", "Ventas"))
        Assert.Equal("?", Datos.LeerVersion(sServer, "", "Ventas"))
    End Sub

End Class

' A calling program: prints the version of an application's m6 database and its languages.
'   dotnet run --project example -- 127.0.0.1,14330 Ventas
Module Program

    Sub Main(aArgs As String())
        Dim sServer As String = aArgs(0)
        Dim sBDD As String = aArgs(1)
        Console.WriteLine("Version: " & Datos.LeerVersion(sServer, "", sBDD))
        For Each oIdioma As Datos.Idioma In Datos.GetIdiomas(sServer, "", sBDD)
            Console.WriteLine(oIdioma.ID & " " & oIdioma.ISO & " " & oIdioma.Descripcion)
        Next
    End Sub

End Module

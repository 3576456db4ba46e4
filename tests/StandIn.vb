<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in, started once in this process on a free port with the app database
''' "Ventas" (empty) and its companion "Ventas_m6" (src/m6.sql). Datos reaches it as "127.0.0.1,port",
''' which NameConecta maps to the Elvitor setting.
''' </summary>
Public Module StandIn
    Public Const App As String = "Ventas"
    Public Const M6 As String = "Ventas_m6"
    Public Const Nombre As String = "STANDIN"

    Private ReadOnly oServidor As New Lazy(Of SqlServerStandIn.Server)(
        Function()
            Dim sCarpeta As String = AppContext.BaseDirectory
            While Not File.Exists(Path.Combine(sCarpeta, "src", "m6.sql"))
                sCarpeta = Path.GetDirectoryName(sCarpeta)
            End While
            Dim o As New SqlServerStandIn.Server(0, Nombre)
            o.AddDatabase(App)
            o.AddDatabase(M6, Path.Combine(sCarpeta, "src", "m6.sql"))
            Return o
        End Function)

    Public ReadOnly Property Server As String
        Get
            Return "127.0.0.1," & oServidor.Value.Port
        End Get
    End Property

    ''' <summary>The client connections open to the stand-in now, those resting in a pool included.</summary>
    Public Function ConexionesAbiertas() As Integer
        Dim nPuerto As Integer = oServidor.Value.Port
        Return NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().Count(
            Function(c) c.RemoteEndPoint.Port = nPuerto AndAlso c.State = NetworkInformation.TcpState.Established)
    End Function

    Public Function PuertoLibre() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim nPuerto As Integer = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Return nPuerto
    End Function

    ''' <summary>Runs a batch in a database through a plain SqlConnection and returns its first table.</summary>
    Public Function Sql(sBDD As String, sSql As String, ParamArray aValores As Object()) As DataTable
        Using oCn As New SqlConnection("data source=" & Server & ";initial catalog=" & sBDD & ";user id=test;password=test")
            Using oCmd As New SqlCommand(sSql, oCn)
                For i As Integer = 0 To aValores.Length - 1
                    oCmd.Parameters.AddWithValue("@p" & i, aValores(i))
                Next
                Dim oDs As New DataSet
                Using oDa As New SqlDataAdapter(oCmd)
                    oDa.Fill(oDs)
                End Using
                Return If(oDs.Tables.Count > 0, oDs.Tables(0), Nothing)
            End Using
        End Using
    End Function

    ''' <summary>Variables from name/value pairs.</summary>
    Public Function Vars(ParamArray aPares As String()) As List(Of Datos.Variable)
        Dim aVars As New List(Of Datos.Variable)
        For i As Integer = 0 To aPares.Length - 2 Step 2
            aVars.Add(New Datos.Variable With {.Nombre = aPares(i), .Valor = aPares(i + 1)})
        Next
        Return aVars
    End Function

    Public Function Imagen(sNombre As String, aBytes As Byte()) As List(Of Datos.VariableImage)
        Return New List(Of Datos.VariableImage) From {New Datos.VariableImage With {.Nombre = sNombre, .Valor = New MemoryStream(aBytes)}}
    End Function

    Public Function SinImagenes() As List(Of Datos.VariableImage)
        Return New List(Of Datos.VariableImage)
    End Function
End Module

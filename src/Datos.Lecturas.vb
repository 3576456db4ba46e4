' Reads setup values from SQL Server and writes two kinds of per-user settings. The values are the
' form and title assigned to a profile, the language list, colour sets, image bytes, form header
' data and per-control actions; the writes are a user's last form and code and a saved filter.
' Each public method gets a connection string from Conecta, opens its own SqlConnection (through
' AbrirConexión when it is not already open), runs one stored procedure or query, and maps the
' output parameter or filled DataTable into a plain value or object. Calls share no state.
' Exceptions raised while executing or filling are caught and discarded, so callers get the
' default set at the top of the method (0, an empty list, Nothing, a fresh ColoresM or a mostly
' blank Form). Only GrabarPerfilEntornoUsuario reports failure, through its Boolean result.
Imports System.Data.SqlClient

Partial Public Module Datos

#Region "Read"

    Public Function GetFormPrincipal(sServer As String, sFailover As String, sBDD As String, sPerfil As String) As Integer

        Dim nFormP As Integer = 0
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using cn As New SqlConnection(sCn)
            Using sqlCmd As New SqlCommand
                Try
                    With sqlCmd
                        .Connection = cn
                        If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6FormPrincipal"

                        ' The profile is sent as a five-character Char parameter.
                        Dim idParam As New SqlParameter("@Perfil", SqlDbType.Char, 5)
                        idParam.Value = sPerfil
                        .Parameters.Add(idParam)

                        Dim idParamForm As New SqlParameter("@Form", SqlDbType.Int)
                        ' @Form is InputOutput and starts as DBNull, so the procedure is expected
                        ' to fill it; if it stays NULL the IsDBNull check below keeps the default
                        ' 0.
                        idParamForm.Direction = ParameterDirection.InputOutput
                        idParamForm.Value = DBNull.Value
                        .Parameters.Add(idParamForm)

                        .ExecuteNonQuery()

                        If Not IsDBNull(.Parameters("@Form").Value) Then
                            nFormP = NInt(.Parameters("@Form").Value)
                        End If

                    End With
                Catch ex As Exception
                End Try

                ' These run after End Try, so the connection is closed whether or not the call
                ' succeeded.
                cn.Close()
                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        Return nFormP

    End Function
    ''' <summary>
    ''' Same output-parameter pattern as GetFormPrincipal, but m6FormSAT takes no profile, so one
    ''' value covers the whole database; 0 when NULL or on failure.
    ''' </summary>
    Public Function GetFormSAT(sServer As String, sFailover As String, sBDD As String) As Integer

        Dim nFormSAT As Integer = 0
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using cn As New SqlConnection(sCn)
            Using sqlCmd As New SqlCommand
                Try
                    With sqlCmd
                        .Connection = cn
                        If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6FormSAT"

                        Dim idParamForm As New SqlParameter("@Form", SqlDbType.Int)
                        idParamForm.Direction = ParameterDirection.InputOutput
                        idParamForm.Value = DBNull.Value
                        .Parameters.Add(idParamForm)

                        .ExecuteNonQuery()

                        If Not IsDBNull(.Parameters("@Form").Value) Then
                            nFormSAT = NInt(.Parameters("@Form").Value)
                        End If

                    End With
                Catch ex As Exception
                End Try

                cn.Close()
                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        Return nFormSAT

    End Function

    ''' <summary>
    ''' Loads every row of m6Idiomas into Idioma objects; if the query fails, dt stays empty and an
    ''' empty list is returned.
    ''' </summary>
    Public Function GetIdiomas(sServer As String, sFailover As String, sBDD As String) As List(Of Idioma)

        Dim lstIdiomas As New List(Of Idioma)
        Dim dt As New DataTable

        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using cn As New SqlConnection(sCn)
            Using sqlCmd As New SqlCommand
                Using sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
                    Try
                        With sqlCmd
                            .Connection = cn
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                            .CommandType = CommandType.Text
                            .CommandText = "SELECT * FROM m6Idiomas"

                        End With
                        ' Fill runs inside the Try, so a failed query leaves dt with no rows
                        ' rather than raising.
                        sqlDa.Fill(dt)
                    Catch ex As Exception
                    End Try
                End Using

                cn.Close()

                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        If Not IsNothing(dt) Then
            For Each rw As DataRow In dt.Rows
                Dim oIdioma As New Idioma
                With oIdioma
                    ' Mapping runs outside the Try, so a missing idIdioma or Nombre column throws
                    ' to the caller instead of being swallowed.
                    .ID = NInt(rw("idIdioma"))
                    .Descripcion = NStr(rw("Nombre"))
                    ' ISO is optional in the table: when the column is absent, every language gets
                    ' "es". For example, a table with only idIdioma and Nombre yields items that
                    ' all have ISO "es".
                    If dt.Columns.Contains("ISO") Then
                        .ISO = NStr(rw("ISO"))
                    Else
                        .ISO = "es"
                    End If
                End With

                lstIdiomas.Add(oIdioma)
            Next
        End If

        Return lstIdiomas

    End Function

    ''' <summary>
    ''' Returns the bytes in the first column of the first row that m6GetImage yields for image id
    ''' nImg. Returns Nothing when nImg is 0 or negative, no row comes back, or the call fails.
    ''' </summary>
    Private Function GetImage(sServer As String, sFailover As String, sBdd As String, nImg As Integer) As Byte()

        Conecta(sServer, sFailover, sBdd, True)
        Dim imgData As Byte() = Nothing

        ' An id of 0 or below means no image; the lookup overload passes 0 when its procedure
        ' fails, so that case ends here with Nothing and without running m6GetImage.
        If nImg > 0 Then
            Dim dt As New DataTable

            Using sqlCmd As New SqlCommand
                Dim sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
                Try
                    With sqlCmd
                        ' This connection is created inline rather than in a Using block, so it is
                        ' disposed explicitly through sqlCmd.Connection below.
                        .Connection = New SqlClient.SqlConnection(Conecta(sServer, sFailover, sBdd, True))
                        If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6GetImage"

                        .Parameters.AddWithValue("@ID", nImg)
                    End With
                    sqlDa.Fill(dt)
                    If dt.Rows.Count > 0 Then imgData = NBytes(dt.Rows(0)(0))
                Catch ex As Exception
                End Try

                ' The null-conditional covers the case where building the connection threw before
                ' Connection was assigned.
                sqlCmd.Connection?.Dispose()
                sqlCmd.Dispose()
            End Using
        End If

        Return imgData

    End Function
    ''' <summary>
    ''' Resolves an image id by running the stored procedure named in sSP with the session context
    ''' and reading its return value, then fetches the bytes through the id overload.
    ''' </summary>
    Private Function GetImage(sServer As String, sFailover As String, sBdd As String, sSP As String, nIdioma As Integer, sPerfil As String, sModelo As String, sUser As String, sEmpresa As String) As Byte()

        Dim sCn As String = Conecta(sServer, sFailover, sBdd, False)
        Dim nImg As Integer = 0

        Using cn As New SqlConnection(sCn)

            Using sqlCmd As New SqlCommand
                Try
                    With sqlCmd
                        .Connection = cn
                        If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = sSP

                        ' DeriveParameters asks the server for sSP's parameter list and needs an
                        ' open connection, which is why the connection is opened first. It creates
                        ' the @RETURN_VALUE entry read below. The procedure must declare each name
                        ' set next, or the indexer throws and nImg stays 0.
                        SqlCommandBuilder.DeriveParameters(sqlCmd)
                        .Parameters("@m6Idioma").Value = nIdioma
                        .Parameters("@m6Perfil").Value = sPerfil
                        .Parameters("@m6Modelo").Value = sModelo
                        .Parameters("@m6User").Value = sUser
                        .Parameters("@m6BDD").Value = sBdd
                        .Parameters("@Empresa").Value = sEmpresa

                        .ExecuteNonQuery()
                        ' The procedure's integer return value is taken as the image id.
                        nImg = CInt(sqlCmd.Parameters("@RETURN_VALUE").Value)
                    End With
                Catch ex As Exception
                End Try

                cn.Close()
                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        ' The byte fetch is a second round trip on its own connection, made after this one has
        ' been released.
        Return GetImage(sServer, sFailover, sBdd, nImg)

    End Function

    Public Function GetTituloPrincipal(sServer As String, sFailover As String, sBDD As String, sPerfil As String) As Integer

        Dim nTituloP As Integer = 0
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using cn As New SqlConnection(sCn)
            Using sqlCmd As New SqlCommand
                Try
                    With sqlCmd
                        .Connection = cn
                        If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6TítuloPrincipal"

                        Dim idParam As New SqlParameter("@Perfil", SqlDbType.Char, 5)
                        idParam.Value = sPerfil
                        .Parameters.Add(idParam)

                        Dim idParamTitulo As New SqlParameter("@Título", SqlDbType.Int)
                        idParamTitulo.Direction = ParameterDirection.InputOutput
                        idParamTitulo.Value = DBNull.Value
                        .Parameters.Add(idParamTitulo)

                        .ExecuteNonQuery()

                        If Not IsDBNull(.Parameters("@Título").Value) Then nTituloP = NInt(.Parameters("@Título").Value)
                    End With
                Catch ex As Exception
                End Try

                cn.Close()
                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        Return nTituloP

    End Function
    ''' <summary>
    ''' Records through m6SetLastTop the form and code last used by a user under a profile.
    ''' Exceptions from the call are ignored and nothing is returned.
    ''' </summary>
    Public Sub GrabarLastTop(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sPerfil As String, sUser As String, nForm As Integer, sCodigo As String)

        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using cn As New SqlConnection(sCn)

            Using sqlCmd As New SqlCommand
                Using sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
                    Try
                        With sqlCmd
                            .Connection = cn
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6SetLastTop"
                            .Parameters.AddWithValue("@Perfil", sPerfil)
                            .Parameters.AddWithValue("@Usuario", sUser)
                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@Código", sCodigo)
                            .ExecuteNonQuery()

                        End With

                    Catch ex As Exception
                    End Try
                End Using

                cn.Close()

                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

    End Sub
    ''' <summary>
    ''' Saves a named filter for a user, profile and form through m6GrabarPerfilOpcionesUsuario.
    ''' </summary>
    Public Function GrabarPerfilEntornoUsuario(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, nForm As Integer, sPerfil As String, sUser As String, sNombre As String, sFiltro As String) As Boolean

        ' The function name serves as the result variable: it starts True and only the Catch sets
        ' it to False, so False means opening or executing threw. An exception from Conecta, which
        ' runs outside the Try, still propagates.
        GrabarPerfilEntornoUsuario = True

        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using cn As New SqlConnection(sCn)

            Using sqlCmd As New SqlCommand
                Try
                    With sqlCmd
                        .Connection = cn
                        If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6GrabarPerfilOpcionesUsuario"
                        .Parameters.AddWithValue("@Perfil", sPerfil)
                        .Parameters.AddWithValue("@Usuario", sUser)
                        .Parameters.AddWithValue("@Form", nForm)
                        .Parameters.AddWithValue("@Nombre", sNombre)
                        .Parameters.AddWithValue("@Filtro", sFiltro)

                        .ExecuteNonQuery()
                    End With

                Catch ex As Exception
                    GrabarPerfilEntornoUsuario = False
                End Try

                cn.Close()

                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

    End Function

    ''' <summary>
    ''' Returns the first column of the first row that the system procedure sp_helpserver reports,
    ''' and returns the sServer argument instead when the result is empty or NULL, or the call
    ''' fails.
    ''' </summary>
    Public Function HelpServer(sServer As String, sFailover As String, sBDD As String) As String

        Dim sCn As String = Conecta(sServer, sFailover, sBDD, False)
        Dim dtServerName As New DataTable
        ' Seeding with sServer provides the fallback; it is replaced only when a non-NULL value
        ' comes back.
        Dim sServerName As String = sServer

        Using cn As New SqlConnection(sCn)
            Using sqlCmd As New SqlCommand
                Using sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
                    Try
                        With sqlCmd
                            .Connection = cn
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "sp_helpserver"

                        End With
                        sqlDa.Fill(dtServerName)
                        If dtServerName.Rows.Count > 0 Then
                            If Not IsDBNull(dtServerName.Rows(0).Item(0)) Then sServerName = CStr(dtServerName.Rows(0).Item(0))
                        End If
                    Catch ex As Exception
                    End Try

                    sqlDa.Dispose()

                End Using

                cn.Close()
                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        Return sServerName

    End Function
    ''' <summary>
    ''' Builds a ColoresM from colour rows. It reads the global m6Colores table when sAplicacion is
    ''' Nothing or empty, otherwise the rows of m6Aplicaciones_Colores for that application.
    ''' </summary>
    Public Function LeerColores(sServer As String, sFailover As String, sBDD As String, sAplicacion As String) As ColoresM

        Dim colores As New ColoresM
        Dim dt As New DataTable

        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using cn As New SqlConnection(sCn)
            Using sqlCmd As New SqlCommand
                Using sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
                    Try
                        With sqlCmd
                            .Connection = cn
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                            .CommandType = CommandType.Text
                            If String.IsNullOrEmpty(sAplicacion) Then
                                .CommandText = "SELECT * FROM m6Colores"
                            Else
                                .CommandText = "SELECT * FROM m6Aplicaciones_Colores WHERE idAplicación=@Aplicación"
                                ' The application id goes in as a VarChar(128) parameter rather
                                ' than being concatenated into the SQL text.
                                .Parameters.Add(New SqlParameter("@Aplicación", SqlDbType.VarChar, 128))
                                .Parameters("@Aplicación").Value = sAplicacion
                            End If
                        End With
                        sqlDa.Fill(dt)
                    Catch ex As Exception
                    End Try

                End Using

                cn.Close()
                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        If Not IsNothing(dt) Then
            For Each rw As DataRow In dt.Rows

                ' Each row carries its own R, G and B components, which become one ColorM.
                Dim oColor As New ColorM With {
                    .R = NByte(rw("R")),
                    .G = NByte(rw("G")),
                    .B = NByte(rw("B"))
                }
                Dim sColor As String = NStr(rw("idColor"))
                ' Only the ids Back1 to Back4 and Fore1 are mapped, and other ids are skipped. A
                ' repeated id overwrites the earlier assignment, so the last row wins. A slot with
                ' no row keeps its initial value from New ColoresM.
                Select Case sColor
                    Case "Back1" : colores.Back1 = oColor
                    Case "Back2" : colores.Back2 = oColor
                    Case "Back3" : colores.Back3 = oColor
                    Case "Back4" : colores.Back4 = oColor
                    Case "Fore1" : colores.Fore1 = oColor
                End Select
            Next
        End If

        Return colores

    End Function

    ''' <summary>
    ''' Fills and returns the action rows that m6Form_Controls_Acciones gives for one control of a
    ''' form under a profile. It uses the caller's connection, opening it if needed, and neither
    ''' closes nor disposes it, so the caller owns its lifetime. On failure the table comes back
    ''' empty.
    ''' </summary>
    Private Function LeerControlAcciones(sqlCn As SqlConnection, nForm As Integer, nControl As Integer, sPerfil As String) As DataTable

        Dim dt As New DataTable

        Using sqlCmd As New SqlCommand
            Dim sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
            Try
                With sqlCmd
                    .Connection = sqlCn
                    If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "m6Form_Controls_Acciones"
                    .Parameters.AddWithValue("@Form", nForm)
                    .Parameters.AddWithValue("@Control", nControl)
                    .Parameters.AddWithValue("@m6Perfil", sPerfil)
                End With
                sqlDa.Fill(dt)
            Catch ex As Exception
            End Try

            sqlCmd.Dispose()
        End Using

        Return dt

    End Function

    ''' <summary>
    ''' Returns a Form for nForm with type and title taken from the first row of m6Form_Datos in
    ''' language nIdioma.
    ''' </summary>
    Public Function LeerDatosForm(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer) As Form

        Dim f As New Form
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        f.FormId = nForm
        ' These defaults are what the caller receives when no row comes back or the call fails:
        ' the requested id, Tipo a single space and an empty Titulo.
        f.Tipo = " "c
        f.Titulo = ""

        Using cn As New SqlConnection(sCn)
            Using sqlCmd As New SqlCommand
                Using sqlDa As New SqlClient.SqlDataAdapter(sqlCmd)
                    Try
                        Dim dt As New DataTable
                        With sqlCmd
                            .Connection = cn
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)

                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Datos"
                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)

                        End With
                        sqlDa.Fill(dt)
                        If dt.Rows.Count > 0 Then
                            With dt.Rows(0)
                                f.FormId = nForm
                                ' Only the first row is read; any further rows are ignored.
                                f.Tipo = NChar(.Item("Tipo"))
                                f.Titulo = NStr(.Item("Título"))
                            End With
                        End If

                    Catch ex As Exception
                    End Try

                End Using

                cn.Close()
                sqlCmd.Dispose()
            End Using
            cn.Dispose()
        End Using

        Return f

    End Function

#End Region


End Module

' Runs the database calls behind profile loading, m6 messages, form locking, event logging and
' version lookup, each against a connection string built by Conecta from the server, failover and
' database names. Each public method builds a new SqlConnection, opens it through AbrirConexión
' inside a Try, runs its stored procedures or text queries, then closes and disposes it. Failures
' are handled per method: LeerMensajeM6 returns the TratarError text, LockM6Form returns the
' exception message, LeerVersion returns "?", LeerPerfil3 returns Nothing or an empty list for the
' failed read, and the logging and task-message calls drop the error silently. LeerPerfil3 is the
' one method that runs several reads on one connection, gathering them into one DataSet before
' turning them into a PerfilDatos.
Imports System.Data.SqlClient

Partial Public Module Datos

#Region "Leer mensajes de m6 del usuario"

    ''' <summary>
    ''' Calls m6MensajesM6Usuario for one user with the fixed flags "R" and "P" and returns every
    ''' result set it produces, wrapped in a DatosTable. On failure the caller gets MsgError filled
    ''' and Table left unassigned, so callers should check MsgError before reading Table.
    ''' </summary>
    Public Function LeerMensajeM6(sServer As String, sFailover As String, sBDD As String, sUser As String) As DatosTable
        Dim newDatos As New DatosTable
        Dim oTable As New DataSet

        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using sqlConnection As New System.Data.SqlClient.SqlConnection(sCn)
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Using sqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(sqlCommand)
                    Try
                        With sqlCommand
                            .Connection = sqlConnection
                            ' A freshly built connection is still closed here, so AbrirConexión
                            ' runs on every call. Because the open sits inside the Try, a
                            ' connection failure also ends in the Catch and becomes MsgError.
                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                            End If
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6MensajesM6Usuario"
                            .Parameters.AddWithValue("@m6User", sUser)
                            .Parameters.AddWithValue("@ER", "R")
                            .Parameters.AddWithValue("@PL", "P")
                        End With

                        ' Filling a DataSet with no table name creates one table per result set,
                        ' named Table, Table1 and so on. The connection is already open, so Fill
                        ' leaves it open for the Close below.
                        sqlDataAdapter.Fill(oTable)
                        newDatos.Table = oTable

                    Catch ex As Exception
                        ' The error is reported with an empty variable list. newDatos.Table keeps
                        ' whatever value it had before the failing call.
                        newDatos.MsgError = TratarError(sServer, sFailover, sBDD, ex, New List(Of Variable))
                    End Try
                    sqlDataAdapter.Dispose()
                End Using
                sqlConnection.Close()
                sqlCommand.Dispose()
            End Using
            sqlConnection.Dispose()
        End Using
        Return newDatos
    End Function


#End Region

#Region "Leer Perfil"

    ''' <summary>
    ''' Builds a profile from four reads that share one connection and one adapter: the profile row,
    ''' its titles, its options and the user's saved environments. Only the profile-row read decides
    ''' whether a profile is returned. A failure in any of the other three reads only empties that
    ''' list. Column lookups after the connection closes sit outside any Try, so a result set that
    ''' lacks a required column raises to the caller. The environment read filters by m6User, while
    ''' the profile row and options use sUsuario.
    ''' </summary>
    Public Function LeerPerfil3(sServer As String, sFailover As String, sBDD As String, sPerfil As String, sUsuario As String, sPassword As String, nIdioma As Integer, sModelo As String, sEmpresa As String, m6User As String) As PerfilDatos
        Dim newPerfil As New PerfilDatos
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        Dim dtDatos As DataTable
        ' One adapter serves all four reads. Its SelectCommand is replaced before each Fill, and
        ' each Fill targets a named table in oTable.
        Dim sqlDataAdapter As New SqlDataAdapter
        Dim oTable As New DataSet
        ' A list read that fails leaves its table empty, so the profile comes without that list.
        oTable.Tables.AddRange({New DataTable("Títulos"), New DataTable("Opciones"), New DataTable("Entorno")})

        Using sqlConnection As New System.Data.SqlClient.SqlConnection(sCn)
            Using sqlCommand As New System.Data.SqlClient.SqlCommand

                ' Leer datos
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6Perfil_Datos"
                        .Parameters.AddWithValue("@Perfil", sPerfil)
                        .Parameters.AddWithValue("@Usuario", sUsuario)
                        .Parameters.AddWithValue("@Password", sPassword)
                        .Parameters.AddWithValue("@m6Idioma", nIdioma)
                    End With

                    sqlDataAdapter.SelectCommand = sqlCommand
                    ' Datos is not added in advance, so this Fill creates it. Any further result
                    ' sets from the procedure go into tables named Datos1, Datos2 and so on, and
                    ' the code ignores them.
                    sqlDataAdapter.Fill(oTable, "Datos")
                Catch ex As Exception
                    ' Setting newPerfil to Nothing here is what later skips filling the row and
                    ' the lists. The three list reads below still run even though their results
                    ' will be discarded.
                    newPerfil = Nothing
                End Try
                sqlCommand.Dispose()
            End Using


            ' Títulos
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.Text

                        ' Picks the image source by whether the m6Pictures table exists. Without
                        ' it, the picture comes from m6Títulos.Imagen. With it, the picture comes
                        ' from m6Pictures through a LEFT JOIN, so a title with no picture still
                        ' appears with a null Imagen. Both branches return the same column names,
                        ' auTítulo, Imagen and Título, which the Títulos loop reads. Rows are
                        ' sorted by the label that m6FLabel returns for the requested language.
                        .CommandText = "IF OBJECT_ID('m6Pictures','U') IS NULL " &
                                       "   SELECT t.auTítulo, t.Imagen, dbo.m6FLabel(t.idLabel, @Idioma) as 'Título' " &
                                       "   FROM m6Perfiles_Títulos pt INNER JOIN m6Títulos t ON pt.idTítulo=t.auTítulo " &
                                       "   WHERE pt.idPerfil=@Perfil " &
                                       "   ORDER BY Título " &
                                       "ELSE " &
                                       "   SELECT t.auTítulo, m6Pictures.Picture 'Imagen', dbo.m6FLabel(t.idLabel, @Idioma) as 'Título' " &
                                       "   FROM m6Perfiles_Títulos pt " &
                                       "        INNER JOIN m6Títulos t ON pt.idTítulo=t.auTítulo " &
                                       "        LEFT JOIN m6Pictures ON t.idImagen=m6Pictures.auPicture " &
                                       "   WHERE pt.idPerfil=@Perfil " &
                                       "   ORDER BY Título"

                        ' The parameters are typed explicitly, unlike the AddWithValue calls
                        ' elsewhere: Char(5) for the profile and TinyInt for the language. An
                        ' nIdioma outside 0–255 therefore fails this read, and the silent Catch
                        ' leaves Títulos empty.
                        .Parameters.Add("@Perfil", SqlDbType.Char, 5)
                        .Parameters("@Perfil").Value = sPerfil
                        .Parameters.Add("@Idioma", SqlDbType.TinyInt)
                        .Parameters("@Idioma").Value = nIdioma
                    End With

                    sqlDataAdapter.SelectCommand = sqlCommand
                    sqlDataAdapter.Fill(oTable, "Títulos")
                Catch ex As Exception

                End Try
                sqlCommand.Dispose()
            End Using

            ' Opciones
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6Perfil_Opciones"
                        .Parameters.AddWithValue("@Perfil", sPerfil)
                        .Parameters.AddWithValue("@Usuario", sUsuario)
                        .Parameters.AddWithValue("@m6Idioma", nIdioma)
                        .Parameters.AddWithValue("@Modelo", sModelo)
                    End With

                    sqlDataAdapter.SelectCommand = sqlCommand
                    ' The options procedure also receives the model name. It is the only read here
                    ' that depends on sModelo.
                    sqlDataAdapter.Fill(oTable, "Opciones")
                Catch ex As Exception

                End Try
                sqlCommand.Dispose()
            End Using

            ' Entornos
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.Text
                        ' Environments are keyed by the m6User argument and the profile, not by
                        ' sUsuario.
                        .CommandText = "SELECT Nombre, Filtro, idForm FROM m6Usuarios_Perfiles_Entorno WHERE idUsuario=@Usuario AND idPerfil=@Perfil"
                        .Parameters.Add("@Perfil", SqlDbType.Char, 5)
                        .Parameters("@Perfil").Value = sPerfil
                        .Parameters.Add("@Usuario", SqlDbType.VarChar, 50)
                        .Parameters("@Usuario").Value = m6User
                    End With

                    sqlDataAdapter.SelectCommand = sqlCommand
                    sqlDataAdapter.Fill(oTable, "Entorno")
                Catch ex As Exception

                End Try
                ' The connection is closed before any rows are converted. GetImage, called later
                ' per option, is given its own server and database arguments rather than this
                ' connection.
                sqlConnection.Close()
                sqlCommand.Dispose()
            End Using

            sqlConnection.Dispose()

        End Using

        ' Datos
        dtDatos = oTable.Tables("Datos")

        ' If the Datos read failed, newPerfil is already Nothing and there is no Datos table. A
        ' Datos table with no rows also turns the profile into Nothing.
        If Not IsNothing(dtDatos) Then
            ' Only the first Datos row is used. A table with several rows still yields a single
            ' profile.
            If dtDatos.Rows.Count > 0 Then
                With newPerfil
                    .Descripcion = NStr(dtDatos.Rows(0).Item("Descripción"))
                    .Server = NStr(dtDatos.Rows(0).Item("Server"))
                    .BDD = NStr(dtDatos.Rows(0).Item("BDD"))
                    .AccesoLog = NBool(dtDatos.Rows(0).Item("AccesoLog"))
                    ' AccesoSat is the one optional column: when it is absent the flag is False.
                    ' Every other column read here must exist, or Item throws ArgumentException to
                    ' the caller.
                    If dtDatos.Columns.Contains("AccesoSat") Then
                        .AccesoSat = NBool(dtDatos.Rows(0).Item("AccesoSat"))
                    Else
                        .AccesoSat = False
                    End If
                    .m6 = NBool(dtDatos.Rows(0).Item("m6"))
                    .Externo = NStr(dtDatos.Rows(0).Item("Externo"))
                    .Imagen = NBytes(dtDatos.Rows(0).Item("Imagen"))

                End With
            Else
                newPerfil = Nothing
            End If
        End If

        ' The lists are filled only for a profile that survived the Datos checks. Otherwise the
        ' rows read for titles, options and environments are discarded.
        If Not IsNothing(newPerfil) Then
            ' Añadir los Títulos
            For Each dr As DataRow In oTable.Tables("Títulos").Rows
                Dim newOpcion As New Opcion
                newOpcion.Descripcion = NStr(dr.Item("Título"))
                newOpcion.Imagen = NBytes(dr.Item("Imagen"))
                newOpcion.ID = NInt(dr.Item("auTítulo"))
                newPerfil.Titulos.Add(newOpcion)
            Next

            ' Añadir las Opciones
            For Each dr As DataRow In oTable.Tables("Opciones").Rows
                Dim newOpcion As New Opcion

                ' Imagen
                Dim oPicture As Byte() = Nothing
                ' Decides the option's image. With no SP column the image stays Nothing, even if
                ' an Imagen column exists. With SP null, the Imagen bytes are used directly, or
                ' Nothing when Imagen is null too. With SP set, GetImage is called with that name
                ' and the profile context, and Imagen is ignored. For example, SP = "x" gives
                ' GetImage's result, and SP null with Imagen holding bytes gives those bytes.
                If oTable.Tables("Opciones").Columns.Contains("SP") Then
                    If IsDBNull(dr.Item("SP")) Then
                        If Not IsDBNull(dr.Item("Imagen")) Then
                            ' CType requires the Imagen value to be a byte array. Any other
                            ' non-null type throws InvalidCastException, and nothing here catches
                            ' it.
                            oPicture = CType(dr.Item("Imagen"), Byte())
                        End If
                    Else
                        ' Llamar a la función que busca la imagen
                        oPicture = GetImage(sServer, sFailover, sBDD, NStr(dr.Item("SP")), nIdioma, sPerfil, sModelo, sUsuario, sEmpresa)
                    End If
                End If

                ' Defecto, Descripción, idForm, idTítulo, idTipoForm and VarVisible must all be
                ' present in the options result set whenever it has rows.
                newOpcion.Defecto = NBool(dr.Item("Defecto"))
                newOpcion.Descripcion = NStr(dr.Item("Descripción"))
                newOpcion.Form = NInt(dr.Item("idForm"))
                newOpcion.ID = NInt(dr.Item("idTítulo"))
                newOpcion.TipoForm = NChar(dr.Item("idTipoForm"))
                newOpcion.VarVisible = NStr(dr.Item("VarVisible"))
                newOpcion.Imagen = oPicture

                newPerfil.Opciones.Add(newOpcion)
            Next

            ' Añadir los Entornos
            For Each dr As DataRow In oTable.Tables("Entorno").Rows
                Dim newEntorno As New Entorno
                newEntorno.Nombre = NStr(dr.Item("Nombre"))
                newEntorno.Filtro = NStr(dr.Item("Filtro"))
                newEntorno.Form = NInt(dr.Item("idForm"))
                newPerfil.Entornos.Add(newEntorno)
            Next

        End If


        ' Returns Nothing when the profile-row read failed or returned no rows. Otherwise it
        ' returns a profile whose lists may be partly empty.
        Return newPerfil

    End Function

#End Region

#Region "Ver versión"

    ''' <summary>
    ''' Función que devuelve la versión de la BDD
    ''' Devuelve un string con la fecha y la versión entre paréntesis.
    ''' </summary>
    ''' <param name="sServer">Server del perfil del login</param>
    ''' <param name="sBDD">BDD del perfil del login</param>
    Public Function LeerVersion(sServer As String, sFailover As String, sBDD As String) As String
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        ' "?" is the answer both when m6Versión has no rows and when the query fails.
        Dim sVersion As String = "?"

        Using sqlConnection As New System.Data.SqlClient.SqlConnection(sCn)
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    Dim sqlDataReader As SqlDataReader
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.Text
                        ' Takes the row with the highest idVersión, not the most recent Fecha.
                        .CommandText = "SELECT TOP 1 idVersión, Fecha FROM m6Versión ORDER BY idVersión DESC"
                        sqlDataReader = .ExecuteReader
                    End With
                    If sqlDataReader.Read() Then
                        ' Item(1) is Fecha and Item(0) is idVersión. With idVersión 42, for
                        ' example, the result is the date text followed by " (v42)". CStr formats
                        ' the date in the current culture. A null Fecha or idVersión makes CStr
                        ' throw before sVersion is assigned, so the result stays "?".
                        sVersion = CStr(sqlDataReader.Item(1)) & " (v" & CStr(sqlDataReader.Item(0)) & ")"
                    End If
                    sqlDataReader.Close()
                    sqlDataReader = Nothing
                Catch ex As Exception

                End Try
                sqlConnection.Close()
                sqlCommand.Dispose()
            End Using
            sqlConnection.Dispose()
        End Using
        Return sVersion
    End Function

#End Region

#Region "Lock M6 Form"
    ''' <summary>
    ''' Función que bloquea o desbloquea una página de m6
    ''' </summary>
    ''' <param name="sToken">Token del perfil del login</param>
    ''' <param name="sBDDLogin">BDD a la que tenemos que conectar, la del login</param>
    ''' <param name="sServer">Servidor de BDD</param>
    ''' <param name="sBDD">BDD a la que tenemos que conectar, la del usuario</param>
    ''' <param name="lLock">True para bloquear, False para desbloquear</param>
    ''' <param name="sClave">Clave del form (a.k.a. FolderField)</param>
    ''' <param name="sCódigo">Código del form (a.k.a. Key)</param>
    ''' <param name="sUser">Identificador del usuario que lo realiza</param>
    Public Function LockM6Form(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, lLock As Boolean, sClave As String, sCódigo As String, sUser As String) As String
        ' Starts empty, so a successful unlock returns "".
        Dim sReturn As String = ""
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        Using sqlConnection As New System.Data.SqlClient.SqlConnection(sCn)
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6LockM6Form"
                        ' IIf yields 1 or 0 for the Bit parameter. @Clave is limited to
                        ' VarChar(20), @Código to VarChar(128), and the user to Char(5).
                        Dim pLock As SqlParameter = New SqlParameter("@Lock", SqlDbType.Bit) With {.Value = IIf(lLock, 1, 0)}
                        .Parameters.Add(pLock)
                        Dim pClave As SqlParameter = New SqlParameter("@Clave", SqlDbType.VarChar, 20) With {.Value = sClave}
                        .Parameters.Add(pClave)
                        Dim pCódigo As SqlParameter = New SqlParameter("@Código", SqlDbType.VarChar, 128) With {.Value = sCódigo}
                        .Parameters.Add(pCódigo)
                        Dim pUser As SqlParameter = New SqlParameter("@m6User", SqlDbType.Char, 5) With {.Value = sUser}
                        .Parameters.Add(pUser)
                        ' @Fecha and @Usuario go in as null and come back with whatever the
                        ' procedure sets. Only these two outputs are read after the call.
                        Dim pFecha As SqlParameter = New SqlParameter("@Fecha", SqlDbType.DateTime) With {.Direction = ParameterDirection.InputOutput, .Value = DBNull.Value}
                        .Parameters.Add(pFecha)
                        Dim pUsuario As SqlParameter = New SqlParameter("@Usuario", SqlDbType.Char, 5) With {.Direction = ParameterDirection.InputOutput, .Value = DBNull.Value}
                        .Parameters.Add(pUsuario)
                    End With
                    sqlCommand.ExecuteNonQuery()
                    ' Unlocking always returns an empty string, and so does a lock call where the
                    ' procedure leaves @Fecha null. Otherwise the result is the @Usuario value, a
                    ' line break, and @Fecha in the current culture's general date format. An
                    ' exception yields its message, so a failed call never reads as a lock taken.
                    If IsDBNull(sqlCommand.Parameters("@Fecha").Value) Or Not lLock Then
                        sReturn = ""
                    Else
                        ' For example, a procedure that returns @Usuario "AB" and a date gives
                        ' "AB", then padding up to the Char(5) width, then CRLF, then that date in
                        ' the "G" pattern, which combines the short date and the long time.
                        sReturn = CStr(sqlCommand.Parameters("@Usuario").Value) & vbCrLf & Format(sqlCommand.Parameters("@Fecha").Value, "G")
                    End If
                Catch ex As Exception
                    sReturn = ex.Message
                End Try
                sqlConnection.Close()
                sqlCommand.Dispose()
            End Using
            sqlConnection.Dispose()
        End Using
        Return sReturn
    End Function
#End Region

#Region "Log de eventos"
    ''' <summary>
    ''' Writes one event row through m6LogM6Grava and reports nothing back. Every exception,
    ''' including a failure to connect, is swallowed, so the caller cannot tell whether the row was
    ''' written. With AddWithValue, a Nothing string leaves its parameter without a value, which SQL
    ''' Server treats as not supplied. The call then works only if the procedure gives that
    ''' parameter a default.
    ''' </summary>
    Public Sub LogM6(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUser As String, sLinkDB As String, nForm As Integer, sValorA As String, sValorP As String, sVarSets As String, sNavList As String, sCodigo As String, sAccion As String)
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        Using sqlConnection As New System.Data.SqlClient.SqlConnection(sCn)
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6LogM6Grava"
                        .Parameters.AddWithValue("@m6User", sUser)
                        .Parameters.AddWithValue("@Form", nForm)
                        .Parameters.AddWithValue("@LinkDB", sLinkDB)
                        .Parameters.AddWithValue("@ValorA", sValorA)
                        .Parameters.AddWithValue("@ValorP", sValorP)
                        .Parameters.AddWithValue("@VarSets", sVarSets)
                        .Parameters.AddWithValue("@NavList", sNavList)
                        .Parameters.AddWithValue("@Código", sCodigo)
                        .Parameters.AddWithValue("@Acción", sAccion)
                    End With
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                sqlConnection.Close()
                sqlCommand.Dispose()
            End Using
            sqlConnection.Dispose()
        End Using
    End Sub

    Public Sub LogPrintExport(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUser As String, sMail As String, nForm As Integer, sObjetoDB As String, nRegs As Integer, sVars As String, sFilter As String, sNav As String)
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        Using sqlConnection As New System.Data.SqlClient.SqlConnection(sCn)
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6SetLogPrintExport"
                        .Parameters.AddWithValue("@Usuario", sUser)
                        .Parameters.AddWithValue("@Mail", sMail)
                        .Parameters.AddWithValue("@Form", nForm)
                        .Parameters.AddWithValue("@ObjetoDB", sObjetoDB)
                        .Parameters.AddWithValue("@Registros", nRegs)
                        .Parameters.AddWithValue("@Vars", sVars)
                        .Parameters.AddWithValue("@Filter", sFilter)
                        .Parameters.AddWithValue("@Nav", sNav)
                    End With
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                sqlConnection.Close()
                sqlCommand.Dispose()
            End Using
            sqlConnection.Dispose()
        End Using
    End Sub

#End Region

#Region "M6BDDMotor"
    ''' <summary>
    ''' Devuelve el motor de datos de M6 si se llama a ese método pasándole el
    ''' del perfil de la tabla m6Perfiles
    ''' </summary>
    Private Function m6BDDMotor(sm6BDD As String) As String
        ' Drops "_Standard" from a name that ends with it, and appends "_m6" to any other name:
        ' "Ventas_Standard" gives "Ventas", and "Ventas" gives "Ventas_m6". Replace removes every
        ' occurrence of "_Standard", not only the final one. IIf evaluates both branches before
        ' choosing, so a Nothing argument throws on the first call.
        Return IIf(sm6BDD.EndsWith("_Standard"), sm6BDD.Replace("_Standard", ""), sm6BDD & "_m6")
    End Function
#End Region

#Region "Mensajes de m6 en Tarea"
    ''' <summary>
    ''' Pasa a Enviados los mensajes de una tarea en la que el mensaje es Tasks
    ''' </summary>
    ''' <param name="sBDDLogin">BDD a la que tenemos que conectar, la del login</param>
    ''' <param name="sServer">Servidor de BDD</param>
    ''' <param name="sBDD">BDD a la que tenemos que conectar, la del usuario</param>
    ''' <param name="sUser">Identificador del usuario que lo realiza</param>
    Public Sub MensajeM6Tarea(sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sUser As String)
        ' Passes the user and the text of the "Tasks" message, as returned by LeerMensaje, to
        ' m6MensajesM6Tarea. That lookup runs inside the Try, so a failure there, in the
        ' connection or in the procedure is dropped without notice.
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using sqlConnection As New System.Data.SqlClient.SqlConnection(sCn)
            Using sqlCommand As New System.Data.SqlClient.SqlCommand
                Try
                    With sqlCommand
                        .Connection = sqlConnection
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6MensajesM6Tarea"
                        .Parameters.AddWithValue("@m6User", sUser)
                        ' LeerMensaje is called while this connection is already open. It receives
                        ' the server arguments, not this connection.
                        .Parameters.AddWithValue("@Mensaje", LeerMensaje(sServer, sFailover, sBDD, "", "Tasks", 1).Texto)
                    End With
                    sqlCommand.ExecuteNonQuery()
                Catch ex As Exception

                End Try
                sqlConnection.Close()
                sqlCommand.Dispose()
            End Using
            sqlConnection.Dispose()
        End Using
    End Sub
#End Region

#Region "Funciones auxiliares"

    ''' <summary>
    ''' Reduces a server string to a bare host name and maps it to one of a few fixed names. A port
    ''' after a comma is removed first, then an instance after a backslash, then the name is
    ''' matched. For example, "BERILIO\INST,1433" becomes "BERILIO\INST", then "BERILIO", and maps
    ''' to "MERCURIO". A Nothing server throws on the first IndexOf.
    ''' </summary>
    Private Function NameConecta(sServer As String) As String
        Dim sReturn As String

        ' Si viene puerto lo quitamos
        If sServer.IndexOf(","c) > 0 Then
            sServer = sServer.Split(","c)(0)
        End If

        If sServer.IndexOf("\"c) > 0 Then
            ' Es instancia, el nombre del Server es lo que hay antes de la barra invertida
            sServer = sServer.Split("\"c)(0)
        End If

        ' Checked before the name list, so any host ending in "-CLUSTER" maps to "VALTAVIK", even
        ' one that also appears in the list. EndsWith here is case-sensitive, so "-cluster" does
        ' not match.
        If sServer.EndsWith("-CLUSTER") Then
            ' Encontrado Server -Cluster
            sReturn = "VALTAVIK"
        Else
            Select Case sServer
                Case "MERCURIO", "ARIEL"
                    sReturn = sServer

                Case "BERILIO", "BOHRIO"
                    sReturn = "MERCURIO"
                Case "CLS-ELVITOR", "10.20.49.101"
                    sReturn = "MERCURIO"

                Case "LIBRA", "ARIES", "POSTMAN", "PERSEO", "AURIGA", "ORION"
                    sReturn = "VALTAVIK"
                ' Any name not listed above, including any other IP address, maps to Elvitor.
                Case Else
                    sReturn = "Elvitor"
            End Select
        End If

        Return sReturn

    End Function

#End Region


End Module

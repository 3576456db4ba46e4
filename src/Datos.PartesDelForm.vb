' Reads form-definition data from SQL Server and turns it into the objects the forms are built
' from: a form's actions, its controls with each control's own actions, its options with their
' images, option and title icon tables, a stored "last" or "top" value, logos and translated
' messages. Every public function builds its connection string with Conecta from a server,
' failover and database name, then opens a fresh SqlConnection and disposes it before returning.
' Most run a stored procedure, fill a DataTable and map each row to an object. The database calls
' sit inside Try blocks with empty Catch, so a failing call gives an empty, partial or default
' result instead of an exception.
Imports System.Data.SqlClient


Partial Public Module Datos

    ''' <summary>
    ''' Runs m6Form_Acciones for the given form, language, profile and model, and returns one Accion
    ''' per row in the order the procedure returns them. If the connection, the query or a column
    ''' read throws, the catch ends the loop and the list built so far is returned.
    ''' </summary>
    Public Function LeerFormAcciones(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As System.Collections.Generic.List(Of Accion)
        Dim LstAcciones As New Generic.List(Of Accion)
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Using oDad As New SqlDataAdapter(oCmm)
                    Try
                        Dim oDtb As New DataTable
                        With oCmm
                            .Connection = oCnn
                            ' The connection is opened here, before Fill, so the adapter finds it
                            ' already open and leaves it open, rather than opening and closing it
                            ' itself.
                            If (.Connection.State <> ConnectionState.Open) Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Acciones"
                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With

                        ' Only the first result set of the procedure goes into oDtb.
                        oDad.Fill(oDtb)

                        ' Hacemos el objeto Accion a partir del Datarow de cada Acción
                        For Each dr As System.Data.DataRow In oDtb.Rows
                            ' Desde la funcion Conversores, sirve tambien si el valor es DBNull (retorna Nothing)
                            Dim oAcc As New Accion
                            ' The image bytes are read from the raw column. A DBNull value leaves
                            ' oImg as Nothing, and a value that is not a byte array makes the cast
                            ' throw, which stops the mapping through the outer catch.
                            Dim oImg As Byte() = Nothing
                            If Not IsDBNull(dr("Image")) Then oImg = dr("Image")
                            With oAcc
                                ' The action's identifier is kept as a string in Name2.
                                .Name2 = NStr(dr("idAcción"))
                                .Descripcion = NStr(dr("Descripción"))
                                .EnableIns = NBool(dr("EnabledIns"))
                                .EnableSel = NBool(dr("EnabledSel"))
                                .EnableUpd = NBool(dr("EnabledUpd"))
                                .Final = NInt(dr("Final"))
                                .FormLink = NInt(dr("FormLink"))
                                .Imagen = oImg
                                .ObjetoDB = NStr(dr("ObjetoDB"))
                                .ObjetoDBFinal = NStr(dr("ObjetoDBFinal"))
                                .ToolTip = NStr(dr("ToolTip"))

                                ' The login columns are optional in the result. If the procedure
                                ' does not return m6LoginAcción, none of the five login fields is
                                ' read and they keep their defaults. The column names differ from
                                ' the property names, for example m6LoginUserPassword goes into
                                ' m6LoginPassword.
                                If oDtb.Columns.Contains("m6LoginAcción") Then
                                    .m6LoginAcción = NInt(dr("m6LoginAcción"))
                                    .m6LoginUserID = NStr(dr("m6LoginUserID"))
                                    .m6LoginPassword = NStr(dr("m6LoginUserPassword"))
                                    .m6LoginMail = NStr(dr("m6LoginUserMail"))
                                    .m6LoginActivo = NStr(dr("m6LoginActivo"))
                                End If
                            End With
                            ' A row is added only after every field has been read, so a row that
                            ' throws is never added and the rows after it are not read.
                            LstAcciones.Add(oAcc)
                        Next

                    Catch ex As Exception

                    End Try
                End Using
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using

        ' With no rows, or when the first database step fails, this is an empty list, never
        ' Nothing.
        Return LstAcciones
    End Function

    ''' <summary>
    ''' Runs m6Form_Controls for the form, then for each control row runs one more query through
    ''' LeerControlAcciones on the same connection. A form with 10 controls therefore makes 11 round
    ''' trips. Errors are handled as in LeerFormAcciones: the controls finished before the failure
    ''' are returned.
    ''' </summary>
    Public Function LeerFormControles(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String) As System.Collections.Generic.List(Of Control)
        Dim LstControl As New Generic.List(Of Control)
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Using oDad As New SqlDataAdapter(oCmm)
                    Try
                        Dim oDtb As New DataTable
                        With oCmm
                            .Connection = oCnn
                            If (.Connection.State <> ConnectionState.Open) Then
                                AbrirConexión(.Connection)
                            End If
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Controls"
                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With

                        oDad.Fill(oDtb)

                        ' Hacemos el objeto Control a partir del Datarow de cada Control
                        For Each dr As System.Data.DataRow In oDtb.Rows
                            ' Desde la funcion Conversores, sirve tambien si el valor es DBNull (retorna Nothing)
                            Dim oCTL As New Control
                            Dim oImg As Byte() = Nothing
                            ' Here the image column is named Imagen, not Image as in the actions
                            ' query.
                            If Not IsDBNull(dr("Imagen")) Then oImg = dr("Imagen")
                            With oCTL
                                ' Código is read as a boolean flag.
                                .Codigo = NBool(dr("Código"))
                                .Columna = NInt(dr("Columna"))
                                .ID = NInt(dr("idControl"))
                                ' Defecto, FormD and LinkDB are assigned only when the column is
                                ' not null, so a null keeps the value a new Control starts with
                                ' rather than the Nothing that NStr would return.
                                If Not IsDBNull(dr("Defecto")) Then .Defecto = NStr(dr("Defecto"))
                                .Enabled = NBool(dr("Enabled"))
                                If Not IsDBNull(dr("idFormD")) Then .FormD = NInt(dr("idFormD"))
                                .Imagen = oImg
                                .Label = NStr(dr("Label"))
                                If Not IsDBNull(dr("LinkDB")) Then .LinkDB = NStr(dr("LinkDB"))
                                .LogChange = NBool(dr("LogChange"))
                                .NewLine = NBool(dr("NewLine"))
                                .Obligatorio = NBool(dr("Obligatorio"))
                                .Orden = NInt(dr("Orden"))
                                .Parametros = NStr(dr("Parámetros"))
                                .SoloAlta = NBool(dr("SoloAlta"))
                                .Tamano = NInt(dr("Tamaño"))
                                ' The control type comes from the m6Control column as a string.
                                .Tipo = NStr(dr("m6Control"))
                                .VarSet = NBool(dr("VarSet"))
                                .Visible = NBool(dr("Visible"))
                                .CSSColumns = NStr(dr("CSSColumns"))
                                .CSSControl = NStr(dr("CSSControl"))
                                ' The ToolTip column is optional. When it is absent the tooltip is
                                ' an empty string, not Nothing.
                                If oDtb.Columns.Contains("ToolTip") Then
                                    .ToolTip = NStr(dr("ToolTip"))
                                Else
                                    .ToolTip = ""
                                End If
                            End With

                            ' Fill has already read all rows into oDtb, so the open connection is
                            ' free for this second command. Only the form, control ID and profile
                            ' are passed here, not the language or model. The returned table is
                            ' disposed once its rows are copied.
                            Using oDtt_A As DataTable = LeerControlAcciones(oCnn, nForm, oCTL.ID, sPerfil)
                                For Each dr_A As DataRow In oDtt_A.Rows
                                    Dim oCTL_A As New ControlAccion
                                    With oCTL_A
                                        ' Each ControlAccion records the ID of the control that
                                        ' owns it.
                                        .Control = oCTL.ID
                                        .Accion = NStr(dr_A("idAcción"))
                                        .Evento = NStr(dr_A("Evento"))
                                        .ObjetoDB = NStr(dr_A("ObjetoDB"))
                                    End With
                                    ' Control actions are appended in the order their rows come
                                    ' back.
                                    oCTL.AccionesControl.Add(oCTL_A)
                                Next
                            End Using

                            ' The control is added only after its actions load. If
                            ' LeerControlAcciones throws, this control and every later one are
                            ' left out.
                            LstControl.Add(oCTL)
                        Next

                    Catch ex As Exception

                    End Try
                End Using
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using

        Return LstControl
    End Function

    ''' <summary>
    ''' Runs m6Form_Opciones for the form, language, profile and model and builds one Opcion per
    ''' row. sUsuario and sEmpresa are used only when an option's image comes from GetImage.
    ''' </summary>
    Public Function LeerFormOpciones2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String, ByVal sUsuario As String, ByVal sEmpresa As String) As System.Collections.Generic.List(Of Opcion)
        Dim LstOpciones As New List(Of Opcion)
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Using oDad As New SqlDataAdapter(oCmm)
                    Try
                        Dim oDtb As New DataTable
                        With oCmm
                            .Connection = oCnn
                            If (.Connection.State <> ConnectionState.Open) Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Opciones"
                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With

                        oDad.Fill(oDtb)

                        ' Hacemos el objeto Opcion a partir del Datarow de cada Opción
                        For Each dr As System.Data.DataRow In oDtb.Rows
                            ' Desde la funcion Conversores, sirve tambien si el valor es DBNull (retorna Nothing)
                            Dim oOpc As New Opcion
                            Dim oImg As Byte() = Nothing
                            ' The image is chosen in three ways. If the result has an SP column
                            ' and the row's SP is not null, GetImage builds it. If SP is null, the
                            ' Imagen column is used when not null. If there is no SP column at
                            ' all, Imagen is never read and the image stays Nothing. For example,
                            ' SP "X" calls GetImage with "X", SP null with stored bytes uses those
                            ' bytes, and a result without SP gives no image.
                            If oDtb.Columns.Contains("SP") Then
                                If Not IsDBNull(dr("SP")) Then
                                    ' GetImage is called once per row that has an SP, with the
                                    ' same server, database and user context passed in here.
                                    oImg = GetImage(sServer, sFailover, sBDD, NStr(dr("SP")), nIdioma, sPerfil, sModelo, sUsuario, sEmpresa)
                                Else
                                    If Not IsDBNull(dr("Imagen")) Then oImg = dr("Imagen")
                                End If
                            End If
                            With oOpc
                                ' Defecto, Form, ID and TipoForm are assigned straight from the
                                ' row, without the converters that handle DBNull.
                                .Defecto = dr("Defecto")
                                .Descripcion = NStr(dr("Descripción"))
                                .Form = dr("idForm")
                                .ID = dr("auOpción")
                                .TipoForm = dr("idTipoForm")
                                .VarVisible = NStr(dr("VarVisible"))
                                .Imagen = oImg
                            End With
                            LstOpciones.Add(oOpc)
                        Next

                    Catch ex As Exception

                    End Try
                End Using
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using

        ' An empty list on failure or no rows, as in the other list readers.
        Return LstOpciones

    End Function

    ''' <summary>
    ''' Returns the options under one title that a profile can see, with label text in the given
    ''' language. Options marked Visible=2 for the profile in m6Opciones_Perfiles, or for the model
    ''' in m6Opciones_Modelos, are excluded. On error it returns an empty DataTable.
    ''' </summary>
    Private Function LeerIconosOpciones(ByVal sCn As String, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sModelo As String, ByVal nTitulo As Integer) As System.Data.DataTable
        Dim oDtb As New DataTable
        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Using oDad As New SqlDataAdapter(oCmm)
                    Try
                        With oCmm
                            .Connection = oCnn
                            If (.Connection.State <> ConnectionState.Open) Then AbrirConexión(.Connection)
                            .CommandType = CommandType.Text
                            ' The query checks for the m6Pictures table when it runs. Without it,
                            ' Imagen and SP come back as null columns. With it, the picture is
                            ' joined by idImagen and SP is read from the option. Both branches
                            ' return the same column names, so callers read one shape either way.
                            ' A left join keeps options that have no picture.
                            .CommandText = "IF OBJECT_ID('m6Pictures','U') IS NULL " +
                                           "  SELECT O.idForm as 'Form', null as Imagen, dbo.m6FLabel(O.idLabel, @Idioma) as 'Opción', F.idTipoForm as 'Tipo', O.VarVisible, null as SP " +
                                           "  FROM m6Perfiles_Títulos_Opciones PTO " +
                                           "       inner join m6Opciones O on PTO.idOpción=O.auOpción " +
                                           "       inner join m6Forms F on O.idForm=F.auForm " +
                                           "  WHERE PTO.idPerfil=@Perfil and PTO.idTítulo=@Título and " +
                                           "        O.auOpción not in (SELECT idOpción FROM m6Opciones_Perfiles WHERE idPerfil=@Perfil and Visible=2) and " +
                                           "        O.auOpción not in (SELECT idOpción FROM m6Opciones_Modelos WHERE idModelo=@Modelo and Visible=2) " +
                                           "  ORDER BY Opción" +
                                " ELSE " +
                                           "  SELECT O.idForm as 'Form', m6Pictures.Picture as 'Imagen', dbo.m6FLabel(O.idLabel, @Idioma) as 'Opción', F.idTipoForm as 'Tipo', O.VarVisible, O.SP " +
                                           "  FROM m6Perfiles_Títulos_Opciones PTO " +
                                           "       inner join m6Opciones O on PTO.idOpción=O.auOpción " +
                                           "       inner join m6Forms F on O.idForm=F.auForm " +
                                           "       left join m6Pictures on O.idImagen=m6Pictures.auPicture " +
                                           "  WHERE PTO.idPerfil=@Perfil and PTO.idTítulo=@Título and " +
                                           "        O.auOpción not in (SELECT idOpción FROM m6Opciones_Perfiles WHERE idPerfil=@Perfil and Visible=2) and " +
                                           "        O.auOpción not in (SELECT idOpción FROM m6Opciones_Modelos WHERE idModelo=@Modelo and Visible=2) " +
                                           "  ORDER BY Opción"
                            ' The parameter types are fixed: a profile longer than 5 characters is
                            ' cut to 5 by the parameter size, and a language outside 0 to 255
                            ' fails the TinyInt conversion, which leaves the table empty.
                            .Parameters.Add("@Perfil", SqlDbType.Char, 5)
                            .Parameters("@Perfil").Value = sPerfil
                            .Parameters.Add("@Idioma", SqlDbType.TinyInt)
                            .Parameters("@Idioma").Value = nIdioma
                            .Parameters.Add("@Título", SqlDbType.Int)
                            .Parameters("@Título").Value = nTitulo
                            .Parameters.Add("@Modelo", SqlDbType.VarChar, 128)
                            .Parameters("@Modelo").Value = sModelo
                        End With

                        ' If Fill fails, oDtb is returned with no rows and no columns.
                        oDad.Fill(oDtb)
                    Catch ex As Exception
                    End Try
                End Using
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using

        Return oDtb

    End Function

    ''' <summary>
    ''' Returns the titles assigned to a profile, with label text in the given language and ordered
    ''' by that text. Without m6Pictures the image comes from the title's own Imagen column. With
    ''' it, the picture is joined by idImagen, and a title with no picture gets a null image.
    ''' </summary>
    Private Function LeerIconosTitulos(ByVal sCn As String, ByVal nIdioma As Integer, ByVal sPerfil As String) As System.Data.DataTable
        Dim oDtb As New DataTable
        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Using oDad As New SqlDataAdapter(oCmm)
                    Try
                        With oCmm
                            .Connection = oCnn
                            If (.Connection.State <> ConnectionState.Open) Then AbrirConexión(.Connection)
                            .CommandType = CommandType.Text
                            .CommandText = "IF OBJECT_ID('m6Pictures','U') IS NULL " +
                                           "  SELECT T.auTítulo, T.Imagen, dbo.m6FLabel(T.idLabel, @Idioma) as 'Título'  " +
                                           "  FROM m6Perfiles_Títulos PT inner join m6Títulos T on PT.idTítulo=T.auTítulo  " +
                                           "  WHERE PT.idPerfil=@Perfil  " +
                                           "  ORDER BY Título" +
                             " ELSE  " +
                                           "  SELECT T.auTítulo, m6Pictures.Picture 'Imagen', dbo.m6FLabel(T.idLabel, @Idioma) as 'Título'  " +
                                           "  FROM m6Perfiles_Títulos PT  " +
                                           "       inner join m6Títulos T on PT.idTítulo=T.auTítulo  " +
                                           "       left join m6Pictures on T.idImagen=m6Pictures.auPicture  " +
                                           "  WHERE PT.idPerfil=@Perfil  " +
                                           "  ORDER BY Título"
                            ' The profile is sent as Char(5) and the language as TinyInt, the same
                            ' as for the option icons.
                            .Parameters.Add("@Perfil", SqlDbType.Char, 5)
                            .Parameters("@Perfil").Value = sPerfil
                            .Parameters.Add("@Idioma", SqlDbType.TinyInt)
                            .Parameters("@Idioma").Value = nIdioma
                        End With

                        oDad.Fill(oDtb)
                    Catch ex As Exception
                    End Try
                End Using
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using

        Return oDtb

    End Function

    Public Function LeerLastTop(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sLT As String, ByVal sPerfil As String, ByVal sUser As String, ByVal nForm As Integer) As String
        Dim sRet As String = ""
        Dim oDtb As New DataTable
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)

        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Using oDad As New SqlDataAdapter(oCmm)
                    Try
                        With oCmm
                            .Connection = oCnn
                            If (.Connection.State <> ConnectionState.Open) Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            ' Only "L" selects m6GetLast. Any other value, such as "T" or an empty
                            ' string, selects m6GetTop.
                            .CommandText = IIf(sLT = "L", "m6GetLast", "m6GetTop")
                            Dim oParamPerfil As SqlParameter = New SqlParameter("@Perfil", SqlDbType.Char, 5) With {.Value = sPerfil}
                            .Parameters.Add(oParamPerfil)
                            ' The user code is also sent as Char(5), so longer values are cut to 5
                            ' characters.
                            Dim oParamUsuario As SqlParameter = New SqlParameter("@Usuario", SqlDbType.Char, 5) With {.Value = sUser}
                            .Parameters.Add(oParamUsuario)
                            Dim oParamForm As SqlParameter = New SqlParameter("@Form", SqlDbType.Int) With {.Value = nForm}
                            .Parameters.Add(oParamForm)
                            ' @Ret is an InputOutput varchar(max), where size -1 means max. It is
                            ' sent as null so the procedure always receives a value for it.
                            Dim oParamRet As SqlParameter = New SqlParameter("@Ret", SqlDbType.VarChar, -1) With {.Direction = ParameterDirection.InputOutput, .Value = DBNull.Value}
                            .Parameters.Add(oParamRet)
                            .ExecuteNonQuery()
                            ' If the procedure leaves @Ret null, converting DBNull to String
                            ' throws. The catch then leaves sRet as the empty string.
                            sRet = .Parameters("@Ret").Value
                        End With
                    Catch ex As Exception
                    End Try
                End Using
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using
        Return sRet
    End Function

    ''' <summary>
    ''' Reads up to four logo images. With no application name it reads m6Logos. Otherwise it reads
    ''' m6Aplicaciones_Logos filtered by that application.
    ''' </summary>
    Public Function LeerLogos(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sAplicacion As String) As Logos
        Dim oLogos As New Logos
        Dim oDtb As New DataTable
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Using oDad As New SqlDataAdapter(oCmm)
                    Try
                        With oCmm
                            .Connection = oCnn
                            If (.Connection.State <> ConnectionState.Open) Then AbrirConexión(.Connection)
                            .CommandType = CommandType.Text
                            ' Both null and empty strings count as no application.
                            If String.IsNullOrEmpty(sAplicacion) Then
                                .CommandText = "SELECT * FROM m6Logos"
                            Else
                                .CommandText = "SELECT * FROM m6Aplicaciones_Logos WHERE idAplicación=@Aplicación"
                                .Parameters.Add(New SqlParameter("@Aplicación", SqlDbType.VarChar, 128))
                                .Parameters("@Aplicación").Value = sAplicacion
                            End If
                        End With
                        ' Only the query is inside the Try. The row mapping below runs outside it,
                        ' so an error there reaches the caller.
                        oDad.Fill(oDtb)
                    Catch ex As Exception
                    End Try
                End Using
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using

        If Not IsNothing(oDtb) Then
            For Each oRow As DataRow In oDtb.Rows
                ' Each row's idLogo picks the slot. For example, idLogo 3 fills Logo3, idLogo 5 or
                ' 0 is ignored, and two rows with idLogo 2 leave the later row's image in Logo2.
                ' If the fill failed, the table has no rows and all four logos keep their
                ' defaults.
                Select Case NInt(oRow("idLogo"))
                    Case 1
                        oLogos.Logo1 = NBytes(oRow("Imagen"))
                    Case 2
                        oLogos.Logo2 = NBytes(oRow("Imagen"))
                    Case 3
                        oLogos.Logo3 = NBytes(oRow("Imagen"))
                    Case 4
                        oLogos.Logo4 = NBytes(oRow("Imagen"))
                End Select
            Next
        End If

        ' The Logos object is always returned, even when no rows were read.
        Return oLogos
    End Function

    ''' <summary>
    ''' Runs m6Mensaje for a message key and language and returns a Mensaje holding the text from
    ''' the first row. sName is not used by the query.
    ''' </summary>
    Public Function LeerMensaje(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sName As String, ByVal sMensaje As String, ByVal nIdioma As Integer) As Mensaje
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        Dim oRet As New Mensaje
        Using oCnn As New SqlConnection(sCn)
            Using oCmm As New SqlCommand()
                Try
                    Dim oDR As SqlDataReader
                    With oCmm
                        .Connection = oCnn
                        If (.Connection.State <> ConnectionState.Open) Then AbrirConexión(.Connection)
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6Mensaje"
                        .Parameters.AddWithValue("@Mensaje", sMensaje)
                        .Parameters.AddWithValue("@m6Idioma", nIdioma)
                        ' A data reader is used instead of an adapter because only one value from
                        ' one row is needed.
                        oDR = .ExecuteReader()
                    End With
                    ' Only the first row is read. With no rows, Texto keeps the value a new
                    ' Mensaje starts with.
                    If oDR.Read() Then
                        oRet.Texto = oDR("Mensaje")
                    End If
                    ' The reader is closed here so the connection is no longer in use by it when
                    ' it is closed below. If anything above throws, this line is skipped and the
                    ' reader is left to the connection's disposal.
                    oDR.Close()
                    oDR = Nothing
                Catch ex As Exception
                End Try
                oCnn.Close()
                oCmm.Dispose()
            End Using
            oCnn.Dispose()
        End Using

        ' A Mensaje is returned even when the call fails, so callers never get Nothing.
        Return oRet

    End Function

End Module

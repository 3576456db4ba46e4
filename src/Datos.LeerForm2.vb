' Builds a DatosForm describing one screen from SQL Server stored procedures, with form 0 handled
' separately as a menu built from title and option icon tables. For any other form, one
' SqlConnection is shared by a fixed sequence of sections: header, controls with their actions,
' options, actions, multiform layout, dashboard panels and per-user options. Each section fills
' its own DataTable and appends rows to the matching list on the result. Each section has its own
' Try, so an exception stops only the rest of that section's rows while later sections still run.
' The header section must run before the dashboard section, which reads the form type the header
' sets, and the finished result goes through PerfilK when keys are supplied.
Imports System.Data.SqlClient

Partial Public Module Datos

#Region "Forms"
    Public Function LeerForm2(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nIdioma As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sModelo As String, ByVal sDescripcionPerfil As String, ByVal sEmpresa As String, ByVal aClaves As List(Of Clave)) As DatosForm
        Dim resultado As New DatosForm()
        ' The string is built once and reused by the icon readers, by the shared SqlConnection
        ' and, after rewriting, by PerfilK at the end.
        Dim sConexión As String = Conecta(sServer, sFailover, sBDD, True)

        ' Form 0 never queries m6Form_Datos: its header comes from the arguments and its body is
        ' the icon menu, which is why Tipo is a blank char rather than a database value.
        If nForm = 0 Then
            With resultado.Form
                .FormId = nForm
                .Tipo = " "c
                .Titulo = sDescripcionPerfil
            End With
            ' Opciones ends up flat, each title followed by its own options; for example, title A
            ' with two options and title B with one gives A, A1, A2, B, B1.
            Using dtTitulos As DataTable = LeerIconosTitulos(sConexión, nIdioma, sPerfil)
                For Each drTitulo As DataRow In dtTitulos.Rows
                    Dim oTitulo As New Opcion()
                    Dim aImagen As Byte() = Nothing

                    ' A null Imagen leaves the title's Imagen as Nothing rather than an empty
                    ' array.
                    If Not IsDBNull(drTitulo("Imagen")) Then
                        aImagen = CType(drTitulo("Imagen"), Byte())
                    End If

                    oTitulo.Descripcion = Conversores.NStr(drTitulo("Título"))
                    oTitulo.ID = Conversores.NInt(drTitulo("auTítulo"))
                    oTitulo.Imagen = aImagen
                    resultado.Opciones.Add(oTitulo)

                    ' Runs one extra query per title, passing the title's ID so only that title's
                    ' options come back.
                    Using oOpciones As DataTable = LeerIconosOpciones(sConexión, nIdioma, sPerfil, sModelo, oTitulo.ID)
                        For Each oOpcion As DataRow In oOpciones.Rows
                            Dim oResultado As New Opcion()
                            Dim aImagenOpcion As Byte() = Nothing

                            ' When SP is filled, the image comes from GetImage using that name,
                            ' and the stored Imagen column is ignored even if it holds data.
                            If IsDBNull(oOpcion("SP")) Then
                                If Not IsDBNull(oOpcion("Imagen")) Then
                                    aImagenOpcion = CType(oOpcion("Imagen"), Byte())
                                End If
                            Else
                                aImagenOpcion = GetImage(sServer, sFailover, sBDD, Conversores.NStr(oOpcion("SP")), nIdioma, sPerfil, sModelo, sUser, sEmpresa)
                            End If

                            oResultado.Descripcion = Conversores.NStr(oOpcion("Opción"))
                            oResultado.Form = Conversores.NInt(oOpcion("Form"))
                            oResultado.TipoForm = Conversores.NChar(oOpcion("Tipo"))
                            ' Options carry their parent title's ID rather than an ID of their
                            ' own, which is what ties A1 and A2 to A in the flat list.
                            oResultado.ID = oTitulo.ID
                            oResultado.VarVisible = Conversores.NStr(oOpcion("VarVisible"))
                            oResultado.Imagen = aImagenOpcion
                            resultado.Opciones.Add(oResultado)
                        Next
                    End Using
                Next
            End Using
            ' Returning here skips every later section and the PerfilK step, so aClaves has no
            ' effect for form 0.
            Return resultado
        End If

        ' This one connection is shared by all the sections below; whichever section first finds
        ' it closed opens it through AbrirConexión, and the rest reuse it open.
        Using oConexión As New SqlConnection(sConexión)
            Using cmd As New SqlCommand
                Using da As New SqlDataAdapter(cmd)
                    ' The Catch is empty, so if opening, filling or reading throws, this section
                    ' simply adds nothing more and the method continues with the next section.
                    Try
                        Dim dt As New DataTable
                        With cmd
                            .Connection = oConexión
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Datos"

                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                        End With
                        da.Fill(dt)

                        ' Only the first row is read; when the procedure returns no rows,
                        ' resultado.Form keeps the values it got from New DatosForm, and Forms
                        ' receives nothing.
                        If dt.Rows.Count > 0 Then
                            Dim dr As DataRow = dt.Rows(0)

                            With resultado.Form
                                .FormId = nForm
                                .Tipo = Conversores.NChar(dr("Tipo"))
                                ' A null Título leaves Titulo at whatever it already held instead
                                ' of overwriting it.
                                If Not IsDBNull(dr("Título")) Then .Titulo = Conversores.NStr(dr("Título"))
                            End With

                            ' Forms is filled only in this branch, so it holds at most one entry
                            ' for the form that was asked for.
                            resultado.Forms.Add(resultado.Form)
                        End If
                    Catch ex As Exception
                    End Try
                End Using
            End Using

            Using cmd As New SqlCommand
                Using da As New SqlDataAdapter(cmd)
                    Try
                        Dim dt As New DataTable
                        With cmd
                            .Connection = oConexión
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Controls"

                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With
                        da.Fill(dt)

                        For Each dr As DataRow In dt.Rows
                            Dim oControl As New Control
                            Dim aImagen As Byte() = Nothing

                            If Not IsDBNull(dr("Imagen")) Then
                                aImagen = CType(dr("Imagen"), Byte())
                            End If


                            ' Columns wrapped in IsDBNull checks (Defecto, idFormD, LinkDB) keep
                            ' the control's existing values when null; the rest rely on the
                            ' Conversores helpers to turn nulls into values.
                            With oControl
                                .Codigo = Conversores.NBool(dr("Código"))
                                .Columna = Conversores.NInt(dr("Columna"))
                                .ID = Conversores.NInt(dr("idControl"))
                                If Not IsDBNull(dr("Defecto")) Then .Defecto = Conversores.NStr(dr("Defecto"))
                                .Enabled = Conversores.NBool(dr("Enabled"))
                                If Not IsDBNull(dr("idFormD")) Then .FormD = Conversores.NInt(dr("idFormD"))
                                .Imagen = aImagen
                                ' Imagen2 is reset here and filled below only for buttons whose
                                ' parameters name an image.
                                .Imagen2 = Nothing
                                .Label = Conversores.NStr(dr("Label"))
                                If Not IsDBNull(dr("LinkDB")) Then .LinkDB = Conversores.NStr(dr("LinkDB"))
                                .LogChange = Conversores.NBool(dr("LogChange"))
                                .NewLine = Conversores.NBool(dr("NewLine"))
                                .Obligatorio = Conversores.NBool(dr("Obligatorio"))
                                .Orden = Conversores.NInt(dr("Orden"))
                                .Parametros = Conversores.NStr(dr("Parámetros"))
                                .SoloAlta = Conversores.NBool(dr("SoloAlta"))
                                .Tamano = Conversores.NInt(dr("Tamaño"))
                                .Tipo = Conversores.NStr(dr("m6Control"))
                                .VarSet = Conversores.NBool(dr("VarSet"))
                                .Visible = Conversores.NBool(dr("Visible"))
                                .CSSColumns = Conversores.NStr(dr("CSSColumns"))
                                .CSSControl = Conversores.NStr(dr("CSSControl"))
                                ' ToolTip is optional in the result set, so an empty string is
                                ' stored when the procedure does not return that column.
                                If dt.Columns.Contains("ToolTip") Then
                                    .ToolTip = Conversores.NStr(dr("ToolTip"))
                                Else
                                    .ToolTip = ""
                                End If

                                If .Tipo = "m6Button" Then
                                    ' Four separators are appended so that index 3 always exists:
                                    ' "a·b" becomes "a·b····", whose fourth field is empty, while
                                    ' "a·b·c·42" yields "42".
                                    Dim sImage As String = (.Parametros & "····").Split("·"c)(3)
                                    ' A non-empty fourth field goes through CInt; a value that is
                                    ' not a number throws, which ends this section's loop, so that
                                    ' control and every later one are not added.
                                    If Not String.IsNullOrEmpty(sImage) Then .Imagen2 = GetImage(sServer, sFailover, sBDD, CInt(sImage))
                                End If
                            End With

                            ' Actions are read through the already open oConexión, not the string,
                            ' with one extra query per control row.
                            Using oDT As DataTable = LeerControlAcciones(oConexión, nForm, oControl.ID, sPerfil)
                                For Each drD As DataRow In oDT.Rows
                                    Dim oAccion As New ControlAccion()
                                    oAccion.Control = oControl.ID
                                    oAccion.Accion = Conversores.NStr(drD("idAcción"))
                                    oAccion.Evento = Conversores.NStr(drD("Evento"))
                                    oAccion.ObjetoDB = Conversores.NStr(drD("ObjetoDB"))
                                    oControl.AccionesControl.Add(oAccion)
                                Next
                            End Using

                            ' The control is added only after its actions are attached, so a
                            ' failure while reading actions leaves that control out of Controles.
                            resultado.Controles.Add(oControl)
                        Next
                    Catch ex As Exception
                    End Try
                End Using
            End Using

            ' Opciones
            Using cmd As New SqlCommand
                Using da As New SqlDataAdapter(cmd)
                    Try
                        Dim dtO As New DataTable
                        With cmd
                            .Connection = oConexión
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Opciones"

                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With
                        da.Fill(dtO)

                        For Each dr As DataRow In dtO.Rows
                            Dim oResultado As New Opcion()
                            Dim aImagen As Byte() = Nothing

                            ' SP is an optional column here; when it is missing, no image is
                            ' loaded at all, even if an Imagen column is present.
                            If dtO.Columns.Contains("SP") Then
                                If IsDBNull(dr("SP")) Then
                                    If Not IsDBNull(dr("Imagen")) Then
                                        aImagen = CType(dr("Imagen"), Byte())
                                    End If
                                Else
                                    ' Same rule as the form 0 menu: a non-null SP means the image
                                    ' comes from GetImage, not from the stored column.
                                    aImagen = GetImage(sServer, sFailover, sBDD, Conversores.NStr(dr("SP")), nIdioma, sPerfil, sModelo, sUser, sEmpresa)
                                End If
                            End If

                            ' Unlike a control's Defecto, which is text, an option's Defecto is
                            ' read as a boolean.
                            oResultado.Defecto = Conversores.NBool(dr("Defecto"))
                            oResultado.Descripcion = Conversores.NStr(dr("Descripción"))
                            oResultado.Form = Conversores.NInt(dr("idForm"))
                            ' Here each option keeps its own auOpción as ID, unlike the form 0
                            ' menu, where options take their title's ID.
                            oResultado.ID = Conversores.NInt(dr("auOpción"))
                            oResultado.TipoForm = Conversores.NChar(dr("idTipoForm"))
                            oResultado.VarVisible = Conversores.NStr(dr("VarVisible"))
                            oResultado.Imagen = aImagen

                            resultado.Opciones.Add(oResultado)
                        Next
                    Catch ex As Exception
                    End Try
                End Using
            End Using

            ' Acciones
            Using cmd As New SqlCommand
                Using da As New SqlDataAdapter(cmd)
                    Try
                        Dim dtC As New DataTable
                        With cmd
                            .Connection = oConexión
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Form_Acciones"

                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With
                        da.Fill(dtC)

                        For Each dr As DataRow In dtC.Rows
                            Dim oResultado As New Accion()
                            Dim aImagen As Byte() = Nothing

                            ' This procedure names its picture column Image, not Imagen as in the
                            ' other sections.
                            If Not IsDBNull(dr("Image")) Then
                                aImagen = CType(dr("Image"), Byte())
                            End If

                            ' The action's id column is stored in Name2, and ObjetoDB and
                            ' ObjetoDBFinal are both read as strings.
                            oResultado.Name2 = Conversores.NStr(dr("idAcción"))
                            oResultado.Descripcion = Conversores.NStr(dr("Descripción"))
                            oResultado.EnableIns = Conversores.NBool(dr("EnabledIns"))
                            oResultado.EnableSel = Conversores.NBool(dr("EnabledSel"))
                            oResultado.EnableUpd = Conversores.NBool(dr("EnabledUpd"))
                            oResultado.Final = Conversores.NInt(dr("Final"))
                            oResultado.FormLink = Conversores.NInt(dr("FormLink"))
                            oResultado.Imagen = aImagen
                            oResultado.ObjetoDB = Conversores.NStr(dr("ObjetoDB"))
                            oResultado.ObjetoDBFinal = Conversores.NStr(dr("ObjetoDBFinal"))
                            oResultado.ToolTip = Conversores.NStr(dr("ToolTip"))

                            resultado.Acciones.Add(oResultado)
                        Next
                    Catch ex As Exception
                    End Try
                End Using
            End Using

            ' MultiForms
            Using cmd As New SqlCommand
                Using da As New SqlDataAdapter(cmd)
                    Try
                        Dim dtM As New DataTable
                        With cmd
                            .Connection = oConexión
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Multiform_Forms"

                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@m6Idioma", nIdioma)
                        End With
                        da.Fill(dtM)

                        For Each dr As DataRow In dtM.Rows
                            Dim oResultado As New MultiForm
                            With oResultado
                                ' Columna, Columnas, Fila and Filas give each child form's grid
                                ' position and span within the multiform.
                                .Columna = Conversores.NInt(dr("Columna"))
                                .Columnas = Conversores.NInt(dr("Columnas"))
                                .Fila = Conversores.NInt(dr("Fila"))
                                .Filas = Conversores.NInt(dr("Filas"))
                                .Form = Conversores.NInt(dr("idForm"))
                                .Label = Conversores.NStr(dr("Label"))
                                .TipoForm = Conversores.NChar(dr("idTipoForm"))
                                ' HSplit is read only inside this check, so both split flags keep
                                ' their defaults when the result set has no VSplit column.
                                If dtM.Columns.Contains("VSplit") Then
                                    .VSplit = Conversores.NBool(dr("VSplit"))
                                    .HSplit = Conversores.NBool(dr("HSplit"))
                                End If
                            End With
                            resultado.MultiForms.Add(oResultado)
                        Next
                    Catch ex As Exception
                    End Try
                End Using
            End Using

            ' Dashboard
            If resultado.Form.Tipo = "H"c Then
                ' This section only runs when the header section set Tipo to "H"; if that section
                ' failed or found no row, no panels are loaded.
                Using cmd As New SqlCommand
                    Using da As New SqlDataAdapter(cmd)
                        Try
                            Dim dtD As New DataTable
                            With cmd
                                .Connection = oConexión
                                If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = "m6Dashboard_Panels"

                                .Parameters.AddWithValue("@Form", nForm)
                                .Parameters.AddWithValue("@m6Idioma", nIdioma)
                            End With
                            da.Fill(dtD)

                            ' Each row becomes one panel with its grid position, span and label,
                            ' added in the order the procedure returns them.
                            For Each dr As DataRow In dtD.Rows
                                Dim oResultado As New Dashboard()
                                oResultado.Columna = Conversores.NInt(dr("Columna"))
                                oResultado.Columnas = Conversores.NInt(dr("Columnas"))
                                oResultado.Fila = Conversores.NInt(dr("Fila"))
                                oResultado.Filas = Conversores.NInt(dr("Filas"))
                                oResultado.Panel = Conversores.NInt(dr("idPanel"))
                                oResultado.Label = Conversores.NStr(dr("Label"))

                                resultado.Dashboards.Add(oResultado)
                            Next
                        Catch ex As Exception
                        End Try
                    End Using
                End Using
            End If


            ' Opciones de Usuario
            Using cmd As New SqlCommand
                Using da As New SqlDataAdapter(cmd)
                    Try
                        Dim dtO As New DataTable
                        With cmd
                            .Connection = oConexión
                            If .Connection.State <> ConnectionState.Open Then AbrirConexión(.Connection)
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6Perfil_Opciones_Usuario"

                            ' This procedure takes @Perfil, @Usuario and @Form instead of the @m6
                            ' names, and it is the only section that receives sUser.
                            .Parameters.AddWithValue("@Perfil", sPerfil)
                            .Parameters.AddWithValue("@Usuario", sUser)
                            .Parameters.AddWithValue("@Form", nForm)
                        End With
                        da.Fill(dtO)

                        For Each dr As DataRow In dtO.Rows
                            Dim oResultado As New OpcionUsuario()

                            ' Each user option is only a name and a filter string; no other
                            ' columns are read.
                            oResultado.Nombre = Conversores.NStr(dr("Nombre"))
                            oResultado.Filtro = Conversores.NStr(dr("Filtro"))

                            resultado.OpcionesUsuario.Add(oResultado)
                        Next
                    Catch ex As Exception
                    End Try
                End Using
                ' Closed explicitly after the last section; the enclosing Using would also dispose
                ' it.
                oConexión.Close()
            End Using

        End Using

        ' A null or empty aClaves list skips the key step, and the result is returned as built.
        If Not IsNothing(aClaves) Then
            If aClaves.Count > 0 Then
                Dim sCadena As String = ""
                ' Contains and Replace are case-sensitive and Replace changes every match: a
                ' string with "X_m6;user" becomes "X;user", and otherwise "X;user" becomes
                ' "X_Standard;user".
                If sConexión.Contains("_m6;user") Then
                    sCadena = sConexión.Replace("_m6;user", ";user")
                Else
                    sCadena = sConexión.Replace(";user", "_Standard;user")
                End If
                ' PerfilK receives the fully built resultado, after all the sections above have
                ' run.
                PerfilK(sCadena, aClaves, resultado, False)
            End If
        End If

        Return resultado
    End Function

#End Region

End Module

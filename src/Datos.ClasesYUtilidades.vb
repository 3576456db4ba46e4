' Holds the plain data classes for profiles, forms, controls, actions, workflows and panels, plus
' SQL Server helpers for the Datos module. PerfilK trims a loaded DatosForm in place: for each key
' it removes matching actions and options and overrides control flags, but only when ValorK
' reports that the key's table row count has reached its threshold. TratarError turns an exception
' into text and hands it to TratarErrorIns, which logs it through the m6LogErrorIns procedure and
' returns that procedure's message. The rest are small helpers for variable lookup, variable
' serialisation and reading the latest version description; each builds its connection string with
' Conecta and opens through AbrirConexión.
Imports System.IO
Imports System.Data.SqlClient

Partial Public Module Datos


#Region "Configuracion Inicial"

    ''' <summary>
    ''' Pairs a form number with a name and filter; the defaults of 0 and empty strings mean an
    ''' unset entry reads as empty rather than Nothing.
    ''' </summary>
    Public Class Entorno
        Public Form As Integer = 0
        Public Nombre As String = ""
        Public Filtro As String = ""
    End Class

    ''' <summary>
    ''' Scalar fields start as Nothing or False, but the three lists are created with each instance,
    ''' so callers can Add to them straight away.
    ''' </summary>
    Public Class PerfilDatos
        Public Descripcion As String
        Public Server As String
        Public BDD As String
        Public AccesoLog As Boolean
        Public AccesoSat As Boolean
        Public m6 As Boolean
        Public Externo As String
        Public Imagen() As Byte

        Public Titulos As New List(Of Datos.Opcion)
        Public Opciones As New List(Of Datos.Opcion)
        Public Entornos As New List(Of Datos.Entorno)
    End Class

    ''' <summary>
    ''' Byte components keep each colour channel in the range 0 to 255.
    ''' </summary>
    Public Class ColorM
        Public R As Byte
        Public G As Byte
        Public B As Byte
    End Class

    ''' <summary>
    ''' Each colour member is Nothing until a ColorM is assigned to it.
    ''' </summary>
    Public Class ColoresM
        Public Back1 As Datos.ColorM
        Public Back2 As Datos.ColorM
        Public Back3 As Datos.ColorM
        Public Back4 As Datos.ColorM
        Public Fore1 As Datos.ColorM
    End Class

    Public Class Logos
        Public Logo1() As Byte
        Public Logo2() As Byte
        Public Logo3() As Byte
        Public Logo4() As Byte
    End Class
#End Region


#Region "Buscar Datos"

    Public Class Mensaje
        Public Name As String = ""
        Public Code As String = ""
        Public Texto As String = ""
    End Class

    ''' <summary>
    ''' Tipo defaults to a single space character, and both boolean flags default to True.
    ''' </summary>
    Public Class Form
        Public FormId As Integer = 0
        Public Titulo As String = ""
        Public Tipo As Char = " "c
        Public OpcionDefecto As Boolean = True
        Public TituloPerfil As Integer = 0
        Public FormsLNK As String = ""
        Public AutoPanels As Boolean = True
    End Class

    ''' <summary>
    ''' Tipo has no initialiser, unlike the other fields, so it stays Nothing until set.
    ''' </summary>
    Public Class FormControlsCheck
        Public Control As Integer = 0
        Public Titulo As String = ""
        Public Tipo As String
        Public Check As Boolean = False
        Public Edit As Boolean = False
    End Class

    Public Class Panel
        Public Number As Integer = 0
        Public Col As Integer = 0
        Public Columns As Integer = 0
        Public Row As Integer = 0
        Public Rows As Integer = 0
        Public Rows0 As Integer = 0
        Public Visible As Boolean = False
        Public Estado As Integer = 0
        Public IsHeigh0 As Boolean = False
    End Class

    ''' <summary>
    ''' ID is the value PerfilK matches against the ids in Clave.Opciones when it removes options.
    ''' </summary>
    Public Class Opcion
        Public Descripcion As String = ""
        Public Form As Integer = 0
        Public TipoForm As Char = " "c
        Public Defecto As Boolean = False
        Public ID As Integer = 0
        Public Imagen() As Byte = Nothing
        Public ProcesoWF As Integer = 0
        Public VarVisible As String
    End Class

    Public Class OpcionUsuario
        Public Nombre As String = ""
        Public Filtro As String = ""
    End Class

    Public Class Dashboard
        Public Panel As Integer = 0
        Public Label As String = ""
        Public Columna As Integer = 0
        Public Fila As Integer = 0
        Public Columnas As Integer = 0
        Public Filas As Integer = 0
    End Class

    Public Class MultiForm
        Public Form As Integer = 0
        Public Label As String = ""
        Public TipoForm As Char = " "c
        Public Columna As Integer = 0
        Public Fila As Integer = 0
        Public Columnas As Integer = 0
        Public Filas As Integer = 0
        Public VSplit As Boolean = False
        Public HSplit As Boolean = False
    End Class

    ''' <summary>
    ''' ID is what PerfilK matches ControlK.ID against; Visible, Enabled, Obligatorio, LogChange and
    ''' FormD are the fields it can override.
    ''' </summary>
    Public Class Control
        Public ID As Integer = 0
        Public Label As String = ""
        Public LinkDB As String = ""
        Public FormD As Integer = 0
        Public Orden As Integer = 0
        Public Tipo As String = ""
        Public Parametros As String = ""
        Public Visible As Boolean = False
        Public Enabled As Boolean = False
        Public Obligatorio As Boolean = False
        Public SoloAlta As Boolean = False
        Public Tamano As Integer = 0
        Public VarSet As Boolean = False
        Public Codigo As Boolean = False
        Public LogChange As Boolean = False
        Public NewLine As Boolean = False
        Public Defecto As String = ""
        Public Columna As Integer = 0
        Public Imagen() As Byte = Nothing
        Public Imagen2() As Byte = Nothing
        Public CSSColumns As String
        Public CSSControl As String
        Public ToolTip As String
        ''' <summary>
        ''' Created per instance, so every control starts with an empty action list rather than
        ''' Nothing.
        ''' </summary>
        Public AccionesControl As New List(Of Datos.ControlAccion)
    End Class

    Public Class ControlAccion
        Public Control As Integer = 0
        Public Evento As String = ""
        Public Accion As String = ""
        Public ObjetoDB As String = ""
    End Class

    Public Class WorkFlow
        Public Proceso As Integer = 0
        Public DProceso As String = ""
        Public Direccion As Integer = 0
        Public DDireccion As String = ""
        Public Estado As Integer = 0
        Public DEstado As String = ""
        Public EstadoC As Integer = 0
        Public DEstadoC As String = ""
        Public EstadoR As Integer = 0
        Public DEstadoR As String = ""
        Public DireccionE As Integer = 0
        Public DDireccionE As String = ""
        Public DireccionD As Integer = 0
        Public DDireccionD As String = ""
        Public ObjetoDB As String = ""
    End Class

    ''' <summary>
    ''' PerfilK finds actions to remove by comparing ObjetoDB with the strings in Clave.ObjetosDB.
    ''' </summary>
    Public Class Accion
        Public Name2 As String = ""
        Public Descripcion As String = ""
        Public ObjetoDB As String = ""
        Public Imagen() As Byte = Nothing
        Public ToolTip As String = ""
        Public Final As Integer = 0
        Public FormLink As Integer = 0
        Public ObjetoDBFinal As String = ""
        Public EnableSel As Boolean = False
        Public EnableUpd As Boolean = False
        Public EnableIns As Boolean = False
        Public m6LoginAcción As Integer = 0
        Public m6LoginUserID As String = ""
        Public m6LoginPassword As String = ""
        Public m6LoginMail As String = ""
        Public m6LoginActivo As String = ""
    End Class

    ''' <summary>
    ''' Uses auto-implemented properties, while the other classes here expose public fields.
    ''' </summary>
    Public Class Idioma
        Public Property ID As Integer
        Public Property Descripcion As String
        Public Property ISO As String
    End Class

    ''' <summary>
    ''' Every list is created up front, so an empty form carries empty collections; PerfilK removes
    ''' from Acciones and Opciones and edits Controles in place.
    ''' </summary>
    Public Class DatosForm
        Public Form As New Datos.Form
        Public Forms As New List(Of Datos.Form)
        Public Controles As New List(Of Datos.Control)
        Public Opciones As New List(Of Datos.Opcion)
        Public Acciones As New List(Of Datos.Accion)
        Public WorkFlows As New List(Of Datos.WorkFlow)
        Public MultiForms As New List(Of Datos.MultiForm)
        Public OpcionesUsuario As New List(Of Datos.OpcionUsuario)
        Public Dashboards As New List(Of Datos.Dashboard)
        Public Panels As New List(Of Datos.Panel)
    End Class

    ''' <summary>
    ''' ReturnValue starts at -1, and Table stays Nothing until a DataSet is assigned.
    ''' </summary>
    Public Class DatosTable
        Public ReturnValue As Integer = -1
        Public Table As DataSet
        Public MsgError As String = ""
        Public Log As String = ""
    End Class
#End Region

#Region "Perfil"
    ''' <summary>
    ''' PerfilK reads each flag as three-way: 0 leaves the control unchanged, 1 sets the matching
    ''' property True, and any other value sets it False. Click 0 or 1 leaves FormD alone; any other
    ''' value sets FormD to 0.
    ''' </summary>
    Public Class ControlK
        Public ID As Integer = 0
        Public Obligatorio As Integer = 0
        Public Visible As Integer = 0
        Public Enabled As Integer = 0
        Public LogChange As Integer = 0
        Public [Click] As Integer = 0
    End Class

    ''' <summary>
    ''' ObjetosDB, Opciones and Controls are not created here; PerfilK enumerates ObjetosDB for
    ''' every key, and the other two unless lSóloAcciones is True, so they must be assigned first.
    ''' </summary>
    Public Class Clave
        Public ID As Integer = 0
        Public TableName As String = ""
        Public Valor As String = ""
        Public Key As String = ""
        Public ValorK As Boolean = True
        Public ObjetosDB As List(Of String)
        Public Opciones As List(Of Integer)
        Public Controls As List(Of Datos.ControlK)
    End Class

    ''' <summary>
    ''' Applies each key to the form in order. An item is removed or overridden when ValorK(sCn,
    ''' TableName, Valor, False) is True, meaning the table's row count is at least Valor. For
    ''' example, with Valor "5", a table of 5 rows removes the item and a table of 4 keeps it. A
    ''' non-numeric Valor or a failed query also yields True. ValorK runs again for every matched
    ''' item, so one key can query the same table several times.
    ''' </summary>
    Private Sub PerfilK(ByVal sCn As String, ByVal aClaves As List(Of Datos.Clave), ByRef oDatosForm As Datos.DatosForm, Optional ByVal lSóloAcciones As Boolean = False)
        For Each oClave As Datos.Clave In aClaves
            For Each sObjeto As String In oClave.ObjetosDB
                ' Copies the loop value into a local so the lambda captures a fixed value.
                Dim sObjetoDB As String = sObjeto
                ' FirstOrDefault finds only the first action with this ObjetoDB, so a second
                ' action with the same value stays in the list.
                Dim oAccion As Datos.Accion = oDatosForm.Acciones.FirstOrDefault(Function(x) x.ObjetoDB = sObjetoDB)
                If Not IsNothing(oAccion) Then
                    If ValorK(sCn, oClave.TableName, oClave.Valor, False) Then
                        ' Removing here is allowed because the loop enumerates the key's
                        ' ObjetosDB, not Acciones.
                        oDatosForm.Acciones.Remove(oAccion)
                    End If
                End If
            Next

            ' When lSóloAcciones is True, only actions are filtered; options and controls are left
            ' as loaded.
            If Not lSóloAcciones Then

                For Each ID As Integer In oClave.Opciones
                    Dim iID As Integer = ID
                    Dim oOpcion As Datos.Opcion =
                                    oDatosForm.Opciones.FirstOrDefault(Function(x) x.ID = iID)
                    If Not IsNothing(oOpcion) Then
                        If ValorK(sCn, oClave.TableName, oClave.Valor, False) Then
                            oDatosForm.Opciones.Remove(oOpcion)
                        End If
                    End If
                Next

                For Each oControlK As Datos.ControlK In oClave.Controls
                    Dim iControlID As Integer = oControlK.ID
                    Dim oControl As Datos.Control =
                        oDatosForm.Controles.FirstOrDefault(Function(x) x.ID = iControlID)
                    If Not IsNothing(oControl) Then
                        If ValorK(sCn, oClave.TableName, oClave.Valor, False) Then
                            ' Case 0 is intentionally empty, so a zero flag keeps whatever value
                            ' the control already had.
                            Select Case oControlK.Visible
                                Case 0
                                Case 1
                                    oControl.Visible = True
                                Case Else
                                    oControl.Visible = False
                            End Select
                            Select Case oControlK.Enabled
                                Case 0
                                Case 1
                                    oControl.Enabled = True
                                Case Else
                                    oControl.Enabled = False
                            End Select
                            Select Case oControlK.Obligatorio
                                Case 0
                                Case 1
                                    oControl.Obligatorio = True
                                Case Else
                                    oControl.Obligatorio = False
                            End Select
                            Select Case oControlK.LogChange
                                Case 0
                                Case 1
                                    oControl.LogChange = True
                                Case Else
                                    oControl.LogChange = False
                            End Select
                            ' Click can only clear the link: any value other than 0 or 1 sets
                            ' FormD to 0, and no value restores it.
                            Select Case oControlK.Click
                                Case 0, 1
                                Case Else
                                    oControl.FormD = 0
                            End Select
                        End If
                    End If
                Next

            End If
        Next
    End Sub

#End Region

#Region "Utilidades"
    ''' <summary>
    ''' Does nothing when the portal user is null or empty. Otherwise it opens cn if needed and runs
    ''' m6SPIDIns, passing the user. The connection is not closed here, so the caller keeps
    ''' ownership of cn.
    ''' </summary>
    Private Sub SPID(ByVal cn As SqlConnection, ByVal sm6UserPortal As String, ByVal sm6BDD As String)
        If Not String.IsNullOrEmpty(sm6UserPortal) Then
            Using command As New SqlCommand()
                With command
                    .Connection = cn
                    If .Connection.State <> ConnectionState.Open Then
                        AbrirConexión(.Connection)
                    End If
                    .CommandType = CommandType.StoredProcedure
                    ' The procedure is schema-qualified with the database name from
                    ' m6BDDMotor(sm6BDD), so it runs in that database whatever database cn is
                    ' connected to.
                    .CommandText = m6BDDMotor(sm6BDD) & ".dbo.m6SPIDIns"
                    .Parameters.AddWithValue("@m6UserPortal", sm6UserPortal)
                    .ExecuteNonQuery()

                End With
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Builds the error text, then returns whatever TratarErrorIns returns. For a SqlException,
    ''' each SqlError except number 3621 adds a block such as "N:547   L:12   P:proc" followed by
    ''' its message, and nError keeps the first number added. If every error is 3621, the text is
    ''' empty and nError stays -1.
    ''' </summary>
    Private Function TratarError(ByVal sServer As String, ByVal sFailover As String, ByVal sBDDLogin As String, ByVal ex As System.Exception, ByVal aVars As List(Of Datos.Variable)) As String
        Dim sError As String = ""
        Dim nError As Integer = -1
        If TypeOf (ex) Is SqlException Then
            For Each e As SqlError In CType(ex, SqlException).Errors
                If e.Number <> 3621 Then
                    If Not String.IsNullOrEmpty(sError) Then
                        sError &= vbCrLf
                    End If
                    If nError = -1 Then
                        nError = e.Number
                    End If
                    sError &= "N:" & e.Number.ToString & "   "
                    sError &= "L:" & e.LineNumber.ToString & "   "
                    sError &= "P:" & e.Procedure & vbCrLf
                    sError &= e.Message & vbCrLf
                End If
            Next

        Else
            If Not String.IsNullOrEmpty(sError) Then
                sError &= vbCrLf
            End If

            ' Non-SQL exceptions are reported through the VB Err object's Number, Source and
            ' Description, not through the properties of ex.
            sError &= "N:" & Err.Number.ToString & vbCrLf
            sError &= "P:" & Err.Source & vbCrLf
            sError &= Err.Description & vbCrLf
            nError = Err.Number
        End If
        Return TratarErrorIns(sServer, sFailover, sBDDLogin, sError, aVars, nError)
    End Function

    Private Function TratarErrorIns(ByVal sServer As String, ByVal sFailover As String, ByVal sBDDLogin As String, ByVal sError As String, ByVal aVars As List(Of Datos.Variable), ByVal nError As Integer) As String

        Dim sSaveError As String = ""
        ' Variables are flattened to "name=value^" pairs so they fit the single @Variables
        ' parameter.
        Dim sVars As String = VarsToString(aVars)


        Try
            Dim sCn As String = Conecta(sServer, sFailover, sBDDLogin, True)
            Using connection As New SqlConnection(sCn)
                Using command As New SqlCommand()
                    Try
                        With command
                            .Connection = connection

                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                            End If

                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "m6LogErrorIns"

                            ' Because the size is fixed at 2048, longer error or variable text is
                            ' cut to that length when it is sent.
                            Dim parameterError As New SqlParameter("@ErrorSQL", SqlDbType.VarChar, 2048)
                            parameterError.Value = sError
                            .Parameters.Add(parameterError)

                            Dim parameterVars As New SqlParameter("@Variables", SqlDbType.VarChar, 2048)
                            parameterVars.Value = sVars
                            .Parameters.Add(parameterVars)
                            Dim parameterNumber As New SqlParameter("@Number", SqlDbType.Int)
                            parameterNumber.Value = nError
                            .Parameters.Add(parameterNumber)
                            Dim parameterIdioma As New SqlParameter("@Idioma", SqlDbType.Int)
                            ' First throws if no variable is named m6Idioma, and CInt throws if
                            ' its value is not numeric; the catch below turns either case into
                            ' "-1".
                            parameterIdioma.Value = CInt(aVars.First(Function(f) f.Nombre = "m6Idioma").Valor)
                            .Parameters.Add(parameterIdioma)
                            ' InputOutput with an initial empty string lets the procedure send
                            ' back a message of up to 256 characters, which is read after
                            ' ExecuteNonQuery.
                            Dim parameterReturn As New SqlParameter("@Msg", SqlDbType.VarChar, 256)
                            parameterReturn.Value = ""
                            parameterReturn.Direction = ParameterDirection.InputOutput
                            .Parameters.Add(parameterReturn)

                            .ExecuteNonQuery()

                            sSaveError = CStr(parameterReturn.Value)
                        End With
                    Catch ex As Exception
                        sSaveError = "-1"
                    Finally
                        connection.Close()
                    End Try
                End Using
            End Using
        Catch ex As Exception
            sSaveError = "-1"
        End Try

        Return sSaveError
    End Function

    ''' <summary>
    ''' Returns True without querying when sValor is not numeric. Otherwise it counts the rows of
    ''' sClave and compares: with lInicial the count must exceed the value, otherwise it must reach
    ''' it. For example, with sValor "3" and 3 rows, lInicial True gives False and lInicial False
    ''' gives True. A failed query leaves the result True.
    ''' </summary>
    Private Function ValorK(ByVal sCn As String, ByVal sClave As String, ByVal sValor As String, ByVal lInicial As Boolean) As Boolean
        Dim lMostrar As Boolean = True

        If IsNumeric(sValor) Then
            Dim dt As New DataTable
            Using cn As New SqlConnection(sCn)
                Using cm As New SqlCommand()

                    Using da As New SqlDataAdapter(cm)
                        With cm
                            .Connection = cn
                            If .Connection.State <> ConnectionState.Open Then
                                ' The connection is opened outside the Try, so an opening failure
                                ' reaches the caller instead of defaulting to True.
                                AbrirConexión(.Connection)
                            End If
                            .CommandType = CommandType.Text
                            ' sClave is inserted straight into the SQL text, so it must be a table
                            ' or view name reachable on this connection.
                            .CommandText = "SELECT count(*) FROM " & sClave

                        End With

                        Try
                            da.Fill(dt)
                            If Not IsNothing(dt) Then
                                If dt.Rows.Count > 0 Then
                                    If lInicial Then
                                        lMostrar = NInt(dt.Rows(0).Item(0)) > CInt(sValor)
                                    Else
                                        lMostrar = NInt(dt.Rows(0).Item(0)) >= CInt(sValor)
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    End Using
                End Using
            End Using

        End If
        Return lMostrar
    End Function

    ''' <summary>
    ''' Counts the rows of sBDD.dbo.sClave and returns True when the count is at least NInt(sValor).
    ''' Unlike the private overload, sValor is not checked for being numeric. Any failure leaves dt
    ''' empty, so the result stays True.
    ''' </summary>
    Public Function ValorK(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sClave As String, ByVal sValor As String) As Boolean
        Dim lMostrar As Boolean = True
        Dim dt As New DataTable
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, False)
        Using cn As New SqlConnection(sCn)
            Using cm As New SqlCommand()

                Using da As New SqlDataAdapter(cm)
                    Try
                        With cm
                            .Connection = cn
                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                            End If
                            .CommandType = CommandType.Text
                            .CommandText = "SELECT count(*) FROM " & sBDD & ".dbo." & sClave

                        End With

                        da.Fill(dt)

                    Catch ex As Exception
                    End Try
                End Using
            End Using
        End Using
        If Not IsNothing(dt) Then
            If dt.Rows.Count > 0 Then
                ' The comparison runs after the connection is disposed, using the DataTable that
                ' Fill loaded.
                lMostrar = NInt(dt.Rows(0).Item(0)) >= NInt(sValor)
            End If
        End If
        Return lMostrar
    End Function

    ''' <summary>
    ''' ReturnValue defaults to -1, and the text fields default to empty strings.
    ''' </summary>
    Public Class DatosBDD
        Public ReturnValue As Integer = -1
        Public Variable As String = ""
        Public Valor As String = ""
        Public Image() As Byte = Nothing
        Public MsgError As String = ""
        Public Log As String = ""
    End Class

    Public Class Variable
        Public Nombre As String = ""
        Public Valor As String = ""
    End Class

    ''' <summary>
    ''' Valor holds a MemoryStream that VariableImageGet returns directly to its caller.
    ''' </summary>
    Public Class VariableImage
        Public Nombre As String = ""
        Public Valor As MemoryStream = Nothing
    End Class

    ''' <summary>
    ''' Returns the Valor of the first variable named sNombre, or an empty string if none matches;
    ''' the comparison is case-sensitive.
    ''' </summary>
    Private Function VariableGet(ByVal aVariables As List(Of Datos.Variable), ByVal sNombre As String) As String
        Dim sValor As String = ""

        For Each oVar As Datos.Variable In aVariables.Where(Function(x) x.Nombre = sNombre)
            sValor = oVar.Valor
            Exit For
        Next

        Return sValor
    End Function

    ''' <summary>
    ''' Returns the stream of the first entry named sNombre, or Nothing if none matches.
    ''' </summary>
    Private Function VariableImageGet(ByVal aVariablesImage As List(Of Datos.VariableImage), ByVal sNombre As String) As MemoryStream
        Dim stmValor As MemoryStream = Nothing

        For Each oVar As Datos.VariableImage In aVariablesImage.Where(Function(x) x.Nombre = sNombre)
            stmValor = oVar.Valor
            Exit For
        Next

        Return stmValor
    End Function

    ''' <summary>
    ''' Joins the list as "name=value^" entries: Nombre a with 1 and Nombre b with 2 give
    ''' "a=1^b=2^", and an empty list gives "".
    ''' </summary>
    Private Function VarsToString(ByVal aVars As List(Of Datos.Variable)) As String
        Dim sVar As String = ""

        For Each oVar As Datos.Variable In aVars
            sVar &= oVar.Nombre & "=" & oVar.Valor & "^"
        Next

        Return sVar
    End Function

    ''' <summary>
    ''' Reads the m6Versión row with the highest idVersión. Returns "?" when the query fails or no
    ''' row exists, because the catch is empty and sVersion keeps its initial value.
    ''' </summary>
    Public Function VersionStd(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String
        Dim sCn As String = Conecta(sServer, sFailover, sBDD, True)
        Dim sVersion As String = "?"
        Using connection As New SqlConnection(sCn)
            Using command As New SqlCommand()

                Try
                    With command
                        .Connection = connection

                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If

                        .CommandType = CommandType.Text
                        .CommandText = "SELECT * FROM m6Versión WHERE idVersión=(SELECT max(idVersión) FROM m6Versión)"

                        Dim rs As SqlDataReader = .ExecuteReader()
                        If rs.Read Then
                            ' A null or empty Descripción falls back to the numeric idVersión as
                            ' text.
                            If IsDBNull(rs.Item("Descripción")) Then
                                sVersion = CStr(rs.Item("idVersión"))
                            Else
                                If String.IsNullOrEmpty(CStr(rs.Item("Descripción"))) Then
                                    sVersion = CStr(rs.Item("idVersión"))
                                Else
                                    ' Keeps only the first word of the trimmed description, so
                                    ' "3.2 beta" gives "3.2". The appended space makes sure Split
                                    ' returns at least one element.
                                    sVersion = (Trim(CStr(rs.Item("Descripción"))) & " ").Split(" "c)(0)
                                End If
                            End If
                        End If
                        rs.Close()
                        rs = Nothing

                    End With
                Catch ex As Exception
                Finally
                    connection.Close()
                End Try

            End Using

        End Using

        Return sVersion
    End Function
#End Region

End Module

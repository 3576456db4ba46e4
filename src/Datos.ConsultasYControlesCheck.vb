Option Explicit On

Imports System.IO
Imports System.Data.SqlClient
Imports Dralefen.Datos.Conversores

Partial Public Module Datos


    ''' <summary>
    ''' Runs a stored procedure whose parameters are discovered from the server and filled by name
    ''' from aVars. It returns every result set in a DataSet. On success ReturnValue becomes 0 and
    ''' Table is set; on any failure ReturnValue keeps its -1 default, Table stays Nothing and
    ''' MsgError holds what TratarError returns, which is the logging procedure's message or "-1".
    ''' </summary>
    Public Function DeSPaTable(ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As List(Of Variable), ByVal aVarsImage As List(Of VariableImage), ByVal lLog As Boolean) As DatosTable
        Dim oRes As New DatosTable
        Dim oData As New DataSet

        ' A new SqlConnection starts Closed, so the branch below runs on every call. SPID
        ' therefore registers m6UserPortal on this connection before the procedure runs, unless
        ' that variable is empty.
        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, False)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Try
                        With cmd
                            .Connection = cnFC
                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                                SPID(.Connection, VariableGet(aVars, "m6UserPortal"), VariableGet(aVars, "m6BDD"))
                            End If

                            .CommandType = CommandType.StoredProcedure
                            .CommandText = sProcedure

                            ' DeriveParameters asks the server for the procedure's parameter list,
                            ' so the connection must already be open and CommandType must be
                            ' StoredProcedure at this point. Any parameter added before this line
                            ' would be replaced.
                            SqlCommandBuilder.DeriveParameters(cmd)
                            If lLog Then
                                oRes.Log = oRes.Log + Now.ToString() + vbCrLf + sProcedure + vbCrLf
                            End If

                            ' The return-value parameter is skipped. Every other parameter gets a
                            ' value, even one that has no matching variable: VariableGet then
                            ' returns "", which falls into the empty-value branch.
                            For Each p As System.Data.SqlClient.SqlParameter In .Parameters
                                If p.Direction <> ParameterDirection.ReturnValue Then
                                    ' Strips the leading @ so the parameter name matches the
                                    ' variable name, e.g. "@Cliente" looks up the variable
                                    ' "Cliente".
                                    Dim sField As String = p.ParameterName.Substring(1) '  Sin el @

                                    ' m6TimeOut is both passed to the procedure and used as the
                                    ' command timeout. It is not written to the log. Val reads the
                                    ' leading number, so "30s" gives 30 and a missing variable
                                    ' gives 0. A CommandTimeout of 0 means the command waits with
                                    ' no time limit.
                                    If sField = "m6TimeOut" Then
                                        p.Value = CInt(Val(VariableGet(aVars, sField)))
                                        .CommandTimeout = p.Value
                                    Else

                                        Dim sValor As String = VariableGet(aVars, sField)

                                        If lLog Then
                                            oRes.Log = oRes.Log + "   " + p.ParameterName + " = "
                                        End If

                                        ' The literal value "(Image)" marks a binary parameter.
                                        ' Its bytes come from the stream registered under the same
                                        ' name in aVarsImage, not from the string.
                                        If sValor = "(Image)" Then
                                            Dim oMemStream As MemoryStream = VariableImageGet(aVarsImage, sField)

                                            If oMemStream Is Nothing Then
                                                p.Value = DBNull.Value

                                                If lLog Then
                                                    oRes.Log = oRes.Log + "NULL," + vbCrLf
                                                End If
                                            Else
                                                ' Sizes the array to the whole stream and rewinds it
                                                ' before reading, so the full content is sent
                                                ' whatever position the caller left the stream at.
                                                ' For example, a 1200-byte stream gives a 1200-byte
                                                ' array.
                                                Dim byteArray() As Byte = New Byte(oMemStream.Length - 1) {}
                                                oMemStream.Position = 0

                                                oMemStream.Read(byteArray, 0, oMemStream.Length)
                                                ' Both an absent stream and a zero-length stream are
                                                ' sent as NULL.
                                                p.Value = IIf(oMemStream.Length = 0, DBNull.Value, byteArray)

                                                If lLog Then
                                                    oRes.Log = oRes.Log + "Byte(" + oMemStream.Length.ToString() + ")," + vbCrLf
                                                End If
                                            End If
                                        Else
                                            ' A value that is empty or only spaces becomes 0 for
                                            ' numeric and Boolean parameters. It becomes NULL for
                                            ' date, time and every other type, so strings are sent
                                            ' as NULL, not "".
                                            If String.IsNullOrEmpty(sValor.Trim()) Then
                                                Select Case p.DbType
                                                    Case DbType.Int64, DbType.Int32, DbType.Int16, DbType.Byte, DbType.Boolean, DbType.Double, DbType.Single, DbType.Decimal, DbType.Currency
                                                        p.Value = 0
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + "0," + vbCrLf
                                                        End If
                                                    Case DbType.DateTime, DbType.Date, DbType.Time
                                                        p.Value = DBNull.Value
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + "NULL," + vbCrLf
                                                        End If
                                                    Case Else
                                                        p.Value = DBNull.Value
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + "NULL," + vbCrLf
                                                        End If
                                                End Select
                                            Else
                                                ' Conversions from text use VB conversion functions,
                                                ' which follow the current culture for decimal
                                                ' separators and dates. A value that fails to
                                                ' convert throws, and the Catch below turns it into
                                                ' an error result.
                                                Select Case p.DbType
                                                    ' Boolean parameters go through CByte as well, so
                                                    ' they receive a number: "1" gives 1.
                                                    Case DbType.Byte, DbType.Boolean
                                                        p.Value = CByte(sValor)
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + sValor + "," + vbCrLf
                                                        End If
                                                    Case DbType.Decimal, DbType.Currency
                                                        p.Value = CDec(sValor)
                                                        If lLog Then
                                                            ' The comma is replaced by a dot only in the log
                                                            ' text, so "3,5" is logged as 3.5. The parameter
                                                            ' keeps the value CDec produced.
                                                            oRes.Log = oRes.Log + sValor.Replace(",", ".") + "," + vbCrLf
                                                        End If
                                                    Case DbType.DateTime, DbType.Date, DbType.Time
                                                        p.Value = CDate(sValor)
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + "'" + sValor + "'," + vbCrLf
                                                        End If
                                                    Case DbType.Double
                                                        p.Value = CDbl(sValor)
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + sValor.Replace(",", ".") + "," + vbCrLf
                                                        End If
                                                    Case DbType.Int16
                                                        p.Value = CShort(sValor)
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + sValor + "," + vbCrLf
                                                        End If
                                                    Case DbType.Int32
                                                        p.Value = CInt(sValor)
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + sValor + "," + vbCrLf
                                                        End If
                                                    Case DbType.Int64
                                                        p.Value = CLng(sValor)
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + sValor + "," + vbCrLf
                                                        End If
                                                    Case DbType.Single
                                                        p.Value = CSng(sValor)
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + sValor.Replace(",", ".") + "," + vbCrLf
                                                        End If
                                                    Case Else
                                                        p.Value = sValor
                                                        If lLog Then
                                                            oRes.Log = oRes.Log + "'" + sValor + "'," + vbCrLf
                                                        End If
                                                End Select
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                            ' Each logged parameter line ends with ",\r\n". This drops the last
                            ' line break and the trailing comma, then puts the line break back.
                            ' For example, "@A = 5,\r\n   @B = 'x',\r\n" ends as "@B = 'x'\r\n".
                            If lLog Then
                                oRes.Log = oRes.Log.Substring(0, oRes.Log.Length - 2).TrimEnd(","c) + vbCrLf
                            End If
                        End With

                        ' Fill opens no connection of its own here because the connection is
                        ' already open. It adds one DataTable per result set the procedure
                        ' returns.
                        da.Fill(oData)

                        oRes.ReturnValue = 0

                        oRes.Table = oData

                    Catch ex As Exception
                        ' The error is logged through a separate connection built by
                        ' TratarErrorIns, and its returned text becomes the caller's error
                        ' message.
                        oRes.MsgError = TratarError(sServer, sFailover, sBDDLogin, ex, aVars)

                        If lLog Then
                            oRes.Log = oRes.Log + "   (" + ex.Message + ")" + vbCrLf
                        End If

                    End Try
                    da.Dispose()
                End Using
                ' The connection is closed here on both the success and the failure path, before
                ' the log tail is written and the result is returned.
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using

        ' Adds a blank line so consecutive calls' log blocks stay separated when a caller joins
        ' them.
        If lLog Then
            oRes.Log = oRes.Log + vbCrLf
        End If

        Return oRes

    End Function

    ''' <summary>
    ''' Runs sSQL as plain text with no parameters. aVars is used only to register the portal user
    ''' through SPID and to give context to the error log. It has the same result contract as
    ''' DeSPaTable: ReturnValue 0 and Table on success, -1 and MsgError on failure.
    ''' </summary>
    Public Function DeSQLaTable(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sSQL As String, ByVal aVars As List(Of Variable), ByVal aVarsImage As List(Of VariableImage), ByVal lLog As Boolean) As DatosTable
        Dim oRes As New DatosTable
        Dim oData As New DataSet

        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, False)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Try
                        With cmd
                            .Connection = cnFC

                            ' The connection is new and therefore closed, so the portal user is
                            ' registered before the statement runs, just as in DeSPaTable.
                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                                SPID(.Connection, VariableGet(aVars, "m6UserPortal"), VariableGet(aVars, "m6BDD"))
                            End If

                            .CommandType = CommandType.Text
                            .CommandText = sSQL
                            ' A timeout of 0 lets the statement run with no time limit. Unlike
                            ' DeSPaTable, the timeout is not taken from an m6TimeOut variable.
                            .CommandTimeout = 0
                        End With

                        If lLog Then
                            oRes.Log = oRes.Log + Now.ToString() + vbCrLf + sSQL + vbCrLf
                        End If

                        ' Every result set of a batch becomes its own table in oData, in the order
                        ' the statements return them.
                        da.Fill(oData)

                        oRes.ReturnValue = 0

                        oRes.Table = oData

                    Catch ex As Exception
                        oRes.MsgError = TratarError(sServer, sFailover, sBDDLogin, ex, aVars)

                        If lLog Then
                            oRes.Log = oRes.Log + "   (" + ex.Message + ")" + vbCrLf
                        End If

                    End Try
                    da.Dispose()
                End Using
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using

        If lLog Then
            oRes.Log = oRes.Log + vbCrLf
        End If

        Return oRes

    End Function

    ''' <summary>
    ''' Sends a text message through the procedure m6MensajesM6Envía. Any failure, including a
    ''' failed open, is swallowed, and the Sub returns nothing, so the caller cannot tell whether
    ''' the message was stored. No SPID registration is done here.
    ''' </summary>
    Public Sub EnviarMensajeM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuario As String, ByVal sUser As String, ByVal sTexto As String)

        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, True)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Try
                    With cmd
                        .Connection = cnFC
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6MensajesM6Envía"
                        .Parameters.AddWithValue("@m6User", sUser)
                        .Parameters.AddWithValue("@Usuario", sUsuario)
                        .Parameters.AddWithValue("@Texto", sTexto)
                        .ExecuteNonQuery()
                    End With

                Catch ex As Exception
                End Try
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using

    End Sub

#Region "Check Obligatorio/NoVisible"

    ''' <summary>
    ''' Lists the controls of a form that could be made mandatory, ordered by FC.Orden. A failed
    ''' query leaves the table empty, so the result is then an empty list, not an error. Check is
    ''' the form-level Obligatorio flag, which is False when no override row exists.
    ''' </summary>
    Public Function GetFormControlsObligatorios(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sModelo As String) As List(Of FormControlsCheck)
        Dim Listado As New List(Of FormControlsCheck)
        Dim Rows As New DataTable

        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, True)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Try
                        With cmd
                            .Connection = cnFC
                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                            End If

                            .CommandType = CommandType.Text
                            ' Keeps only text and checklist controls with Código 0 that are not
                            ' already mandatory, that end up visible and that end up enabled. Each
                            ' effective flag starts from the control's own value, which the
                            ' profile function adjusts first and the model function adjusts after
                            ' that. Visibility is also passed through the form-level override.
                            .CommandText = "SELECT FC.idControl, dbo.m6FControl(FC.idControl,@Idioma) as Titulo, C.idTipoControl, isnull(NV.Obligatorio,0) as Obligatorio FROM m6Forms_Controls FC " &
                                "     INNER JOIN m6Controls C on FC.idControl=C.auControl " &
                                "     LEFT JOIN m6FormControls_ObligatorioNoVisible NV on FC.idForm=NV.idForm and FC.idControl=NV.idControl " &
                                "WHERE FC.idForm=@Form and  " &
                                "     c.idTipoControl IN ('m6Text','m6Checklist') and  " &
                                "     FC.Código=0 and  " &
                                "     dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Obligatorio', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Obligatorio', FC.Obligatorio))=0 and  " &
                                "     dbo.m6FormControlObligatorioNoVisible(FC.idForm,FC.idControl,'Visible',dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Visible', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Visible', FC.Visible)))=1 and  " &
                                "     dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Enabled', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Enabled', FC.Enabled))=1 " &
                                "ORDER BY FC.Orden"
                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With
                        da.Fill(Rows)
                    Catch ex As Exception
                    End Try
                End Using
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using
        ' Each row becomes one item. NInt, NStr and NBool turn NULL columns into 0, "" and False,
        ' so a NULL title gives an empty Titulo.
        If Not IsNothing(Rows) Then
            For Each Row As DataRow In Rows.Rows
                Dim Item As New FormControlsCheck
                Item.Control = NInt(Row("idControl"))
                Item.Titulo = NStr(Row("Titulo"))
                Item.Tipo = NStr(Row("idTipoControl"))
                Item.Check = NBool(Row("Obligatorio"))
                Listado.Add(Item)
            Next
        End If

        Return Listado
    End Function

    ''' <summary>
    ''' Lists the controls of a form that could be hidden. Its query mirrors
    ''' GetFormControlsObligatorios, with no control-type filter. Check is the form-level NoVisible
    ''' flag, defaulting to False. Errors are swallowed and give an empty list.
    ''' </summary>
    Public Function GetFormControlsNoVisible(sServer As String, sFailover As String, sBDD As String, nForm As Integer, nIdioma As Integer, sPerfil As String, sModelo As String) As List(Of FormControlsCheck)
        Dim Listado As New List(Of FormControlsCheck)
        Dim Rows As New DataTable

        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, True)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Using da As New SqlClient.SqlDataAdapter(cmd)
                    Try
                        With cmd
                            .Connection = cnFC
                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                            End If

                            .CommandType = CommandType.Text
                            ' Keeps only controls that end up visible after the profile and model
                            ' adjustments, and that are not mandatory once the form-level
                            ' Obligatorio override is applied too. A control that ends up required
                            ' is therefore never offered for hiding.
                            .CommandText = "SELECT FC.idControl, dbo.m6FControl(FC.idControl,@Idioma) as Titulo, C.idTipoControl, isnull(NV.NoVisible,0) as NoVisible FROM m6Forms_Controls FC " &
                                "     INNER JOIN m6Controls C on FC.idControl=C.auControl " &
                                "     LEFT JOIN m6FormControls_ObligatorioNoVisible NV on FC.idForm=NV.idForm and FC.idControl=NV.idControl " &
                                "WHERE FC.idForm=@Form and  " &
                                "     FC.Código=0 and  " &
                                "     dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Visible', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Visible', FC.Visible))=1 and  " &
                                "     dbo.m6FormControlObligatorioNoVisible(FC.idForm,FC.idControl,'Obligatorio',dbo.m6ControlModelo(FC.idControl, @m6Modelo, 'Obligatorio', dbo.m6ControlPerfil(FC.idControl, @m6Perfil, 'Obligatorio', FC.Obligatorio)))=0 " &
                                "ORDER BY FC.Orden"
                            .Parameters.AddWithValue("@Form", nForm)
                            .Parameters.AddWithValue("@Idioma", nIdioma)
                            .Parameters.AddWithValue("@m6Perfil", sPerfil)
                            .Parameters.AddWithValue("@m6Modelo", sModelo)
                        End With
                        da.Fill(Rows)
                    Catch ex As Exception
                    End Try
                End Using
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using
        If Not IsNothing(Rows) Then
            For Each Row As DataRow In Rows.Rows
                Dim Item As New FormControlsCheck
                Item.Control = NInt(Row("idControl"))
                Item.Titulo = NStr(Row("Titulo"))
                Item.Tipo = NStr(Row("idTipoControl"))
                Item.Check = NBool(Row("NoVisible"))
                Listado.Add(Item)
            Next
        End If

        Return Listado
    End Function

#End Region

    Public Function GetFormInicial(sServer As String, sFailover As String, sBDD As String) As Integer
        Dim nForm As Integer = 0

        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, True)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Try
                    With cmd
                        .Connection = cnFC
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6FormInicial"
                        ' The parameter is InputOutput, not Output, so the procedure receives NULL
                        ' as its starting value and the value it sets is read back after
                        ' execution.
                        Dim Parm = New SqlParameter("@Form", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = DBNull.Value}
                        .Parameters.Add(Parm)
                        .ExecuteNonQuery()
                        If Not IsDBNull(.Parameters("@Form").Value) Then
                            nForm = NInt(.Parameters("@Form").Value)
                        End If
                    End With
                Catch ex As Exception
                End Try
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using
        Return nForm
    End Function

    ''' <summary>
    ''' Same pattern as GetFormInicial, calling m6FormLog. It returns the form number the procedure
    ''' sets, or 0 when it stays NULL or the call fails.
    ''' </summary>
    Public Function GetFormLogks(sServer As String, sFailover As String, sBDD As String) As Integer
        Dim nForm As Integer = 0

        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, True)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Try
                    With cmd
                        .Connection = cnFC
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6FormLog"
                        Dim Parm = New SqlParameter("@Form", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = DBNull.Value}
                        .Parameters.Add(Parm)
                        .ExecuteNonQuery()
                        If Not IsDBNull(.Parameters("@Form").Value) Then
                            nForm = NInt(.Parameters("@Form").Value)
                        End If
                    End With
                Catch ex As Exception
                End Try
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using
        Return nForm
    End Function

    Public Function GetFormMessages(sServer As String, sFailover As String, sBDD As String) As Integer
        Dim nForm As Integer = 0

        Dim ConnectionString = Conecta(sServer, sFailover, sBDD, True)
        Using cnFC As New SqlClient.SqlConnection(ConnectionString)
            Using cmd As New SqlClient.SqlCommand()
                Try
                    With cmd
                        .Connection = cnFC
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If

                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6FormMensajes"
                        Dim Parm = New SqlParameter("@Form", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = DBNull.Value}
                        .Parameters.Add(Parm)
                        .ExecuteNonQuery()
                        If Not IsDBNull(.Parameters("@Form").Value) Then
                            nForm = NInt(.Parameters("@Form").Value)
                        End If
                    End With
                Catch ex As Exception
                End Try
                cnFC.Close()
                cmd.Dispose()
            End Using
            cnFC.Dispose()
        End Using
        Return nForm
    End Function


End Module

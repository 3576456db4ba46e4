' Runs a stored procedure whose inputs come from a list of named variables and returns its outcome
' in a DatosBDD; a helper also reads a single settings row. Both Obtener functions follow the same
' path. Conecta builds the connection string, and the connection is opened and passed to SPID with
' the m6UserPortal and m6BDD variables. SqlCommandBuilder.DeriveParameters then asks the server
' for the procedure's parameters, and each parameter is filled from the variable of the same name.
' After ExecuteNonQuery, the return code and the @Ret output are copied into the result, as bytes
' into Image or as text into Valor. When lLog is set, each step also appends to the result's Log.
' Exceptions raised inside the Try blocks are caught: the Obtener pair records them through
' TratarError, and Params returns Nothing.
Imports System.Data.SqlClient
Partial Public Module Datos
#Region "Obtener"
    Public Function ObtenerOutputImageSP(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sProcedure As String, aVars As List(Of Variable), lLog As Boolean) As DatosBDD
        Dim oDTO As New DatosBDD()
        ' Conecta gets False as its last argument here, while Params passes True. It is called
        ' before the Try, so an exception from it or from the SqlConnection constructor reaches
        ' the caller instead of MsgError.
        Dim Connect As String = Conecta(sServer, sFailover, sBDD, False)
        Using cnSql As New SqlConnection(Connect)
            Using cmSql As New SqlCommand
                Try
                    With cmSql
                        .Connection = cnSql
                        ' A freshly constructed SqlConnection is closed, so this branch runs on
                        ' every call. Opening it here is required because DeriveParameters below
                        ' needs an open connection.
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                            ' SPID receives the open connection and the m6UserPortal and m6BDD
                            ' variables before anything else is sent, so whatever it does on the
                            ' connection happens before both the parameter lookup and the
                            ' execution.
                            SPID(.Connection, VariableGet(aVars, "m6UserPortal"), VariableGet(aVars, "m6BDD"))
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = sProcedure
                        ' The parameter list, types and directions come from the server's
                        ' definition of the procedure, not from aVars, and include an
                        ' @RETURN_VALUE entry with direction ReturnValue. This must follow setting
                        ' CommandType and CommandText; an unknown procedure name makes it throw
                        ' into the catch.
                        SqlCommandBuilder.DeriveParameters(cmSql)
                        If lLog Then
                            ' Log entry header: current date and time on one line, the procedure
                            ' name on the next; parameter lines follow.
                            oDTO.Log += Now.ToString() + vbCrLf + sProcedure + vbCrLf
                        End If
                        For Each SqlParam As SqlParameter In .Parameters
                            If SqlParam.Direction <> ParameterDirection.ReturnValue Then
                                ' Drops the leading @ so the name matches a variable, e.g.
                                ' @Cliente is looked up as Cliente.
                                Dim sVar As String = SqlParam.ParameterName.Substring(1)
                                ' A parameter named @m6TimeOut takes the m6TimeOut variable (0, no
                                ' timeout, when there is none) and sets the command timeout with it.
                                ' It is not written to the log.
                                If sVar = "m6TimeOut" Then
                                    ' Val reads the leading number and ignores the rest, so "90"
                                    ' gives 90 seconds and "45abc" gives 45. A negative result
                                    ' makes the CommandTimeout setter throw, which lands in the
                                    ' catch.
                                    SqlParam.Value = CInt(Val(VariableGet(aVars, sVar)))
                                    .CommandTimeout = CInt(SqlParam.Value)
                                Else
                                    ' Every parameter other than @m6TimeOut is looked up by name,
                                    ' including output ones, whose value is then discarded below.
                                    Dim sValor As String = VariableGet(aVars, sVar)
                                    If lLog Then
                                        ' Only the name part of the line is written here. Each
                                        ' branch below appends the value followed by a comma and a
                                        ' line break, e.g. "   @Cliente = 'ABC'," for a text
                                        ' value.
                                        oDTO.Log += "   " & SqlParam.ParameterName & " = "
                                    End If
                                    ' Output and InputOutput parameters ignore any variable of the
                                    ' same name, so they always take the empty-value branch below.
                                    ' @Ret therefore goes in as 0 or NULL depending on its
                                    ' declared type.
                                    If SqlParam.Direction = ParameterDirection.Output Or SqlParam.Direction = ParameterDirection.InputOutput Then
                                        sValor = ""
                                    End If
                                    ' Trim makes a value of only spaces count as empty, so "   "
                                    ' is sent the same way as an empty variable.
                                    If String.IsNullOrEmpty(sValor.Trim) Then
                                        Select Case SqlParam.DbType
                                            ' Empty values get a typed default instead of a failed
                                            ' conversion: numeric and bit types become 0 and date
                                            ' types NULL, and the logged value matches what is
                                            ' sent.
                                            Case DbType.Byte, DbType.Boolean
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Currency, DbType.Decimal
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Date, DbType.DateTime, DbType.Time
                                                SqlParam.Value = DBNull.Value
                                                If lLog Then
                                                    oDTO.Log += "NULL," & vbCrLf
                                                End If
                                            Case DbType.Double
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Int16
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Int32
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Int64
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Single
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            ' Any type not listed, such as text, binary or GUID,
                                            ' is sent as NULL when empty; a varbinary @Ret falls
                                            ' here.
                                            Case Else
                                                SqlParam.Value = DBNull.Value
                                                If lLog Then
                                                    oDTO.Log += "NULL," & vbCrLf
                                                End If
                                        End Select
                                    Else
                                        Select Case SqlParam.DbType
                                            Case DbType.Boolean
                                                ' CBool accepts "True", "False" or a number, where
                                                ' any nonzero number is True, so "1" sends 1 and "0"
                                                ' sends 0. Other text such as "yes" throws
                                                ' InvalidCastException, ending the call in the
                                                ' catch.
                                                If CBool(sValor) Then
                                                    SqlParam.Value = 1
                                                    If lLog Then
                                                        oDTO.Log += "1," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Byte
                                                ' IsNumeric only guards against non-numeric text,
                                                ' which falls back to 0. A number outside 0 to 255,
                                                ' such as "300", passes the check and then CByte
                                                ' throws OverflowException into the catch. The same
                                                ' pattern holds for the other integer types below.
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CByte(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor & "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Currency, DbType.Decimal
                                                If IsNumeric(sValor) Then
                                                    ' CDec parses with the current culture, so "12,5" is
                                                    ' twelve and a half where comma is the decimal
                                                    ' separator. The log swaps commas for dots, so it
                                                    ' shows 12.5.
                                                    SqlParam.Value = CDec(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor.Replace(",", ".") + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Date, DbType.DateTime, DbType.Time
                                                ' IsDate and CDate both use the current culture's
                                                ' date formats, so a day-and-month string can be
                                                ' read in a different order on another machine. Text
                                                ' that is not a date goes in as NULL rather than
                                                ' failing, and the log shows the original text in
                                                ' quotes, not the converted value.
                                                If IsDate(sValor) Then
                                                    SqlParam.Value = CDate(sValor)
                                                    If lLog Then
                                                        oDTO.Log += "'" + sValor + "'," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = DBNull.Value
                                                    If lLog Then
                                                        oDTO.Log += "NULL," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Double
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CDbl(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor.Replace(",", ".") + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Int16
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CShort(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Int32
                                                If IsNumeric(sValor) Then
                                                    ' CInt rounds a fractional number, with halves going
                                                    ' to the even neighbour, so two and a half is sent
                                                    ' as 2 and three and a half as 4. The log still
                                                    ' shows the text as given.
                                                    SqlParam.Value = CInt(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Int64
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CLng(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Single
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CSng(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor.Replace(",", ".") + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case Else
                                                ' Any other type (text, GUID, binary and so on) is
                                                ' passed as the raw string and converted by the
                                                ' provider or the server; the log wraps it in
                                                ' quotes.
                                                SqlParam.Value = sValor
                                                If lLog Then
                                                    oDTO.Log += "'" + sValor + "'," & vbCrLf
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        Next
                        If lLog Then
                            ' Every value line ends with a comma and vbCrLf. This cuts the final
                            ' two characters, removes the trailing comma and puts the line break
                            ' back, so "   @B = 5," + vbCrLf becomes "   @B = 5" + vbCrLf. If no
                            ' value lines were written, only the header's line break is cut and
                            ' restored.
                            oDTO.Log = oDTO.Log.Substring(0, oDTO.Log.Length - 2).TrimEnd(","c) + vbCrLf
                        End If
                        ' Output and return values are only available on the parameters after this
                        ' runs.
                        .ExecuteNonQuery()
                        ' The @RETURN_VALUE entry exists because DeriveParameters added it; its
                        ' value is the integer the procedure returns.
                        oDTO.ReturnValue = CInt(cmSql.Parameters("@RETURN_VALUE").Value)
                        oDTO.Variable = "Ret"
                        ' Reading @Ret by name requires the procedure to declare that exact
                        ' parameter; otherwise this throws after ReturnValue is already set.
                        If IsDBNull(cmSql.Parameters("@Ret").Value) Then
                            oDTO.Image = Nothing
                        Else
                            ' A non-NULL @Ret of a type other than binary fails this cast and goes
                            ' to the catch.
                            oDTO.Image = CType(cmSql.Parameters("@Ret").Value, Byte())
                        End If
                        If lLog Then
                            ' The bytes are not written to the log; a fixed placeholder is logged
                            ' instead.
                            oDTO.Log += "   @Ret = -Imagen-" & vbCrLf
                        End If
                    End With
                Catch ex As Exception
                    ' Fields set before the failure stay set. If the failure happens while
                    ' parameters are being filled, the log line started for that parameter has no
                    ' value, so this text follows it on the same line, e.g. "   @Qty =    @Ret =
                    ' -Imagen- (...)".
                    oDTO.MsgError = TratarError(sServer, sFailover, sBDDLogin, ex, aVars)
                    If lLog Then
                        oDTO.Log += "   @Ret = -Imagen- (" & ex.Message & ")" & vbCrLf
                    End If
                End Try
                ' Reached after success and after a caught exception alike, since the catch does
                ' not rethrow.
                cnSql.Close()
                cmSql.Dispose()
            End Using
            cnSql.Dispose()
        End Using
        If lLog Then
            ' Closes the entry with a blank line so entries appended one after another stay apart.
            oDTO.Log += vbCrLf
        End If
        ' Returned in every case that reaches here; on failure MsgError holds what TratarError
        ' returned, and it is only set in the catch.
        Return oDTO
    End Function

    Public Function ObtenerOutputSP(sToken As String, sBDDLogin As String, sServer As String, sFailover As String, sBDD As String, sProcedure As String, aVars As List(Of Variable), lLog As Boolean) As DatosBDD
        Dim oDTO As New DatosBDD()
        Dim Connect As String = Conecta(sServer, sFailover, sBDD, False)
        Using cnSql As New SqlConnection(Connect)
            Using cmSql As New SqlCommand
                Try
                    With cmSql
                        .Connection = cnSql
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                            SPID(.Connection, VariableGet(aVars, "m6UserPortal"), VariableGet(aVars, "m6BDD"))
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = sProcedure
                        ' Parameter names and types come from the server, so adding or renaming a
                        ' parameter in the procedure changes which variables are read without any
                        ' change here.
                        SqlCommandBuilder.DeriveParameters(cmSql)
                        If lLog Then
                            oDTO.Log += Now.ToString() + vbCrLf + sProcedure + vbCrLf
                        End If
                        For Each SqlParam As SqlParameter In .Parameters
                            If SqlParam.Direction <> ParameterDirection.ReturnValue Then
                                Dim sVar As String = SqlParam.ParameterName.Substring(1)
                                ' A parameter named @m6TimeOut takes the m6TimeOut variable (0, no
                                ' timeout, when there is none) and sets the command timeout with it.
                                ' It is not written to the log.
                                If sVar = "m6TimeOut" Then
                                    SqlParam.Value = CInt(Val(VariableGet(aVars, sVar)))
                                    .CommandTimeout = CInt(SqlParam.Value)
                                Else
                                    Dim sValor As String = VariableGet(aVars, sVar)
                                    If lLog Then
                                        oDTO.Log += "   " & SqlParam.ParameterName & " = "
                                    End If
                                    ' Because output parameters are blanked, @Ret goes in as 0 for
                                    ' numeric types or NULL for text, and the procedure sees that
                                    ' starting value.
                                    If SqlParam.Direction = ParameterDirection.Output Or SqlParam.Direction = ParameterDirection.InputOutput Then
                                        sValor = ""
                                    End If
                                    ' For example, a varchar parameter whose variable is "" goes
                                    ' in as NULL, not as an empty string, while an Int32 one goes
                                    ' in as 0.
                                    If String.IsNullOrEmpty(sValor.Trim) Then
                                        Select Case SqlParam.DbType
                                            Case DbType.Byte, DbType.Boolean
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Currency, DbType.Decimal
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Date, DbType.DateTime, DbType.Time
                                                SqlParam.Value = DBNull.Value
                                                If lLog Then
                                                    oDTO.Log += "NULL," & vbCrLf
                                                End If
                                            Case DbType.Double
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Int16
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Int32
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Int64
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case DbType.Single
                                                SqlParam.Value = 0
                                                If lLog Then
                                                    oDTO.Log += "0," & vbCrLf
                                                End If
                                            Case Else
                                                SqlParam.Value = DBNull.Value
                                                If lLog Then
                                                    oDTO.Log += "NULL," & vbCrLf
                                                End If
                                        End Select
                                    Else
                                        ' Non-empty values are converted to the parameter's type
                                        ' with the same cases as ObtenerOutputImageSP, so the two
                                        ' functions only stay consistent if a conversion change is
                                        ' made in both.
                                        Select Case SqlParam.DbType
                                            Case DbType.Boolean
                                                If CBool(sValor) Then
                                                    SqlParam.Value = 1
                                                    If lLog Then
                                                        oDTO.Log += "1," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Byte
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CByte(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor & "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Currency, DbType.Decimal
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CDec(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor.Replace(",", ".") + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Date, DbType.DateTime, DbType.Time
                                                If IsDate(sValor) Then
                                                    SqlParam.Value = CDate(sValor)
                                                    If lLog Then
                                                        oDTO.Log += "'" + sValor + "'," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = DBNull.Value
                                                    If lLog Then
                                                        oDTO.Log += "NULL," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Double
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CDbl(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor.Replace(",", ".") + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Int16
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CShort(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Int32
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CInt(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Int64
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CLng(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case DbType.Single
                                                If IsNumeric(sValor) Then
                                                    SqlParam.Value = CSng(sValor)
                                                    If lLog Then
                                                        oDTO.Log += sValor.Replace(",", ".") + "," & vbCrLf
                                                    End If
                                                Else
                                                    SqlParam.Value = 0
                                                    If lLog Then
                                                        oDTO.Log += "0," & vbCrLf
                                                    End If
                                                End If
                                            Case Else
                                                SqlParam.Value = sValor
                                                If lLog Then
                                                    oDTO.Log += "'" + sValor + "'," & vbCrLf
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        Next
                        If lLog Then
                            oDTO.Log = oDTO.Log.Substring(0, oDTO.Log.Length - 2).TrimEnd(","c) + vbCrLf
                        End If
                        ' Runs the procedure; no result set is read, only the return code and
                        ' @Ret.
                        .ExecuteNonQuery()
                        ' Converted with CInt before @Ret is touched, so the return code is kept
                        ' even when reading @Ret below fails.
                        oDTO.ReturnValue = CInt(cmSql.Parameters("@RETURN_VALUE").Value)
                        oDTO.Variable = "Ret"
                        ' NULL maps to an empty string, so Valor alone cannot tell a NULL @Ret
                        ' from an empty one.
                        If IsDBNull(cmSql.Parameters("@Ret").Value) Then
                            oDTO.Valor = ""
                        Else
                            ' CStr turns a non-string @Ret into text with the current culture,
                            ' e.g. an int 42 becomes "42", and a decimal may use a comma as
                            ' separator.
                            oDTO.Valor = CStr(cmSql.Parameters("@Ret").Value)
                        End If
                        If lLog Then
                            ' Unlike the image version, the actual text of @Ret is logged.
                            oDTO.Log += "   @Ret = " & oDTO.Valor & vbCrLf
                        End If
                    End With
                Catch ex As Exception
                    ' Anything thrown inside the Try ends up here, including conversion errors
                    ' from parameter values and a missing @Ret.
                    oDTO.MsgError = TratarError(sServer, sFailover, sBDDLogin, ex, aVars)
                    If lLog Then
                        ' Valor is not assigned on any path that reaches the catch, so this shows
                        ' its value from the new DatosBDD followed by the exception message.
                        oDTO.Log += "   @Ret = " & oDTO.Valor & " (" & ex.Message & ")" & vbCrLf
                    End If
                End Try
                cnSql.Close()
                cmSql.Dispose()
            End Using
            cnSql.Dispose()
        End Using
        If lLog Then
            oDTO.Log += vbCrLf
        End If
        Return oDTO
    End Function

    ''' <summary>
    ''' Returns the row with ID 1 of m6LogInParams, or Nothing. Any exception inside the Try is
    ''' swallowed, so a connection failure, a missing table and a missing row all give the same
    ''' Nothing. Unlike the Obtener functions it passes True to Conecta, does not call SPID and
    ''' writes no log.
    ''' </summary>
    Public Function Params(sServer As String, sFailover As String, sBDD As String) As DataRow
        Dim dt As New DataTable
        Dim Connect As String = Conecta(sServer, sFailover, sBDD, True)
        Using cnSql As New SqlConnection(Connect)
            Using cmSql As New SqlCommand
                ' The adapter runs cmSql, so the command must be fully set up before Fill.
                Using adSql As New SqlDataAdapter(cmSql)
                    Try
                        With cmSql
                            .Connection = cnSql
                            If .Connection.State <> ConnectionState.Open Then
                                AbrirConexión(.Connection)
                            End If
                            .CommandType = CommandType.Text
                            ' Fixed query with no parameters; every column of the table comes
                            ' back.
                            .CommandText = "SELECT * FROM m6LogInParams WHERE ID=1"
                        End With
                        ' Fill uses the connection already opened above and leaves it open; the
                        ' Close and the Using blocks below release it.
                        adSql.Fill(dt)
                    Catch ex As Exception
                    End Try
                End Using
                cnSql.Close()
                cmSql.Dispose()
            End Using
            cnSql.Dispose()
        End Using
        ' Only the first row is returned; if the table held several rows with ID 1, the rest are
        ' ignored. The row still belongs to dt, so the caller can read its columns after this
        ' function ends.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            ' Nothing also results when Fill failed, since dt then stays empty.
            Return Nothing
        End If
    End Function
#End Region
End Module

' Does the module's database work: it builds connection strings, opens connections with retries,
' and runs parameterized SQL or stored procedures. Conecta turns a stored connection-string
' template into a working one. It decrypts the password through Decrypt and fills in the server,
' the optional failover partner and the database. Each routine that issues a command calls Conecta
' first, then opens the connection through AbrirConexión. ActualizarBDD is the general path: it
' asks SQL Server for a stored procedure's parameter list, fills each parameter from a name/value
' list by SQL type, and can build a readable call log. The other command routines run fixed
' commands against the database name Conecta derives when its lm6 flag is set.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography

Partial Public Module Datos
    ''' <summary>
    ''' Tries to open the connection up to four times with no pause between attempts, stopping at
    ''' the first success. Failures are swallowed, so if all four attempts fail the connection stays
    ''' closed. The caller's next ExecuteNonQuery then throws, and each caller's Try block handles
    ''' it.
    ''' </summary>
    Private Sub AbrirConexión(ByRef sqlCn As SqlConnection)
        For n As Integer = 1 To 4
            Try
                sqlCn.Open()
                Exit For
            Catch ex As Exception
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Sets or clears the NoVisible flag for one control of one form in the m6 database (Conecta
    ''' with lm6 = True). Returns False if anything in the connect-or-execute path throws.
    ''' </summary>
    Public Function ActFormControlsNoVisible(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nControl As Integer, ByVal lCheck As Boolean) As Boolean
        Dim lOK As Boolean = True
        Dim sConn As String = Conecta(sServer, sFailover, sBDD, True)

        Using SqlCn As New SqlConnection(sConn)
            Using SqlCm As New SqlCommand
                Try
                    With SqlCm
                        .Connection = SqlCn
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.Text
                        ' The batch upserts and then prunes. An existing (idForm, idControl) row
                        ' has only NoVisible changed, a new row is inserted with Obligatorio 0,
                        ' and any row whose two flags are both 0 is deleted. For example, clearing
                        ' NoVisible on a row whose Obligatorio is already 0 leaves it at (0, 0),
                        ' and the DELETE removes it, so the table holds only rows with at least
                        ' one flag set. The INSERT depends on the table's column order being
                        ' idForm, idControl, Obligatorio, NoVisible.
                        .CommandText = "IF EXISTS(SELECT * FROM m6FormControls_ObligatorioNoVisible WHERE idForm=@Form and idControl=@Control) " &
                            "   UPDATE m6FormControls_ObligatorioNoVisible SET NoVisible=@Check WHERE idForm=@Form and idControl=@Control ELSE " &
                            "   INSERT m6FormControls_ObligatorioNoVisible VALUES(@Form, @Control, 0, @Check)" &
                            " DELETE m6FormControls_ObligatorioNoVisible WHERE Obligatorio=0 and NoVisible=0"
                        .Parameters.AddWithValue("@Form", nForm)
                        .Parameters.AddWithValue("@Control", nControl)
                        ' The Boolean is sent as integer 1 or 0, matching the 0 literals used in
                        ' the SQL batch.
                        .Parameters.AddWithValue("@Check", IIf(lCheck, 1, 0))
                        .ExecuteNonQuery()
                    End With
                Catch ex As Exception
                    ' Any failure lands here, including a connection that AbrirConexión could not
                    ' open; the caller sees only False.
                    lOK = False
                End Try

                SqlCn.Close()
                SqlCm.Dispose()
            End Using
            SqlCn.Dispose()
        End Using

        Return lOK
    End Function
    ''' <summary>
    ''' Mirrors ActFormControlsNoVisible for the Obligatorio flag, with the same connection,
    ''' parameters and pruning but the two flag positions swapped.
    ''' </summary>
    Public Function ActFormControlsObligatorios(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal nControl As Integer, ByVal lCheck As Boolean) As Boolean
        Dim lOK As Boolean = True
        Dim sConn As String = Conecta(sServer, sFailover, sBDD, True)

        Using SqlCn As New SqlConnection(sConn)
            Using SqlCm As New SqlCommand
                Try
                    With SqlCm
                        .Connection = SqlCn
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.Text
                        ' Same upsert-then-prune batch as the NoVisible version: new rows get
                        ' NoVisible 0. Clearing Obligatorio on a row whose NoVisible is 0 makes
                        ' the final DELETE remove that row.
                        .CommandText = "IF EXISTS(SELECT * FROM m6FormControls_ObligatorioNoVisible WHERE idForm=@Form and idControl=@Control) " &
                            "   UPDATE m6FormControls_ObligatorioNoVisible SET Obligatorio=@Check WHERE idForm=@Form and idControl=@Control ELSE " &
                            "   INSERT m6FormControls_ObligatorioNoVisible VALUES(@Form, @Control, @Check, 0)" &
                            " DELETE m6FormControls_ObligatorioNoVisible WHERE Obligatorio=0 and NoVisible=0"
                        .Parameters.AddWithValue("@Form", nForm)
                        .Parameters.AddWithValue("@Control", nControl)
                        .Parameters.AddWithValue("@Check", IIf(lCheck, 1, 0))
                        .ExecuteNonQuery()
                    End With
                Catch ex As Exception
                    lOK = False
                End Try

                SqlCn.Close()
                SqlCm.Dispose()
            End Using
            SqlCn.Dispose()
        End Using

        Return lOK
    End Function
    ''' <summary>
    ''' Runs the stored procedure sProcedure against the database itself (Conecta without lm6). Each
    ''' input is filled from aVars by parameter name, and binary inputs come from aVarsImage. The
    ''' returned DatosBDD carries the return value, any error text from TratarError, the name of an
    ''' input/output parameter if there is one, and, when lLog is set, a text trace of the call.
    ''' </summary>
    Public Function ActualizarBDD(ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sProcedure As String, ByVal aVars As List(Of Variable), ByVal aVarsImage As List(Of VariableImage), ByVal lLog As Boolean) As DatosBDD
        Dim sqlBDD As New DatosBDD
        Dim sConn As String = Conecta(sServer, sFailover, sBDD)

        Using sqlCn As New SqlConnection(sConn)
            Using SqlCm As New SqlCommand
                Try
                    With SqlCm
                        .Connection = sqlCn
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                            ' SPID receives the freshly opened connection together with the
                            ' m6UserPortal and m6BDD values from aVars before the procedure runs.
                            SPID(.Connection, VariableGet(aVars, "m6UserPortal"), VariableGet(aVars, "m6BDD"))
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = sProcedure
                        ' DeriveParameters asks the server for the procedure's parameter list,
                        ' including the @RETURN_VALUE entry read after execution. No parameter is
                        ' declared by hand, so a change to the procedure's signature is picked up
                        ' on the next call.
                        SqlCommandBuilder.DeriveParameters(SqlCm)
                        If lLog Then
                            ' The log starts with the current time and the procedure name, each on
                            ' its own line, followed by one "   @Name = value," line per
                            ' parameter.
                            sqlBDD.Log &= Now.ToString & vbCrLf & sProcedure & vbCrLf
                        End If
                        For Each sqlPar As SqlParameter In .Parameters
                            If sqlPar.Direction = ParameterDirection.ReturnValue Then Continue For
                            ' The variable name is the parameter name without its leading "@", so
                            ' parameter @Cliente is filled from variable "Cliente" in aVars.
                            Dim sVar As String = sqlPar.ParameterName.Substring(1)
                            ' m6TimeOut is a control parameter whose value also becomes the
                            ' command timeout in seconds. Val reads the leading number, so "30"
                            ' gives 30, and text with no leading digits gives 0, which SqlCommand
                            ' treats as no time limit. This parameter is not written to the log.
                            If sVar = "m6TimeOut" Then
                                sqlPar.Value = CInt(Val(VariableGet(aVars, sVar)))
                                .CommandTimeout = sqlPar.Value
                            Else
                                Dim sValue As String = VariableGet(aVars, sVar)
                                If lLog Then
                                    sqlBDD.Log &= "   " & sqlPar.ParameterName & " = "
                                End If
                                ' The literal value "(Image)" marks a binary input whose bytes are
                                ' in aVarsImage under the same name. A missing stream is sent as
                                ' NULL.
                                If sValue = "(Image)" Then
                                    Dim stmImage As MemoryStream = VariableImageGet(aVarsImage, sVar)
                                    If stmImage Is Nothing Then
                                        sqlPar.Value = DBNull.Value
                                        If lLog Then
                                            sqlBDD.Log &= "NULL," & vbCrLf
                                        End If
                                    Else
                                        ' The array spans indices 0 to Length - 1, so a 1024-byte
                                        ' stream yields exactly 1024 bytes. The stream is rewound
                                        ' first because its position may already be at its end.
                                        Dim aMatrix(0 To stmImage.Length - 1) As Byte
                                        stmImage.Position = 0
                                        stmImage.Read(aMatrix, 0, stmImage.Length)
                                        ' A zero-length stream produces an empty array, which is
                                        ' replaced here by NULL.
                                        sqlPar.Value = IIf(stmImage.Length = 0, DBNull.Value, aMatrix)
                                        If lLog Then
                                            sqlBDD.Log &= "Byte(" & stmImage.Length.ToString & ")," & vbCrLf
                                        End If
                                    End If
                                ElseIf String.IsNullOrEmpty(sValue.Trim) Then
                                    Select Case sqlPar.DbType
                                        Case DbType.Byte, DbType.Boolean
                                            sqlPar.Value = 0
                                            If lLog Then
                                                sqlBDD.Log &= "0," & vbCrLf
                                            End If
                                        Case DbType.Currency, DbType.Decimal
                                            sqlPar.Value = 0
                                            If lLog Then
                                                sqlBDD.Log &= "0," & vbCrLf
                                            End If
                                        Case DbType.Date, DbType.DateTime, DbType.Time
                                            sqlPar.Value = DBNull.Value
                                            If lLog Then
                                                sqlBDD.Log &= "NULL," & vbCrLf
                                            End If
                                        Case DbType.Double
                                            sqlPar.Value = 0
                                            If lLog Then
                                                sqlBDD.Log &= "0," & vbCrLf
                                            End If
                                        Case DbType.Int16
                                            sqlPar.Value = 0
                                            If lLog Then
                                                sqlBDD.Log &= "0," & vbCrLf
                                            End If
                                        Case DbType.Int32
                                            sqlPar.Value = 0
                                            If lLog Then
                                                sqlBDD.Log &= "0," & vbCrLf
                                            End If
                                        Case DbType.Int64
                                            sqlPar.Value = 0
                                            If lLog Then
                                                sqlBDD.Log &= "0," & vbCrLf
                                            End If
                                        Case DbType.Single
                                            sqlPar.Value = 0
                                            If lLog Then
                                                sqlBDD.Log &= "0," & vbCrLf
                                            End If
                                        Case Else
                                            sqlPar.Value = DBNull.Value
                                            If lLog Then
                                                sqlBDD.Log &= "NULL," & vbCrLf
                                            End If
                                    End Select
                                Else
                                    ' Non-blank text is converted according to the parameter's SQL
                                    ' type. Numeric types fall back to 0 when IsNumeric rejects
                                    ' the text, and dates fall back to NULL when IsDate rejects
                                    ' it. Any other type receives the original string.
                                    Select Case sqlPar.DbType
                                        Case DbType.Boolean
                                            ' CBool accepts "True"/"False" and numeric text, where
                                            ' any non-zero number is True. Other text throws,
                                            ' which sends the whole call to the Catch below before
                                            ' ExecuteNonQuery runs.
                                            If CBool(sValue) Then
                                                sqlPar.Value = 1
                                                If lLog Then
                                                    sqlBDD.Log &= "1," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Byte
                                            If IsNumeric(sValue) Then
                                                sqlPar.Value = CByte(sValue)
                                                If lLog Then
                                                    sqlBDD.Log &= sValue & "," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Currency, DbType.Decimal
                                            If IsNumeric(sValue) Then
                                                sqlPar.Value = CDec(sValue)
                                                If lLog Then
                                                    ' The log swaps a decimal comma for a point, so
                                                    ' "12,5" is written as 12.5. The parameter itself
                                                    ' keeps the value CDec parsed under the current
                                                    ' culture.
                                                    sqlBDD.Log &= sValue.Replace(",", ".") & "," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Date, DbType.DateTime, DbType.Time
                                            If IsDate(sValue) Then
                                                sqlPar.Value = CDate(sValue)
                                                If lLog Then
                                                    sqlBDD.Log &= "'" & sValue & "'," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = DBNull.Value
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Double
                                            If IsNumeric(sValue) Then
                                                sqlPar.Value = CDbl(sValue)
                                                If lLog Then
                                                    sqlBDD.Log &= sValue.Replace(",", ".") & "," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Int16
                                            If IsNumeric(sValue) Then
                                                sqlPar.Value = CShort(sValue)
                                                If lLog Then
                                                    sqlBDD.Log &= sValue & "," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Int32
                                            If IsNumeric(sValue) Then
                                                sqlPar.Value = CInt(sValue)
                                                If lLog Then
                                                    sqlBDD.Log &= sValue & "," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Int64
                                            If IsNumeric(sValue) Then
                                                sqlPar.Value = CLng(sValue)
                                                If lLog Then
                                                    sqlBDD.Log &= sValue & "," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case DbType.Single
                                            If IsNumeric(sValue) Then
                                                sqlPar.Value = CSng(sValue)
                                                If lLog Then
                                                    sqlBDD.Log &= sValue.Replace(",", ".") & "," & vbCrLf
                                                End If
                                            Else
                                                sqlPar.Value = 0
                                                If lLog Then
                                                    sqlBDD.Log &= "0," & vbCrLf
                                                End If
                                            End If
                                        Case Else
                                            ' Unlisted types such as strings receive the raw text,
                                            ' and the log shows it in quotes.
                                            sqlPar.Value = sValue
                                            If lLog Then
                                                sqlBDD.Log &= "'" & sValue & "'," & vbCrLf
                                            End If
                                    End Select
                                End If
                            End If
                            ' If the procedure has several input/output parameters, only the last
                            ' one's name is kept. That name later triggers the Valor handling
                            ' after the connection closes.
                            If sqlPar.Direction = ParameterDirection.InputOutput Then
                                sqlBDD.Variable = sqlPar.ParameterName.Substring(1)
                            End If
                        Next
                        If lLog Then
                            ' Removes the final vbCrLf (two characters) and the trailing comma of
                            ' the last parameter line, then restores the line break, so "   @B =
                            ' 2," plus vbCrLf becomes "   @B = 2" plus vbCrLf.
                            sqlBDD.Log = sqlBDD.Log.Substring(0, sqlBDD.Log.Length - 2).TrimEnd(","c) & vbCrLf
                        End If
                        .ExecuteNonQuery()
                        ' Reads the @RETURN_VALUE parameter that DeriveParameters added to the
                        ' collection.
                        sqlBDD.ReturnValue = SqlCm.Parameters("@RETURN_VALUE").Value
                        If lLog Then
                            sqlBDD.Log &= "   @RETURN_VALUE = " & CStr(sqlBDD.ReturnValue) & vbCrLf
                        End If
                    End With
                Catch ex As Exception
                    ' TratarError receives the server details, the login database, the exception
                    ' and the variables, and its text becomes MsgError. The return value keeps
                    ' whatever it held before the failure.
                    sqlBDD.MsgError = TratarError(sServer, sFailover, sBDDLogin, ex, aVars)
                    If lLog Then
                        sqlBDD.Log &= "   @RETURN_VALUE = " & sqlBDD.ReturnValue.ToString & " (" & ex.Message & ")" & vbCrLf
                    End If
                End Try
                sqlCn.Close()
                SqlCm.Dispose()
            End Using
            sqlCn.Dispose()
        End Using

        ' When an input/output parameter was recorded, the return value moves into Valor as text
        ' and ReturnValue is reset to 0. For example, a return of 57 with Variable "IdPedido"
        ' yields Valor "57" and ReturnValue 0. This runs outside the Try, so it also applies when
        ' the failure came after the parameter loop.
        If Not String.IsNullOrEmpty(sqlBDD.Variable) Then
            sqlBDD.Valor = sqlBDD.ReturnValue.ToString
            sqlBDD.ReturnValue = 0
            If lLog Then
                sqlBDD.Log &= "   " & sqlBDD.Variable & " = " & sqlBDD.Valor & vbCrLf
            End If
        End If
        If lLog Then
            ' Ends this call's trace with a blank line.
            sqlBDD.Log &= vbCrLf
        End If

        Return sqlBDD
    End Function
    Public Function ADFSServer(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String) As String
        ' This reads the "LDAPServer" entry from Params for the same server, failover and
        ' database, or "" when Params has no row.
        Return NStr(Params(sServer, sFailover, sBDD)?.Item("LDAPServer"))
    End Function
    ''' <summary>
    ''' Calls m6BorrarPerfilOpcionesUsuario in the m6 database with the profile, user, form number
    ''' and name. Returns True unless connecting or executing throws.
    ''' </summary>
    Public Function BorrarPerfilEntornoUsuario(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal nForm As Integer, ByVal sPerfil As String, ByVal sUser As String, ByVal sNombre As String) As Boolean
        Dim lOK As Boolean = True
        Dim sConn As String = Conecta(sServer, sFailover, sBDD, True)

        Using sqlCn As New SqlConnection(sConn)
            Using SqlCm As New SqlCommand
                Try
                    With SqlCm
                        .Connection = sqlCn
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6BorrarPerfilOpcionesUsuario"
                        .Parameters.AddWithValue("@Perfil", sPerfil)
                        .Parameters.AddWithValue("@Usuario", sUser)
                        .Parameters.AddWithValue("@Form", nForm)
                        .Parameters.AddWithValue("@Nombre", sNombre)
                        .ExecuteNonQuery()
                    End With
                Catch ex As Exception
                    lOK = False
                End Try

                sqlCn.Close()
                SqlCm.Dispose()
            End Using
            sqlCn.Dispose()
        End Using

        Return lOK
    End Function
    ''' <summary>
    ''' Builds a connection string from a stored template, the setting whose name NameConecta
    ''' returns for sServer. Everything after ";password=" is treated as the encrypted password, so
    ''' that entry must come last in the template. That text is replaced by its Decrypt result, with
    ''' the Dralefen setting as the IV text.
    ''' </summary>
    Private Function Conecta(ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, Optional lm6 As Boolean = False) As String
        Dim sConn As String = My.Settings.Item(NameConecta(sServer))
        Dim sKey As String = My.Settings.Dralefen
        Dim sPWDCrypt As String = sConn.Substring(sConn.IndexOf(";password=") + 10)
        Dim sPWDDecrypt As String = Decrypt(sPWDCrypt, sKey)
        sConn = sConn.Replace(sPWDCrypt, sPWDDecrypt)
        ' With lm6 set, the database name is mapped to its companion. "Ventas" becomes
        ' "Ventas_m6", "Ventas_m6" is kept as it is, and "Ventas_Standard" becomes "Ventas".
        If lm6 Then
            If sBDD.EndsWith("_Standard") Then
                sBDD = sBDD.Replace("_Standard", "")
            ElseIf Not sBDD.EndsWith("_m6") Then
                sBDD &= "_m6"
            End If
        End If
        ' The template must contain the exact placeholders "data source=SERVER;" and "initial
        ' catalog=BDD;". Without a failover they are filled in place. With one, the keywords
        ' switch to Server, Failover Partner and Database, so server A, failover B and database X
        ' give "Server=A;Failover Partner=B;" and "Database=X;".
        If String.IsNullOrEmpty(sFailover) Then
            Return sConn.Replace("data source=SERVER;", "data source=" & sServer & ";").Replace("initial catalog=BDD;", "initial catalog=" & sBDD & ";")
        Else
            Return sConn.Replace("data source=SERVER;", "Server=" & sServer & ";Failover Partner=" & sFailover & ";").Replace("initial catalog=BDD;", "Database=" & sBDD & ";")
        End If
    End Function
    ''' <summary>
    ''' Creates a task in the m6 database through m6TareaM6Crea for a user, with a text, a start
    ''' time and an alert flag. Any failure is ignored and nothing is reported back.
    ''' </summary>
    Public Sub CrearTareaM6(ByVal sToken As String, ByVal sBDDLogin As String, ByVal sServer As String, ByVal sFailover As String, ByVal sBDD As String, ByVal sUsuario As String, ByVal sTexto As String, ByVal dStart As Date, ByVal nAlarma As Integer)
        Dim sConn As String = Conecta(sServer, sFailover, sBDD, True)

        Using sqlCn As New SqlConnection(sConn)
            Using SqlCm As New SqlCommand
                Try
                    With SqlCm
                        .Connection = sqlCn
                        If .Connection.State <> ConnectionState.Open Then
                            AbrirConexión(.Connection)
                        End If
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "m6TareaM6Crea"
                        .Parameters.AddWithValue("@Usuario", sUsuario)
                        .Parameters.AddWithValue("@Texto", sTexto)
                        ' A Date left at its default value (Nothing) means the task starts now.
                        If dStart = Nothing Then
                            .Parameters.AddWithValue("@FechaHora", Now)
                        Else
                            .Parameters.AddWithValue("@FechaHora", dStart)
                        End If
                        ' Any positive nAlarma turns the alert on, while zero or a negative value
                        ' turns it off; the number itself is not sent.
                        .Parameters.AddWithValue("@Avisar", (nAlarma > 0))
                        .ExecuteNonQuery()
                    End With
                Catch ex As Exception

                End Try
                sqlCn.Close()
                SqlCm.Dispose()
            End Using
            sqlCn.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' Reverses the password encryption by decoding the Base64 text and running it through a DES
    ''' decryptor, with the IV taken from the UTF-8 bytes of sIV.
    ''' </summary>
    Private Function Decrypt(ByVal sToDecrypt As String, ByVal sIV As String) As String
        ' The IV text is doubled until it has at least eight characters, the DES block size, so
        ' "abc" becomes "abcabc" and then "abcabcabcabc".
        While sIV.Length < 8
            sIV &= sIV
        End While
        Try
            Dim aInput(0 To sToDecrypt.Length) As Byte
            Dim aKey() As Byte = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}
            Dim aIV() As Byte = System.Text.Encoding.UTF8.GetBytes(sIV)
            Dim oEncoding As System.Text.Encoding = System.Text.Encoding.UTF8
            ' Replaces the array sized above with the decoded bytes; text that is not valid Base64
            ' throws into the Catch.
            aInput = System.Convert.FromBase64String(sToDecrypt)

            Using oDESCrypt As New DESCryptoServiceProvider()
                Using oStm As New MemoryStream()
                    Using oCStm As New CryptoStream(oStm, oDESCrypt.CreateDecryptor(aKey, aIV), CryptoStreamMode.Write)
                        oCStm.Write(aInput, 0, aInput.Length)
                        ' FlushFinalBlock must run before oStm is read, because it processes the
                        ' last block and strips the padding.
                        oCStm.FlushFinalBlock()
                    End Using
                    Return oEncoding.GetString(oStm.ToArray)
                End Using
            End Using
        Catch ex As Exception
            ' On any failure the exception message is returned in place of the plaintext, and
            ' Conecta then puts that text into the connection string.
            Return ex.Message
        End Try
    End Function
End Module

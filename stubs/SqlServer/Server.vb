' Stand-in for SQL Server: listens on 127.0.0.1 and speaks TDS 7.4 to System.Data.SqlClient, with no
' encryption and no sign-in check. Batches, sp_executesql and procedures run through Engine; all
' execution is serialised with one lock.

Friend Class RpcParam
    Public Name As String
    Public Status As Byte
    Public Ti As TypeInfo
    Public Value As Object
End Class

Public Class Server
    Public ReadOnly Port As Integer
    Public ReadOnly Name As String
    Public ReadOnly Partner As String
    Friend ReadOnly Databases As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)
    Friend CurrentSession As Session
    Private ReadOnly Lock As New Object
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Folder As String
    Private nLastSpid As Integer = 50

    Public Sub New(nPort As Integer, Optional sName As String = Nothing, Optional sPartner As String = Nothing)
        Name = If(sName, Environment.MachineName)
        Partner = sPartner
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Folder = Path.Combine(Path.GetTempPath(), "sqlserver-standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Listener = New TcpListener(IPAddress.Loopback, nPort)
        Listener.Start()
        Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim oThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        oThread.Start()
    End Sub

    ''' <summary>Creates a database, empty or loaded from a script split on lines that hold only GO.</summary>
    Public Sub AddDatabase(sName As String, Optional sScript As String = Nothing)
        SyncLock Lock
            Dim oDb As New Database(Me, sName, Folder)
            Databases(sName) = oDb
            If sScript Is Nothing Then Return
            Dim oSession As New Session With {.Server = Me, .Spid = 1, .Db = oDb, .Out = New TdsWriter}
            CurrentSession = oSession
            For Each sBatch As String In Regex.Split(File.ReadAllText(sScript), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If sBatch.Trim() = "" Then Continue For
                Try
                    Exec(Parse(sBatch), New Ctx With {.Session = oSession, .Db = oDb})
                Catch ex As TSqlError
                    Throw New InvalidOperationException(sScript & ": " & ex.Message & vbLf & sBatch)
                End Try
            Next
        End SyncLock
    End Sub

    Public Sub [Stop]()
        Listener.Stop()
    End Sub

    Friend Function FindDatabase(sName As String) As Database
        Dim oDb As Database = Nothing
        Databases.TryGetValue(sName, oDb)
        Return oDb
    End Function

    Private Sub AcceptLoop()
        Do
            Dim oClient As TcpClient
            Try
                oClient = Listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Dim oThread As New Thread(Sub() Serve(oClient)) With {.IsBackground = True}
            oThread.Start()
        Loop
    End Sub

    Private Sub Serve(oClient As TcpClient)
        Dim oSession As New Session With {.Server = Me, .Spid = Interlocked.Increment(nLastSpid)}
        Using oClient
            Dim oStream As NetworkStream = oClient.GetStream()
            Try
                Do
                    Dim nType As Byte
                    Dim aMessage As Byte() = ReadMessage(oStream, nType)
                    If aMessage Is Nothing Then Return
                    Dim oOut As New TdsWriter
                    Dim lClose As Boolean = False
                    Select Case nType
                        Case &H12 : Prelogin(oOut)
                        Case &H10 : lClose = Not Login(aMessage, oSession, oOut)
                        Case &H1, &H3
                            SyncLock Lock
                                CurrentSession = oSession
                                oSession.Out = oOut
                                If nType = &H1 Then Batch(aMessage, oSession) Else Rpc(aMessage, oSession)
                            End SyncLock
                        Case &H6 : oOut.WriteDone(&H20, 0, &HFD)
                    End Select
                    Send(oStream, oOut.ToArray(), oSession.Spid)
                    If lClose Then Return
                Loop
            Catch ex As IOException
            Catch ex As SocketException
            End Try
        End Using
    End Sub

    ''' <summary>One client message: packets joined until the one whose status has 0x01.</summary>
    Private Shared Function ReadMessage(oStream As NetworkStream, ByRef nType As Byte) As Byte()
        Dim oMessage As New MemoryStream
        Do
            Dim aHeader(7) As Byte
            If Not ReadExact(oStream, aHeader) Then Return Nothing
            nType = aHeader(0)
            Dim aBody((CInt(aHeader(2)) << 8 Or aHeader(3)) - 9) As Byte
            If Not ReadExact(oStream, aBody) Then Return Nothing
            oMessage.Write(aBody, 0, aBody.Length)
            If (aHeader(1) And 1) = 1 Then Return oMessage.ToArray()
        Loop
    End Function

    Private Shared Function ReadExact(oStream As NetworkStream, aBuffer As Byte()) As Boolean
        Dim nRead As Integer = 0
        While nRead < aBuffer.Length
            Dim n As Integer = oStream.Read(aBuffer, nRead, aBuffer.Length - nRead)
            If n = 0 Then Return False
            nRead += n
        End While
        Return True
    End Function

    Private Shared Sub Send(oStream As NetworkStream, aPayload As Byte(), nSpid As Integer)
        Dim nPos As Integer = 0
        Dim nPacket As Integer = 1
        Do
            Dim nLen As Integer = Math.Min(4096 - 8, aPayload.Length - nPos)
            Dim lLast As Boolean = nPos + nLen >= aPayload.Length
            Dim aPacket(nLen + 7) As Byte
            aPacket(0) = 4
            aPacket(1) = If(lLast, CByte(1), CByte(0))
            aPacket(2) = CByte((nLen + 8) >> 8)
            aPacket(3) = CByte((nLen + 8) And &HFF)
            aPacket(4) = CByte(nSpid >> 8)
            aPacket(5) = CByte(nSpid And &HFF)
            aPacket(6) = CByte(nPacket And &HFF)
            Array.Copy(aPayload, nPos, aPacket, 8, nLen)
            oStream.Write(aPacket, 0, aPacket.Length)
            nPos += nLen
            nPacket += 1
            If lLast Then Exit Do
        Loop
    End Sub

    ''' <summary>VERSION, ENCRYPTION (not supported: no TLS), INSTOPT, THREADID, MARS, terminator.</summary>
    Private Shared Sub Prelogin(oOut As TdsWriter)
        Dim aOptions As Integer()() = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {3, 0}, New Integer() {4, 1}}
        Dim nOffset As Integer = aOptions.Length * 5 + 1
        For Each aOption As Integer() In aOptions
            oOut.Raw({CByte(aOption(0)), CByte(nOffset >> 8), CByte(nOffset And &HFF), 0, CByte(aOption(1))})
            nOffset += aOption(1)
        Next
        oOut.U8(&HFF)
        oOut.Raw({15, 0, 7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Function Login(aMessage As Byte(), oSession As Session, oOut As TdsWriter) As Boolean
        Dim sDb As String = Encoding.Unicode.GetString(aMessage, BitConverter.ToUInt16(aMessage, 68), BitConverter.ToUInt16(aMessage, 70) * 2)
        ' An empty database name in the login picks the first database added, while SQL Server
        ' uses the login's default database.
        oSession.Db = If(sDb = "", Databases.Values.FirstOrDefault(), FindDatabase(sDb))
        If oSession.Db Is Nothing Then
            oOut.WriteError(4060, 1, 11, "Cannot open database """ & sDb & """ requested by the login. The login failed.", Name, "", 1)
            oOut.WriteDone(0, 0, &HFD)
            Return False
        End If
        oOut.EnvChange(1, oSession.Db.Name, "master")
        oOut.Token(&HE3, Sub(w)
                             w.U8(7)
                             w.U8(5)
                             w.Raw(TdsTypes.Collation)
                             w.U8(0)
                         End Sub)
        oOut.Token(&HAD, Sub(w)
                             w.U8(1)
                             w.Raw({&H74, 0, 0, 4})
                             w.BVarChar("SQL Server stand-in")
                             w.Raw({15, 0, 7, &HD0})
                         End Sub)
        oOut.EnvChange(4, "4096", "4096")
        If Partner IsNot Nothing Then oOut.EnvChange(13, Partner, "")
        oOut.WriteDone(0, 0, &HFD)
        Return True
    End Function

    Private Sub WriteError(oOut As TdsWriter, ex As Exception, sProc As String)
        Dim e As TSqlError = If(TryCast(ex, TSqlError), New TSqlError(50000, ex.Message))
        oOut.WriteError(e.Number, e.State, e.Cls, e.Message, Name, sProc, 1)
        If e.Terminated Then oOut.WriteError(3621, 0, 0, "The statement has been terminated.", Name, sProc, 1, True)
    End Sub

    ''' <summary>SQL batch: ALL_HEADERS, then the text in UTF-16.</summary>
    Private Sub Batch(aMessage As Byte(), oSession As Session)
        Dim nHeaders As Integer = BitConverter.ToInt32(aMessage, 0)
        Dim sSql As String = Encoding.Unicode.GetString(aMessage, nHeaders, aMessage.Length - nHeaders)
        Try
            Exec(Parse(sSql), New Ctx With {.Session = oSession, .Db = oSession.Db})
        Catch ex As ReturnSignal
        Catch ex As Exception
            ' Any error ends the whole batch here. SQL Server goes on with the next statement
            ' after most errors, such as a constraint violation.
            WriteError(oSession.Out, ex, "")
        End Try
        oSession.Out.WriteDone(0, 0)
    End Sub

    ''' <summary>RPC: a procedure by name (or sp_executesql by id 10), its option flags and parameters.</summary>
    Private Sub Rpc(aMessage As Byte(), oSession As Session)
        Dim oOut As TdsWriter = oSession.Out
        oOut.InProc = True
        Dim r As New TdsReader(aMessage, BitConverter.ToInt32(aMessage, 0))
        Dim nNameLength As Integer = r.U16()
        ' Of the procedures SQL Server accepts by id, only sp_executesql is known here. Any other
        ' id gives the name '?', which then fails as an unknown procedure.
        Dim sName As String = If(nNameLength = &HFFFF, If(r.U16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.Bytes(nNameLength * 2)))
        Dim aParts As String() = sName.Split("."c).Select(Function(s) s.Trim("["c, "]"c)).ToArray()
        Dim sProc As String = aParts.Last()
        Try
            r.U16()
            Dim aParams As New List(Of RpcParam)
            While Not r.AtEnd
                Dim oParam As New RpcParam With {.Name = r.BVarChar(), .Status = r.U8()}
                oParam.Ti = r.TypeInfo()
                oParam.Value = r.Value(oParam.Ti)
                aParams.Add(oParam)
            End While
            Dim oDb As Database = If(aParts.Length >= 3, FindDatabase(aParts(aParts.Length - 3)), oSession.Db)
            If oDb Is Nothing Then Throw New TSqlError(911, "Database '" & aParts(aParts.Length - 3) & "' does not exist.")
            Dim oCtx As New Ctx With {.Session = oSession, .Db = oDb}
            Dim nReturn As Integer = 0
            Select Case sProc.ToLowerInvariant()
                Case "sp_executesql"
                    For Each oParam As RpcParam In aParams.Skip(2)
                        ' The declaration list in the second parameter is not read, so values are
                        ' bound as sent. SQL Server checks each passed parameter against that
                        ' list.
                        oCtx.Vars(oParam.Name) = If((oParam.Status And 2) = 2, DBNull.Value, oParam.Value)
                    Next
                    Try
                        Exec(Parse(CStr(aParams(0).Value)), oCtx)
                    Catch ex As ReturnSignal
                    End Try
                Case "sp_procedure_params_100_managed"
                    ProcedureParams(oDb, CStr(aParams(0).Value), oOut)
                Case "sp_helpserver"
                    Dim oRs As New ResultSet
                    oRs.Names.Add("name")
                    oRs.Types.Add(ColType.NText)
                    ' Only the name column is returned, while SQL Server's sp_helpserver also
                    ' gives network name, status, id, collation and timeouts.
                    oRs.Rows.Add(New Object() {Name})
                    oOut.WriteResult(oRs)
                    oOut.WriteDone(&H11, 1)
                Case Else
                    nReturn = RunProcedure(oCtx, sName, sProc, aParams)
            End Select
            oOut.WriteReturnStatus(nReturn)
            For i As Integer = 0 To aParams.Count - 1
                If (aParams(i).Status And 1) = 1 Then
                    Dim oValue As Object = Nothing
                    oOut.WriteReturnValue(i, aParams(i).Name, aParams(i).Ti, If(oCtx.Vars.TryGetValue(aParams(i).Name, oValue), oValue, DBNull.Value))
                End If
            Next
        Catch ex As Exception
            WriteError(oOut, ex, sProc)
        End Try
        oOut.WriteDone(0, 0, &HFE)
    End Sub

    Private Shared Function RunProcedure(oCtx As Ctx, sName As String, sProc As String, aParams As List(Of RpcParam)) As Integer
        Dim oRoutine As Routine = Nothing
        If Not oCtx.Db.Routines.TryGetValue(sProc, oRoutine) OrElse oRoutine.IsFunction Then
            Throw New TSqlError(2812, "Could not find stored procedure '" & sName & "'.")
        End If
        For Each oSent As RpcParam In aParams
            If Not oRoutine.Params.Any(Function(p) p.Name.Equals(oSent.Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New TSqlError(8145, oSent.Name & " is not a parameter for procedure " & sProc & ".")
            End If
        Next
        For Each oParam As Param In oRoutine.Params
            Dim oSent As RpcParam = aParams.FirstOrDefault(Function(p) p.Name.Equals(oParam.Name, StringComparison.OrdinalIgnoreCase))
            If oSent IsNot Nothing AndAlso (oSent.Status And 2) = 0 Then
                oCtx.Vars(oParam.Name) = Coerce(oSent.Value, oParam.TypeName)
            ElseIf oParam.DefaultToks IsNot Nothing Then
                oCtx.Vars(oParam.Name) = Eval(oParam.DefaultToks, oCtx)
            Else
                Throw New TSqlError(201, "Procedure or function '" & sProc & "' expects parameter '" & oParam.Name & "', which was not supplied.")
            End If
        Next
        Try
            Exec(oRoutine.Body, oCtx)
        Catch ex As ReturnSignal
            Return ex.Value
        End Try
        Return 0
    End Function

    ''' <summary>A value as the procedure's parameter type holds it: numbers for numeric types, text for text.</summary>
    Private Shared Function Coerce(v As Object, sType As String) As Object
        If IsDBNull(v) OrElse TypeOf v Is Byte() Then Return v
        ' Text is not cut to the parameter's declared length, as SQL Server does for an
        ' nvarchar(n) or varchar(n) parameter.
        If sType.Contains("char") OrElse sType.Contains("text") Then Return TdsTypes.ToText(v)
        If sType.Contains("int") OrElse sType = "bit" Then
            v = TdsTypes.ToNumber(v)
            Return If(IsDBNull(v), v, CLng(Math.Truncate(CDbl(v))))
        End If
        If {"float", "real", "decimal", "numeric", "money", "smallmoney"}.Contains(sType) Then Return TdsTypes.ToNumber(v)
        Return v
    End Function

    Private Shared ReadOnly ManagedTypes As New Dictionary(Of String, Long) From {
        {"bigint", 0}, {"binary", 1}, {"bit", 2}, {"char", 3}, {"datetime", 4}, {"decimal", 5}, {"numeric", 5}, {"float", 6},
        {"image", 7}, {"int", 8}, {"money", 9}, {"nchar", 10}, {"ntext", 11}, {"nvarchar", 12}, {"sysname", 12}, {"real", 13},
        {"uniqueidentifier", 14}, {"smalldatetime", 15}, {"smallint", 16}, {"smallmoney", 17}, {"text", 18}, {"tinyint", 20},
        {"varbinary", 21}, {"varchar", 22}, {"date", 31}}

    ''' <summary>sp_procedure_params_100_managed: one row a parameter, @RETURN_VALUE first; none for no procedure.</summary>
    Private Shared Sub ProcedureParams(oDb As Database, sProcedure As String, oOut As TdsWriter)
        Dim oRs As New ResultSet
        For Each sColumn As String In {"PARAMETER_NAME", "PARAMETER_TYPE", "MANAGED_DATA_TYPE", "CHARACTER_MAXIMUM_LENGTH", "NUMERIC_PRECISION",
                                       "NUMERIC_SCALE", "TYPE_CATALOG_NAME", "TYPE_SCHEMA_NAME", "TYPE_NAME", "XML_CATALOGNAME",
                                       "XML_SCHEMANAME", "XML_SCHEMACOLLECTIONNAME", "SS_DATETIME_PRECISION"}
            oRs.Names.Add(sColumn)
            oRs.Types.Add(If(sColumn.StartsWith("NUMERIC") OrElse sColumn.EndsWith("_TYPE") OrElse sColumn.StartsWith("SS_"), ColType.SmallInt,
                          If(sColumn.StartsWith("CHARACTER"), ColType.Int, ColType.NText)))
        Next
        Dim oRoutine As Routine = Nothing
        If oDb.Routines.TryGetValue(sProcedure.Split("."c).Last(), oRoutine) AndAlso Not oRoutine.IsFunction Then
            Dim N As Object = DBNull.Value
            oRs.Rows.Add(New Object() {"@RETURN_VALUE", 4L, 8L, N, 10L, 0L, N, N, "int", N, N, N, N})
            For Each p As Param In oRoutine.Params
                Dim nManaged As Long = 22
                ManagedTypes.TryGetValue(p.TypeName, nManaged)
                Dim lSized As Boolean = p.TypeName.Contains("char") OrElse p.TypeName.Contains("binary")
                Dim lDecimal As Boolean = nManaged = 5
                oRs.Rows.Add(New Object() {p.Name, If(p.IsOutput, 2L, 1L), nManaged, If(lSized, CObj(CLng(Math.Max(p.Size, 0))), N),
                                           If(lDecimal, CObj(CLng(p.Precision)), N), If(lDecimal, CObj(CLng(p.Scale)), N), N, N, p.TypeName, N, N, N, N})
            Next
        End If
        oOut.WriteResult(oRs)
        oOut.WriteDone(&H11, oRs.Rows.Count)
    End Sub
End Class

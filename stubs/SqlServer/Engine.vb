' Stand-in for SQL Server: runs T-SQL statements on SQLite. Each database is one SQLite file; a
' statement is translated to SQLite's dialect, its @variables bound as SQLite parameters.

''' <summary>A result set as the client will get it: column names, their TDS types and the rows.</summary>
Friend Class ResultSet
    Public Names As New List(Of String)
    Public Types As New List(Of ColType)
    Public Rows As New List(Of Object())
End Class

Friend Enum ColType
    Int
    SmallInt
    BigInt
    Bit
    Float
    DateTime
    NText
    Binary
End Enum

Friend Class Session
    Public Server As Server
    Public Spid As Integer
    Public Db As Database
    Public NoCount As Boolean
    Public RowCount As Long
    Public Out As TdsWriter
End Class

''' <summary>Where statements run: the session, the database and the variables in scope.</summary>
Friend Class Ctx
    Public Session As Session
    Public Db As Database
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
End Class

Friend Class ReturnSignal
    Inherits Exception
    Public Value As Integer
End Class

Friend Class Database
    Public ReadOnly Name As String
    Public ReadOnly Server As Server
    Public ReadOnly File As String
    Public ReadOnly Conn As SqliteConnection
    Public ReadOnly Routines As New Dictionary(Of String, Routine)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(oServer As Server, sName As String, sFolder As String)
        Name = sName
        Server = oServer
        File = Path.Combine(sFolder, sName & ".sqlite")
        Conn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = File, .Pooling = False}.ToString())
        Conn.Open()
        Using oCmd As SqliteCommand = Conn.CreateCommand()
            oCmd.CommandText = "PRAGMA foreign_keys = ON"
            oCmd.ExecuteNonQuery()
        End Using
        Conn.CreateFunction(Of String, Object)("object_id", Function(sObject) ObjectId(sObject))
        ' The type argument is ignored, so OBJECT_ID('x', 'P') also finds a table or view named x.
        ' SQL Server returns NULL when the object is not of the given type.
        Conn.CreateFunction(Of String, String, Object)("object_id", Function(sObject, sType) ObjectId(sObject))
    End Sub

    ''' <summary>OBJECT_ID: an id for a table, view, procedure or function of this database, else NULL.</summary>
    Private Function ObjectId(sObject As String) As Object
        ' Only the last part of the name is kept, so 'Other.dbo.T' is looked up in this database.
        ' SQL Server resolves a three-part name in the database it names.
        Dim sName As String = sObject.Split("."c).Last().Trim("["c, "]"c)
        If Routines.ContainsKey(sName) Then Return CLng(Math.Abs(sName.ToLowerInvariant().GetHashCode()))
        Using oCmd As SqliteCommand = Conn.CreateCommand()
            oCmd.CommandText = "SELECT rowid FROM sqlite_master WHERE name = $n COLLATE NOCASE AND type IN ('table', 'view')"
            oCmd.Parameters.AddWithValue("$n", sName)
            Return oCmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The name under which another database's tables are reached from this one.</summary>
    Public Function Attach(sDb As String) As String
        If Not Attached.Contains(sDb) Then
            Dim oOther As Database = Server.FindDatabase(sDb)
            If oOther Is Nothing Then Throw New TSqlError(208, "Invalid object name '" & sDb & "'.")
            Using oCmd As SqliteCommand = Conn.CreateCommand()
                oCmd.CommandText = "ATTACH DATABASE $f AS " & Engine.Quote(oOther.Name)
                oCmd.Parameters.AddWithValue("$f", oOther.File)
                oCmd.ExecuteNonQuery()
            End Using
            Attached.Add(sDb)
        End If
        Return Engine.Quote(sDb)
    End Function

    Public Sub AddRoutine(oRoutine As Routine)
        Routines(oRoutine.Name) = oRoutine
        If oRoutine.IsFunction Then
            Conn.CreateFunction(Of Object)(oRoutine.Name, Function(aArgs As Object()) Engine.CallFunction(Me, oRoutine, aArgs), False)
        End If
    End Sub
End Class

Friend Module Engine

    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Public Function Quote(sName As String) As String
        Return """" & sName.Replace("""", """""") & """"
    End Function

    ''' <summary>A value as SQLite keeps it: Long, Double, String, Byte() or DBNull.</summary>
    Public Function Norm(v As Object) As Object
        If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
        Select Case True
            Case TypeOf v Is Boolean : Return If(CBool(v), 1L, 0L)
            Case TypeOf v Is Byte, TypeOf v Is SByte, TypeOf v Is Short, TypeOf v Is UShort, TypeOf v Is Integer, TypeOf v Is UInteger, TypeOf v Is Long
                Return CLng(v)
            Case TypeOf v Is Single, TypeOf v Is Double, TypeOf v Is Decimal : Return CDbl(v)
            Case TypeOf v Is Date : Return CDate(v).ToString(DateFormat, CultureInfo.InvariantCulture)
            Case TypeOf v Is String, TypeOf v Is Byte() : Return v
            Case Else : Return v.ToString()
        End Select
    End Function

    Public Sub Exec(aStmts As List(Of Stmt), oCtx As Ctx)
        For Each oStmt As Stmt In aStmts
            ExecStmt(oStmt, oCtx)
        Next
    End Sub

    Private Sub ExecStmt(oStmt As Stmt, oCtx As Ctx)
        If oStmt Is Nothing Then Return
        Dim oSession As Session = oCtx.Session
        Select Case oStmt.Kind
            Case "BLOCK"
                Exec(oStmt.Body, oCtx)
            Case "IF"
                Dim aCond As New List(Of Tok)
                aCond.AddRange(Tokenize("CASE WHEN"))
                aCond.AddRange(oStmt.Toks)
                aCond.AddRange(Tokenize("THEN 1 ELSE 0 END"))
                ExecStmt(If(CLng(Eval(aCond, oCtx)) = 1, oStmt.Body(0), oStmt.Body(1)), oCtx)
            Case "DECLARE"
                For i As Integer = 0 To oStmt.Names.Count - 1
                    oCtx.Vars(oStmt.Names(i)) = If(oStmt.Items(i) Is Nothing, DBNull.Value, Eval(oStmt.Items(i), oCtx))
                Next
            Case "SET"
                oCtx.Vars(oStmt.Name) = Eval(oStmt.Toks, oCtx)
            Case "OPTION"
                ' Any SET option other than NOCOUNT is accepted and ignored here, where SQL Server
                ' applies it to the session.
                If oStmt.Toks.Count = 2 AndAlso oStmt.Toks(0).Upper = "NOCOUNT" Then oSession.NoCount = oStmt.Toks(1).Upper = "ON"
            Case "RETURN"
                Dim oValue As Object = If(oStmt.Toks.Count = 0, DBNull.Value, Eval(oStmt.Toks, oCtx))
                Throw New ReturnSignal With {.Value = If(IsDBNull(oValue), 0, CInt(oValue))}
            Case "RAISERROR"
                Dim aArgs As List(Of Object) = oStmt.Items.Select(Function(a) Eval(a, oCtx)).ToList()
                Dim sMsg As String = CStr(aArgs(0))
                For Each oArg As Object In aArgs.Skip(3)
                    Dim m As Match = Regex.Match(sMsg, "%[-+ 0#]*\d*[sdiu]")
                    ' Each %d, %i, %u or %s is replaced by the next argument as plain text, and
                    ' its flags and width are dropped. SQL Server's RAISERROR pads and aligns the
                    ' value by them.
                    If m.Success Then sMsg = sMsg.Substring(0, m.Index) & Convert.ToString(oArg, CultureInfo.InvariantCulture) & sMsg.Substring(m.Index + m.Length)
                Next
                Dim nClass As Integer = CInt(aArgs(1))
                ' A severity above 18 is sent as 18 and the connection stays open. In SQL Server,
                ' severity 19 and over needs WITH LOG, and severity 20 and over ends the
                ' connection.
                oSession.Out.WriteError(50000, CByte(aArgs(2)), CByte(Math.Min(nClass, 18)), sMsg, oSession.Server.Name, "", 1, nClass <= 10)
            Case "THROW"
                Dim aArgs As List(Of Object) = oStmt.Items.Select(Function(a) Eval(a, oCtx)).ToList()
                ' The error number gets no range check here, while SQL Server's THROW refuses
                ' numbers below 50000.
                Throw New TSqlError(CInt(aArgs(0)), CStr(aArgs(1))) With {.State = CByte(aArgs(2))}
            Case "ROUTINE"
                oCtx.Db.AddRoutine(oStmt.Routine)
            Case "DROPROUTINE"
                If Not oCtx.Db.Routines.Remove(oStmt.Name) Then Throw New TSqlError(3701, "Cannot drop the procedure '" & oStmt.Name & "', because it does not exist or you do not have permission.", 11)
            Case "SQL"
                ExecSql(oStmt.Toks, oCtx)
        End Select
    End Sub

    Private Sub ExecSql(aToks As List(Of Tok), oCtx As Ctx)
        Dim oSession As Session = oCtx.Session
        If aToks(0).Upper = "SELECT" Then
            Dim aAssigned As New List(Of String)
            Dim aQuery As List(Of Tok) = SplitAssignments(aToks, aAssigned)
            Dim oRs As ResultSet = Query(aQuery, oCtx)
            oSession.RowCount = oRs.Rows.Count
            If aAssigned.Count > 0 Then
                If oRs.Rows.Count > 0 Then
                    For i As Integer = 0 To aAssigned.Count - 1
                        oCtx.Vars(aAssigned(i)) = oRs.Rows(oRs.Rows.Count - 1)(i)
                    Next
                End If
            Else
                oSession.Out.WriteResult(oRs)
                oSession.Out.WriteDone(&H11, oRs.Rows.Count)
            End If
        Else
            Dim nCommand As Integer = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, aToks(0).Upper)
            Dim nRows As Integer = NonQuery(aToks, oCtx)
            oSession.RowCount = If(nCommand >= 0, nRows, 0)
            oSession.Out.WriteDone(If(nCommand >= 0 AndAlso Not oSession.NoCount, &H11, &H1), oSession.RowCount, nCommand:=&HC3 + nCommand)
        End If
    End Sub

    ''' <summary>
    ''' SELECT @a = x, @b = y FROM ... becomes SELECT x, y FROM ..., with @a and @b in aAssigned.
    ''' </summary>
    Private Function SplitAssignments(aToks As List(Of Tok), aAssigned As List(Of String)) As List(Of Tok)
        Dim i As Integer = 1
        If i < aToks.Count AndAlso aToks(i).Upper = "DISTINCT" Then i += 1
        If i < aToks.Count AndAlso aToks(i).Upper = "TOP" Then i += If(aToks(i + 1).Is_("("), 4, 2)
        If Not (i + 1 < aToks.Count AndAlso aToks(i).Kind = TokKind.Variable AndAlso aToks(i + 1).Is_("=")) Then Return aToks
        Dim nEnd As Integer = i
        Dim nDepth As Integer = 0
        While nEnd < aToks.Count AndAlso Not (nDepth = 0 AndAlso aToks(nEnd).Upper = "FROM")
            If aToks(nEnd).Is_("(") Then nDepth += 1
            If aToks(nEnd).Is_(")") Then nDepth -= 1
            nEnd += 1
        End While
        Dim aQuery As List(Of Tok) = aToks.GetRange(0, i)
        For Each aItem As List(Of Tok) In SplitCommas(aToks.GetRange(i, nEnd - i))
            aAssigned.Add(aItem(0).Text)
            If aQuery.Count > i Then aQuery.Add(New Tok With {.Kind = TokKind.Symbol, .Text = ","})
            aQuery.AddRange(aItem.Skip(2))
        Next
        aQuery.AddRange(aToks.Skip(nEnd))
        Return aQuery
    End Function

    ''' <summary>Evaluates an expression: SELECT expr, NULL when it gives no row.</summary>
    Public Function Eval(aExpr As List(Of Tok), oCtx As Ctx) As Object
        Dim aToks As New List(Of Tok) From {New Tok With {.Kind = TokKind.Word, .Text = "SELECT"}}
        aToks.AddRange(aExpr)
        Dim oRs As ResultSet = Query(aToks, oCtx)
        Return If(oRs.Rows.Count = 0, DBNull.Value, oRs.Rows(0)(0))
    End Function

    Public Function CallFunction(oDb As Database, oRoutine As Routine, aArgs As Object()) As Object
        Dim oCtx As New Ctx With {.Session = oDb.Server.CurrentSession, .Db = oDb}
        For i As Integer = 0 To oRoutine.Params.Count - 1
            ' Missing arguments become NULL here, while SQL Server rejects a function call with
            ' too few arguments.
            oCtx.Vars(oRoutine.Params(i).Name) = If(i < aArgs.Length, Norm(aArgs(i)), DBNull.Value)
        Next
        Dim oValue As Object = Eval(oRoutine.Expr, oCtx)
        Return If(IsDBNull(oValue), Nothing, oValue)
    End Function

    Public Function Query(aToks As List(Of Tok), oCtx As Ctx) As ResultSet
        Dim oRs As New ResultSet
        Using oCmd As SqliteCommand = Prepare(aToks, oCtx)
            Try
                Using oReader As SqliteDataReader = oCmd.ExecuteReader()
                    Dim aDecl As New List(Of String)
                    For i As Integer = 0 To oReader.FieldCount - 1
                        oRs.Names.Add(oReader.GetName(i))
                        Try
                            aDecl.Add(oReader.GetDataTypeName(i).Split("("c)(0).Trim().ToLowerInvariant())
                        Catch ex As Exception
                            aDecl.Add("")
                        End Try
                    Next
                    While oReader.Read()
                        Dim aRow(oReader.FieldCount - 1) As Object
                        oReader.GetValues(aRow)
                        oRs.Rows.Add(aRow)
                    End While
                    For i As Integer = 0 To aDecl.Count - 1
                        Dim nColumn As Integer = i
                        oRs.Types.Add(ColumnType(aDecl(i), oRs.Rows.Select(Function(r) r(nColumn))))
                    Next
                End Using
            Catch ex As SqliteException
                Throw MapError(ex)
            End Try
        End Using
        Return oRs
    End Function

    Public Function NonQuery(aToks As List(Of Tok), oCtx As Ctx) As Integer
        Using oCmd As SqliteCommand = Prepare(aToks, oCtx)
            Try
                Return oCmd.ExecuteNonQuery()
            Catch ex As SqliteException
                Throw MapError(ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The TDS type of a column: from its declared type, else from the values it holds (text in the
    ''' stand-in's date format, as GETDATE() and datetime variables give it, is a datetime).
    ''' </summary>
    Private Function ColumnType(sDecl As String, aValues As IEnumerable(Of Object)) As ColType
        Select Case sDecl
            Case "int", "smallint", "tinyint" : Return ColType.Int
            Case "bigint" : Return ColType.BigInt
            Case "bit" : Return ColType.Bit
            ' Here tinyint goes out as int, date, smalldatetime and datetime2 all go out as
            ' datetime, and decimal, numeric and money go out as float. SQL Server sends each of
            ' these in its own TDS type.
            Case "datetime", "date", "smalldatetime", "datetime2" : Return ColType.DateTime
            Case "float", "decimal", "numeric", "money", "smallmoney" : Return ColType.Float
            Case "varbinary", "image", "binary" : Return ColType.Binary
            Case "integer", "real", "text", "blob", ""
            Case Else : Return ColType.NText
        End Select
        Dim aTypes As List(Of Type) = aValues.Where(Function(v) Not IsDBNull(v)).Select(Function(v) v.GetType()).Distinct().ToList()
        If aTypes.Contains(GetType(Byte())) Then Return ColType.Binary
        If aTypes.Count = 1 AndAlso aTypes(0) Is GetType(String) AndAlso
           aValues.All(Function(v) IsDBNull(v) OrElse Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$")) Then Return ColType.DateTime
        If aTypes.Contains(GetType(String)) OrElse aTypes.Count = 0 Then Return ColType.NText
        If aTypes.Contains(GetType(Double)) Then Return ColType.Float
        If aValues.All(Function(v) IsDBNull(v) OrElse (CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue)) Then Return ColType.Int
        Return ColType.BigInt
    End Function

    Private Function Prepare(aToks As List(Of Tok), oCtx As Ctx) As SqliteCommand
        Dim aNames As New HashSet(Of String)
        Dim oCmd As SqliteCommand = oCtx.Db.Conn.CreateCommand()
        oCmd.CommandText = Translate(aToks, oCtx, aNames)
        For Each sName As String In aNames
            Dim oValue As Object = Nothing
            oCmd.Parameters.AddWithValue(sName, If(oCtx.Vars.TryGetValue(sName, oValue), oValue, DBNull.Value))
        Next
        Return oCmd
    End Function

    Private Function MapError(ex As SqliteException) As TSqlError
        Dim sMsg As String = ex.Message
        Dim m As Match = Regex.Match(sMsg, "SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
        If m.Success Then sMsg = m.Groups(1).Value
        Dim sName As String = sMsg.Substring(sMsg.IndexOf(":"c) + 1).Trim()
        Select Case True
            Case sMsg.StartsWith("no such table:") : Return New TSqlError(208, "Invalid object name '" & sName & "'.")
            Case sMsg.StartsWith("no such column:") : Return New TSqlError(207, "Invalid column name '" & sName.Split("."c).Last() & "'.")
            Case sMsg.StartsWith("no such function:") : Return New TSqlError(195, "'" & sName & "' is not a recognized built-in function name.", 15)
            Case sMsg.StartsWith("UNIQUE constraint failed:")
                Return New TSqlError(2627, "Violation of PRIMARY KEY or UNIQUE KEY constraint. Cannot insert duplicate key in object 'dbo." & sName.Split("."c)(0) & "'.", 14, True)
            Case sMsg.StartsWith("NOT NULL constraint failed:")
                Return New TSqlError(515, "Cannot insert the value NULL into column '" & sName.Split("."c).Last() & "', table '" & sName.Split("."c)(0) & "'; column does not allow nulls.", 16, True)
            Case sMsg.Contains("FOREIGN KEY constraint failed") OrElse sMsg.StartsWith("CHECK constraint failed")
                Return New TSqlError(547, "The statement conflicted with a constraint (" & sMsg & ").", 16, True)
            Case sMsg.Contains("syntax error")
                Dim mNear As Match = Regex.Match(sMsg, "near ""(.*)""")
                Return TSqlError.Syntax(If(mNear.Success, mNear.Groups(1).Value, sMsg))
            Case Else : Return New TSqlError(50000, sMsg)
        End Select
    End Function

    Private Function Ident(k As Tok) As String
        Return If(k.Kind = TokKind.QuotedId, Quote(k.Text), k.Text)
    End Function

    Private ReadOnly TextTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname"}

    ''' <summary>
    ''' T-SQL tokens to SQLite text: [x] and db.dbo.x names, TOP n as LIMIT n, ISNULL, LEN, GETDATE(),
    ''' @@SPID and @@ROWCOUNT, INSERT and DELETE without INTO or FROM, and in CREATE TABLE the
    ''' IDENTITY columns, (max) and NOCASE text. aNames gets the @variables to bind.
    ''' </summary>
    Public Function Translate(aToks As List(Of Tok), oCtx As Ctx, aNames As HashSet(Of String)) As String
        Dim o As New List(Of String)
        Dim aLimits As New Dictionary(Of Integer, String)
        Dim nDepth As Integer = 0
        Dim lTable As Boolean = aToks.Count > 1 AndAlso aToks(0).Upper = "CREATE" AndAlso aToks(1).Upper = "TABLE"
        Dim nColumnPos As Integer = 0
        Dim lCollate As Boolean = False
        Dim lDropKey As Boolean = False
        Dim n As Integer = aToks.Count
        Dim i As Integer = 0
        While i < n
            Dim k As Tok = aToks(i)
            Dim sNext As String = If(i + 1 < n, aToks(i + 1).Text, "")
            Select Case k.Kind
                Case TokKind.Variable
                    Select Case k.Text.ToUpperInvariant()
                        Case "@@SPID" : o.Add(oCtx.Session.Spid.ToString())
                        Case "@@ROWCOUNT" : o.Add(oCtx.Session.RowCount.ToString())
                        ' SQLite's last_insert_rowid() is 0, not NULL, before any insert. It also
                        ' follows inserts by any session into any rowid table on this database's
                        ' shared connection, while SQL Server's @@IDENTITY is per session and
                        ' tracks identity columns only.
                        Case "@@IDENTITY" : o.Add("last_insert_rowid()")
                        Case "@@SERVERNAME" : o.Add("'" & oCtx.Session.Server.Name.Replace("'", "''") & "'")
                        Case Else
                            o.Add(k.Text)
                            If Not k.Text.StartsWith("@@") Then aNames.Add(k.Text)
                    End Select
                Case TokKind.Word, TokKind.QuotedId
                    Dim aParts As New List(Of Tok) From {k}
                    Dim j As Integer = i
                    While j + 2 < n AndAlso aToks(j + 1).Is_(".") AndAlso (aToks(j + 2).Kind = TokKind.Word OrElse aToks(j + 2).Kind = TokKind.QuotedId OrElse aToks(j + 2).Is_("."))
                        If aToks(j + 2).Is_(".") Then
                            aParts.Add(New Tok With {.Kind = TokKind.Word, .Text = "dbo"})
                            j += 1
                        Else
                            aParts.Add(aToks(j + 2))
                            j += 2
                        End If
                    End While
                    If aParts.Count > 1 Then
                        If aParts.Count >= 3 AndAlso aParts(aParts.Count - 2).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
                            Dim sDb As String = aParts(aParts.Count - 3).Text
                            Dim sObject As String = Ident(aParts(aParts.Count - 1))
                            o.Add(If(sDb.Equals(oCtx.Db.Name, StringComparison.OrdinalIgnoreCase), sObject, oCtx.Db.Attach(sDb) & "." & sObject))
                        ElseIf aParts(0).Text.Equals("dbo", StringComparison.OrdinalIgnoreCase) Then
                            o.Add(String.Join(".", aParts.Skip(1).Select(AddressOf Ident)))
                        Else
                            o.Add(String.Join(".", aParts.Select(AddressOf Ident)))
                        End If
                        i = j + 1
                        Continue While
                    End If
                    If lTable AndAlso nDepth = 1 AndAlso k.Kind = TokKind.Word Then
                        nColumnPos += 1
                        If nColumnPos = 2 AndAlso TextTypes.Contains(k.Text) Then lCollate = True
                    ElseIf lTable AndAlso nDepth = 1 Then
                        nColumnPos += 1
                    End If
                    Select Case k.Upper
                        Case "ISNULL" : o.Add(If(sNext = "(", "IFNULL", k.Text))
                        ' SQLite's LENGTH counts trailing spaces, which SQL Server's LEN leaves
                        ' out.
                        Case "LEN" : o.Add(If(sNext = "(", "LENGTH", k.Text))
                        Case "GETDATE"
                            o.Add("(strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime'))")
                            i += 2
                        Case "TOP"
                            If sNext = "(" Then
                                aLimits(nDepth) = aToks(i + 2).Text
                                i += 3
                            Else
                                aLimits(nDepth) = sNext
                                i += 1
                            End If
                        Case "INSERT"
                            o.Add(k.Text)
                            If sNext.ToUpperInvariant() <> "INTO" Then o.Add("INTO")
                        Case "DELETE"
                            o.Add(k.Text)
                            If sNext.ToUpperInvariant() <> "FROM" Then o.Add("FROM")
                        Case "IDENTITY"
                            If lTable Then
                                ' The seed and increment in IDENTITY(seed, increment) are skipped,
                                ' so keys start at 1 and step by 1 whatever was declared. The
                                ' column's declared type also becomes INTEGER, unlike SQL Server,
                                ' which keeps the declared type and honours the seed and
                                ' increment.
                                o(o.Count - 1) = "INTEGER PRIMARY KEY AUTOINCREMENT"
                                lDropKey = True
                                If sNext = "(" Then i += 5
                            Else
                                o.Add(k.Text)
                            End If
                        Case "PRIMARY"
                            If lDropKey AndAlso sNext.ToUpperInvariant() = "KEY" Then
                                i += 1
                            Else
                                o.Add(k.Text)
                            End If
                        Case "CLUSTERED", "NONCLUSTERED"
                        Case Else
                            o.Add(Ident(k))
                    End Select
                Case TokKind.Symbol
                    If k.Text = "(" AndAlso i + 2 < n AndAlso aToks(i + 1).Upper = "MAX" AndAlso aToks(i + 2).Is_(")") Then
                        i += 2
                    ElseIf k.Text = "(" Then
                        nDepth += 1
                        If lTable AndAlso nDepth = 1 Then nColumnPos = 0
                        o.Add(k.Text)
                    ElseIf k.Text = ")" Then
                        If aLimits.ContainsKey(nDepth) Then
                            o.Add("LIMIT " & aLimits(nDepth))
                            aLimits.Remove(nDepth)
                        End If
                        nDepth -= 1
                        o.Add(k.Text)
                    Else
                        If lTable AndAlso nDepth = 1 AndAlso k.Text = "," Then
                            nColumnPos = 0
                            lDropKey = False
                        End If
                        o.Add(k.Text)
                    End If
                Case Else
                    o.Add(k.Text)
            End Select
            If lCollate AndAlso nDepth = 1 AndAlso Not (i + 1 < n AndAlso aToks(i + 1).Is_("(")) Then
                ' NOCASE folds only ASCII letters, so accented letters compare case-sensitively
                ' here, unlike SQL Server's case-insensitive collations.
                o.Add("COLLATE NOCASE")
                lCollate = False
            End If
            i += 1
        End While
        If aLimits.ContainsKey(0) Then o.Add("LIMIT " & aLimits(0))
        Return String.Join(" ", o)
    End Function

End Module

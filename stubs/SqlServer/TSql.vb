' Stand-in for SQL Server: T-SQL tokens and statements. A batch is split into statements by keyword
' at parenthesis depth 0 (';' also ends one); procedures and scalar functions keep their parameters.

Friend Enum TokKind
    Word
    Variable
    Str
    QuotedId
    Number
    Symbol
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String

    Public ReadOnly Property Upper As String
        Get
            Return If(Kind = TokKind.Word, Text.ToUpperInvariant(), "")
        End Get
    End Property

    Public Function Is_(sSymbol As String) As Boolean
        Return Kind = TokKind.Symbol AndAlso Text = sSymbol
    End Function
End Class

''' <summary>One statement; Kind says which fields it uses.</summary>
Friend Class Stmt
    ' SQL, IF, BLOCK, DECLARE, SET, OPTION, RETURN, RAISERROR, THROW, ROUTINE, DROPROUTINE
    Public Kind As String
    Public Toks As List(Of Tok)
    Public Name As String
    Public Body As New List(Of Stmt)
    Public Items As New List(Of List(Of Tok))
    Public Names As New List(Of String)
    Public Routine As Routine
End Class

Friend Class Param
    Public Name As String
    Public TypeName As String
    Public Size As Integer
    Public Precision As Integer = 18
    Public Scale As Integer
    Public IsOutput As Boolean
    Public DefaultToks As List(Of Tok)
End Class

Friend Class Routine
    Public Name As String
    Public IsFunction As Boolean
    Public Params As New List(Of Param)
    Public Body As List(Of Stmt)
    Public Expr As List(Of Tok)
End Class

Friend Class TSqlError
    Inherits Exception
    Public Number As Integer
    Public Cls As Byte = 16
    Public State As Byte = 1
    Public Terminated As Boolean

    Public Sub New(nNumber As Integer, sMessage As String, Optional nClass As Byte = 16, Optional lTerminated As Boolean = False)
        MyBase.New(sMessage)
        Number = nNumber
        Cls = nClass
        Terminated = lTerminated
    End Sub

    Public Shared Function Syntax(sNear As String) As TSqlError
        Return New TSqlError(102, "Incorrect syntax near '" & sNear & "'.", 15)
    End Function
End Class

Friend Module TSql

    Private ReadOnly StartWords As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "DECLARE", "SET", "IF", "ELSE",
        "BEGIN", "END", "RETURN", "RAISERROR", "THROW", "CREATE", "DROP", "ALTER", "WHILE", "EXEC", "EXECUTE", "PRINT", "TRUNCATE"}
    Private ReadOnly TwoCharSymbols As New HashSet(Of String) From {"<=", ">=", "<>", "!=", "!<", "!>", "||"}

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    Public Function Tokenize(sSql As String) As List(Of Tok)
        Dim aToks As New List(Of Tok)
        Dim n As Integer = sSql.Length
        Dim i As Integer = 0
        While i < n
            Dim c As Char = sSql(i)
            Dim cNext As Char = If(i + 1 < n, sSql(i + 1), ChrW(0))
            Dim j As Integer
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso cNext = "-"c Then
                j = sSql.IndexOf(vbLf, i)
                i = If(j < 0, n, j + 1)
                Continue While
            ElseIf c = "/"c AndAlso cNext = "*"c Then
                j = sSql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(j < 0, n, j + 2)
                Continue While
            End If
            Dim oTok As New Tok
            If (c = "N"c OrElse c = "n"c) AndAlso cNext = "'"c Then
                i += 1
                c = "'"c
            End If
            If c = "'"c Then
                j = i + 1
                While j < n
                    If sSql(j) = "'"c Then
                        If j + 1 < n AndAlso sSql(j + 1) = "'"c Then
                            j += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    j += 1
                End While
                If j >= n Then Throw New TSqlError(105, "Unclosed quotation mark after the character string '" & sSql.Substring(i + 1) & "'.", 15)
                oTok.Kind = TokKind.Str
                oTok.Text = sSql.Substring(i, j - i + 1)
                i = j + 1
            ElseIf c = "["c OrElse c = """"c Then
                Dim cClose As Char = If(c = "["c, "]"c, """"c)
                ' The identifier ends at the first closing bracket or quote, so an escaped ]] or
                ' "" inside it is not read as one character, as SQL Server reads it.
                j = sSql.IndexOf(cClose, i + 1)
                If j < 0 Then Throw TSqlError.Syntax(sSql.Substring(i))
                oTok.Kind = TokKind.QuotedId
                oTok.Text = sSql.Substring(i + 1, j - i - 1)
                i = j + 1
            ElseIf c = "@"c Then
                j = i + 1
                While j < n AndAlso (sSql(j) = "@"c OrElse IsWordChar(sSql(j)))
                    j += 1
                End While
                oTok.Kind = TokKind.Variable
                oTok.Text = sSql.Substring(i, j - i)
                i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(cNext)) Then
                j = i
                While j < n AndAlso (Char.IsDigit(sSql(j)) OrElse sSql(j) = "."c)
                    j += 1
                End While
                If j < n AndAlso (sSql(j) = "e"c OrElse sSql(j) = "E"c) Then
                    j += 1
                    If j < n AndAlso (sSql(j) = "+"c OrElse sSql(j) = "-"c) Then j += 1
                    While j < n AndAlso Char.IsDigit(sSql(j))
                        j += 1
                    End While
                End If
                oTok.Kind = TokKind.Number
                oTok.Text = sSql.Substring(i, j - i)
                i = j
            ElseIf IsWordChar(c) Then
                j = i
                While j < n AndAlso IsWordChar(sSql(j))
                    j += 1
                End While
                oTok.Kind = TokKind.Word
                oTok.Text = sSql.Substring(i, j - i)
                i = j
            Else
                oTok.Kind = TokKind.Symbol
                If i + 1 < n AndAlso TwoCharSymbols.Contains(sSql.Substring(i, 2)) Then
                    oTok.Text = sSql.Substring(i, 2)
                Else
                    oTok.Text = c.ToString()
                End If
                i += oTok.Text.Length
            End If
            aToks.Add(oTok)
        End While
        Return aToks
    End Function

    Public Function Parse(sSql As String) As List(Of Stmt)
        Return New Parser(Tokenize(sSql)).ParseBatch()
    End Function

    ''' <summary>Splits tokens at commas of parenthesis depth 0.</summary>
    Public Function SplitCommas(aToks As List(Of Tok)) As List(Of List(Of Tok))
        Dim aParts As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim nDepth As Integer = 0
        For Each k As Tok In aToks
            If k.Is_("(") Then nDepth += 1
            If k.Is_(")") Then nDepth -= 1
            If k.Is_(",") AndAlso nDepth = 0 Then
                aParts.Add(New List(Of Tok))
            Else
                aParts(aParts.Count - 1).Add(k)
            End If
        Next
        Return aParts
    End Function

    Private Class Parser
        Private ReadOnly t As List(Of Tok)
        Private p As Integer

        Public Sub New(aToks As List(Of Tok))
            t = aToks
        End Sub

        Private Function Word(Optional nAhead As Integer = 0) As String
            Return If(p + nAhead < t.Count, t(p + nAhead).Upper, "")
        End Function

        Private Sub SkipSemis()
            While p < t.Count AndAlso t(p).Is_(";")
                p += 1
            End While
        End Sub

        Public Function ParseBatch() As List(Of Stmt)
            Dim aStmts As New List(Of Stmt)
            Do
                SkipSemis()
                If p >= t.Count Then Exit Do
                aStmts.Add(ParseStmt())
            Loop
            Return aStmts
        End Function

        Private Function ParseStmt() As Stmt
            SkipSemis()
            If p >= t.Count Then Throw TSqlError.Syntax("end of batch")
            Dim oStmt As New Stmt
            Select Case Word()
                Case "BEGIN"
                    p += 1
                    ' BEGIN TRAN only yields an empty OPTION statement. A transaction name after
                    ' it is not consumed, and COMMIT or ROLLBACK fall to the syntax error below,
                    ' unlike SQL Server.
                    If Word() = "TRAN" OrElse Word() = "TRANSACTION" Then
                        p += 1
                        oStmt.Kind = "OPTION"
                        oStmt.Toks = New List(Of Tok)
                        Return oStmt
                    End If
                    oStmt.Kind = "BLOCK"
                    Do
                        SkipSemis()
                        If p >= t.Count Then Throw TSqlError.Syntax("end of batch")
                        If Word() = "END" Then
                            p += 1
                            Exit Do
                        End If
                        oStmt.Body.Add(ParseStmt())
                    Loop
                Case "IF"
                    p += 1
                    oStmt.Kind = "IF"
                    oStmt.Toks = CollectRest(New List(Of Tok), "IF")
                    oStmt.Body.Add(ParseStmt())
                    SkipSemis()
                    If Word() = "ELSE" Then
                        p += 1
                        oStmt.Body.Add(ParseStmt())
                    Else
                        oStmt.Body.Add(Nothing)
                    End If
                Case "DECLARE"
                    p += 1
                    oStmt.Kind = "DECLARE"
                    For Each aItem As List(Of Tok) In SplitCommas(CollectRest(New List(Of Tok), "DECLARE"))
                        oStmt.Names.Add(aItem(0).Text)
                        Dim nEq As Integer = aItem.FindIndex(Function(k) k.Is_("="))
                        oStmt.Items.Add(If(nEq < 0, Nothing, aItem.GetRange(nEq + 1, aItem.Count - nEq - 1)))
                    Next
                Case "SET"
                    p += 1
                    If p + 1 < t.Count AndAlso t(p).Kind = TokKind.Variable AndAlso t(p + 1).Is_("=") Then
                        oStmt.Kind = "SET"
                        oStmt.Name = t(p).Text
                        p += 2
                        oStmt.Toks = CollectRest(New List(Of Tok), "SET")
                    Else
                        oStmt.Kind = "OPTION"
                        oStmt.Toks = CollectRest(New List(Of Tok), "SET")
                    End If
                Case "PRINT"
                    p += 1
                    oStmt.Kind = "OPTION"
                    oStmt.Toks = CollectRest(New List(Of Tok), "PRINT")
                Case "RETURN"
                    p += 1
                    oStmt.Kind = "RETURN"
                    oStmt.Toks = CollectRest(New List(Of Tok), "RETURN")
                Case "RAISERROR", "THROW"
                    oStmt.Kind = Word()
                    p += 1
                    Dim aArgs As List(Of Tok) = CollectRest(New List(Of Tok), oStmt.Kind)
                    If aArgs.Count > 1 AndAlso aArgs(0).Is_("(") AndAlso aArgs(aArgs.Count - 1).Is_(")") Then
                        aArgs = aArgs.GetRange(1, aArgs.Count - 2)
                    End If
                    If aArgs.Count > 0 Then oStmt.Items = SplitCommas(aArgs)
                Case "CREATE", "ALTER"
                    If Word(1) = "PROC" OrElse Word(1) = "PROCEDURE" OrElse Word(1) = "FUNCTION" Then
                        oStmt.Kind = "ROUTINE"
                        oStmt.Routine = ParseRoutine()
                    Else
                        oStmt.Kind = "SQL"
                        oStmt.Toks = CollectRest(New List(Of Tok) From {t(p)}, "CREATE", 1)
                    End If
                Case "DROP"
                    If Word(1) = "PROC" OrElse Word(1) = "PROCEDURE" OrElse Word(1) = "FUNCTION" Then
                        oStmt.Kind = "DROPROUTINE"
                        p += 2
                        oStmt.Name = ReadName()
                    Else
                        oStmt.Kind = "SQL"
                        oStmt.Toks = CollectRest(New List(Of Tok) From {t(p)}, "DROP", 1)
                    End If
                Case "SELECT", "INSERT", "UPDATE", "DELETE", "TRUNCATE"
                    oStmt.Kind = "SQL"
                    oStmt.Toks = CollectRest(New List(Of Tok) From {t(p)}, Word(), 1)
                ' WHILE, EXEC, GOTO, COMMIT and other statements that SQL Server accepts raise
                ' error 102 here, as does any word not listed above.
                Case Else
                    Throw TSqlError.Syntax(t(p).Text)
            End Select
            Return oStmt
        End Function

        ''' <summary>
        ''' Adds tokens from p (after nSkip) until a statement keyword, ';' or the end, at parenthesis
        ''' and CASE depth 0. UPDATE keeps its SET, INSERT its SELECT, SELECT a SELECT after UNION.
        ''' </summary>
        Private Function CollectRest(aToks As List(Of Tok), sKind As String, Optional nSkip As Integer = 0) As List(Of Tok)
            p += nSkip
            Dim nDepth As Integer = 0
            Dim nCase As Integer = 0
            Dim lSet As Boolean = False
            Dim lSelect As Boolean = False
            Dim lValues As Boolean = False
            While p < t.Count
                Dim k As Tok = t(p)
                If k.Is_("(") Then nDepth += 1
                If k.Is_(")") Then nDepth -= 1
                If k.Is_(";") AndAlso nDepth = 0 Then Exit While
                Dim u As String = k.Upper
                If u = "CASE" Then
                    nCase += 1
                ElseIf u = "END" AndAlso nCase > 0 Then
                    nCase -= 1
                ElseIf nDepth = 0 AndAlso nCase = 0 AndAlso StartWords.Contains(u) Then
                    Dim sPrev As String = If(aToks.Count > 0, aToks(aToks.Count - 1).Upper, "")
                    Dim lPart As Boolean = False
                    If u = "SET" AndAlso sKind = "UPDATE" AndAlso Not lSet Then
                        lPart = True
                        lSet = True
                    ElseIf u = "SELECT" Then
                        lPart = sPrev = "UNION" OrElse sPrev = "ALL" OrElse sPrev = "EXCEPT" OrElse sPrev = "INTERSECT" OrElse
                                (sKind = "INSERT" AndAlso Not lValues AndAlso Not lSelect) OrElse (sKind = "CREATE" AndAlso sPrev = "AS")
                        lSelect = True
                    End If
                    If Not lPart Then Exit While
                End If
                If u = "VALUES" Then lValues = True
                aToks.Add(k)
                p += 1
            End While
            Return aToks
        End Function

        ''' <summary>Reads a name such as dbo.x or [dbo].[x] and returns its last part.</summary>
        Private Function ReadName() As String
            ' Only the last part is kept, so schema and database qualifiers are dropped and dbo.x
            ' and s.x name the same routine, which SQL Server keeps apart.
            Dim sName As String = t(p).Text
            p += 1
            While p + 1 < t.Count AndAlso t(p).Is_(".")
                sName = t(p + 1).Text
                p += 2
            End While
            Return sName
        End Function

        ''' <summary>CREATE PROCEDURE name @p type [= default] [OUTPUT], ... AS body, or a scalar function.</summary>
        Private Function ParseRoutine() As Routine
            Dim oRoutine As New Routine With {.IsFunction = Word(1) = "FUNCTION"}
            p += 2
            oRoutine.Name = ReadName()
            Dim aHead As New List(Of Tok)
            Dim nDepth As Integer = 0
            While p < t.Count AndAlso Not (nDepth = 0 AndAlso (Word() = "AS" OrElse Word() = "RETURNS"))
                If t(p).Is_("(") Then nDepth += 1
                If t(p).Is_(")") Then nDepth -= 1
                aHead.Add(t(p))
                p += 1
            End While
            If aHead.Count > 1 AndAlso aHead(0).Is_("(") AndAlso aHead(aHead.Count - 1).Is_(")") Then aHead = aHead.GetRange(1, aHead.Count - 2)
            If aHead.Count > 0 Then
                For Each aItem As List(Of Tok) In SplitCommas(aHead)
                    oRoutine.Params.Add(ParseParam(aItem))
                Next
            End If
            If Word() = "RETURNS" Then
                While p < t.Count AndAlso Word() <> "AS"
                    p += 1
                End While
            End If
            p += 1
            Dim aBody As List(Of Tok) = t.GetRange(p, t.Count - p)
            p = t.Count
            If oRoutine.IsFunction Then
                If aBody.Count > 0 AndAlso aBody(0).Upper = "BEGIN" Then aBody = aBody.GetRange(1, aBody.Count - 2)
                ' Only a body of RETURN expr, optionally inside BEGIN END, is read. SQL Server
                ' also accepts scalar function bodies with DECLARE, SET and other statements
                ' before the RETURN.
                If aBody.Count = 0 OrElse aBody(0).Upper <> "RETURN" Then Throw New TSqlError(102, "A scalar function here is BEGIN RETURN (expr) END.", 15)
                oRoutine.Expr = aBody.GetRange(1, aBody.Count - 1)
                oRoutine.Expr.RemoveAll(Function(k) k.Is_(";"))
            Else
                oRoutine.Body = New Parser(aBody).ParseBatch()
            End If
            Return oRoutine
        End Function

        Private Shared Function ParseParam(aItem As List(Of Tok)) As Param
            Dim oParam As New Param With {.Name = aItem(0).Text}
            Dim i As Integer = 1
            If i < aItem.Count AndAlso aItem(i).Upper = "AS" Then i += 1
            oParam.TypeName = aItem(i).Text.ToLowerInvariant()
            i += 1
            oParam.Size = If(oParam.TypeName.Contains("char") OrElse oParam.TypeName.Contains("binary"), 1, 0)
            If i < aItem.Count AndAlso aItem(i).Is_("(") Then
                If aItem(i + 1).Upper = "MAX" Then
                    oParam.Size = -1
                Else
                    oParam.Size = CInt(aItem(i + 1).Text)
                    oParam.Precision = oParam.Size
                    oParam.Scale = 0
                    If aItem(i + 2).Is_(",") Then oParam.Scale = CInt(aItem(i + 3).Text)
                End If
                While Not aItem(i).Is_(")")
                    i += 1
                End While
                i += 1
            End If
            While i < aItem.Count
                Dim u As String = aItem(i).Upper
                If aItem(i).Is_("=") Then
                    oParam.DefaultToks = New List(Of Tok)
                    i += 1
                    While i < aItem.Count AndAlso Not {"OUT", "OUTPUT", "READONLY"}.Contains(aItem(i).Upper)
                        oParam.DefaultToks.Add(aItem(i))
                        i += 1
                    End While
                    Continue While
                End If
                If u = "OUT" OrElse u = "OUTPUT" Then oParam.IsOutput = True
                i += 1
            End While
            Return oParam
        End Function
    End Class

End Module

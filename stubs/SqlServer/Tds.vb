' Stand-in for SQL Server: the TDS 7.4 tokens it writes and the parameter values it reads.
' Little-endian everywhere but the packet header; text columns go out as nvarchar(max) and binary
' ones as varbinary(max), both as PLP, so any size fits.

''' <summary>A parameter's TYPE_INFO as the client sent it, kept to send its value back.</summary>
Friend Class TypeInfo
    Public Code As Byte
    Public Length As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Raw As Byte()

    Public ReadOnly Property IsChar As Boolean
        Get
            Return Code = &HA7 OrElse Code = &HAF OrElse Code = &HE7 OrElse Code = &HEF
        End Get
    End Property

    Public ReadOnly Property IsBinary As Boolean
        Get
            Return Code = &HA5 OrElse Code = &HAD
        End Get
    End Property

    Public ReadOnly Property IsUnicode As Boolean
        Get
            Return Code = &HE7 OrElse Code = &HEF
        End Get
    End Property

    Public ReadOnly Property IsPlp As Boolean
        Get
            Return (IsChar OrElse IsBinary) AndAlso Length = &HFFFF
        End Get
    End Property
End Class

Friend Module TdsTypes
    ''' <summary>
    ''' Every nvarchar(max) column goes out with this one fixed collation, not the database or
    ''' column collation that SQL Server would send.
    ''' </summary>
    Public ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public ReadOnly Base As New Date(1900, 1, 1)

    Public Function Ansi() As Encoding
        Return Encoding.GetEncoding(1252)
    End Function

    Public Function ToDate(v As Object) As Object
        Dim d As Date
        ' Only strings are parsed. Text that does not parse, and a value of any other type, gives
        ' NULL here, where SQL Server raises a conversion error on text it cannot read as a date.
        If TypeOf v Is String AndAlso Date.TryParse(CStr(v), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return DBNull.Value
    End Function

    Public Function ToText(v As Object) As String
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(CType(v, Byte()))
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Public Function ToNumber(v As Object) As Object
        If TypeOf v Is Long OrElse TypeOf v Is Double Then Return v
        Dim d As Double
        ' Text that is not a number gives NULL here instead of the conversion error that SQL
        ' Server raises.
        If Double.TryParse(ToText(v), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return DBNull.Value
    End Function
End Module

Friend Class TdsReader
    Private ReadOnly b As Byte()
    Public Pos As Integer

    Public Sub New(aBytes As Byte(), Optional nPos As Integer = 0)
        b = aBytes
        Pos = nPos
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= b.Length
        End Get
    End Property

    Public Function U8() As Byte
        Pos += 1
        Return b(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(b, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(b, Pos - 4)
    End Function

    Public Function U32() As UInteger
        Pos += 4
        Return BitConverter.ToUInt32(b, Pos - 4)
    End Function

    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(b, Pos - 8)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim a(n - 1) As Byte
        Array.Copy(b, Pos, a, 0, n)
        Pos += n
        Return a
    End Function

    Public Function BVarChar() As String
        Return Encoding.Unicode.GetString(Bytes(U8() * 2))
    End Function

    Public Function TypeInfo() As TypeInfo
        Dim nStart As Integer = Pos
        Dim ti As New TypeInfo With {.Code = U8()}
        Select Case ti.Code
            Case &H26, &H68, &H6D, &H6E, &H6F : ti.Length = U8()
            Case &H28
            Case &H6A, &H6C
                ti.Length = U8()
                ti.Precision = U8()
                ti.Scale = U8()
            Case &HA7, &HAF, &HE7, &HEF
                ti.Length = U16()
                ' The five collation bytes are skipped, so varchar values are always decoded with
                ' code page 1252 (Ansi), while SQL Server takes the code page from the collation
                ' the client sent.
                Bytes(5)
            Case &HA5, &HAD : ti.Length = U16()
            ' Types not listed, such as datetime2, time, uniqueidentifier or the legacy text
            ' types, stop the request with error 8016 here, where SQL Server accepts them.
            Case Else : Throw New TSqlError(8016, "The stand-in does not read the TDS type 0x" & ti.Code.ToString("X2") & ".")
        End Select
        ti.Raw = b.Skip(nStart).Take(Pos - nStart).ToArray()
        Return ti
    End Function

    ''' <summary>A parameter value, normalised as SQLite keeps it (Long, Double, String, Byte(), DBNull).</summary>
    Public Function Value(ti As TypeInfo) As Object
        If ti.IsChar OrElse ti.IsBinary Then
            Dim aData As Byte()
            If ti.IsPlp Then
                Dim nTotal As Long = I64()
                If nTotal = -1 Then Return DBNull.Value
                Dim oStm As New MemoryStream
                Do
                    Dim nChunk As Integer = CInt(U32())
                    If nChunk = 0 Then Exit Do
                    oStm.Write(Bytes(nChunk), 0, nChunk)
                Loop
                aData = oStm.ToArray()
            Else
                Dim nLen As Integer = U16()
                If nLen = &HFFFF Then Return DBNull.Value
                aData = Bytes(nLen)
            End If
            If ti.IsBinary Then Return aData
            Return If(ti.IsUnicode, Encoding.Unicode, Ansi()).GetString(aData)
        End If
        Dim nLength As Integer = U8()
        If nLength = 0 Then Return DBNull.Value
        Select Case ti.Code
            Case &H26
                Select Case nLength
                    Case 1 : Return CLng(U8())
                    Case 2 : Return CLng(BitConverter.ToInt16(Bytes(2), 0))
                    Case 4 : Return CLng(I32())
                    Case Else : Return I64()
                End Select
            Case &H68 : Return If(U8() <> 0, 1L, 0L)
            Case &H6D : Return If(nLength = 4, CDbl(BitConverter.ToSingle(Bytes(4), 0)), BitConverter.ToDouble(Bytes(8), 0))
            Case &H6E
                If nLength = 4 Then Return I32() / 10000.0
                Dim nHigh As Long = I32()
                Return ((nHigh << 32) Or U32()) / 10000.0
            Case &H6F
                Dim d As Date
                If nLength = 4 Then
                    d = Base.AddDays(U16()).AddMinutes(U16())
                Else
                    d = Base.AddDays(I32()).AddMilliseconds(Math.Round(U32() / 0.3))
                End If
                Return d.ToString(Engine.DateFormat, CultureInfo.InvariantCulture)
            Case &H28
                Dim a As Byte() = Bytes(3)
                Return New Date(1, 1, 1).AddDays(a(0) Or (CInt(a(1)) << 8) Or (CInt(a(2)) << 16)).ToString(Engine.DateFormat, CultureInfo.InvariantCulture)
            Case &H6A, &H6C
                Dim nSign As Byte = U8()
                Dim a As Byte() = Bytes(nLength - 1)
                Dim aInts(3) As Integer
                For i As Integer = 0 To Math.Min(a.Length, 12) \ 4 - 1
                    aInts(i) = BitConverter.ToInt32(a, i * 4)
                Next
                ' The value comes back as a Double and at most 12 magnitude bytes are read, so
                ' decimals beyond about 15 significant digits lose precision, where SQL Server
                ' keeps up to 38 digits exactly.
                Return CDbl(New Decimal(aInts(0), aInts(1), aInts(2), nSign = 0, ti.Scale))
        End Select
        Return DBNull.Value
    End Function
End Class

Friend Class TdsWriter
    Private ReadOnly m As New MemoryStream
    Public HadError As Boolean
    Public InProc As Boolean

    Public Sub U8(v As Integer)
        m.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        Raw(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub

    Public Sub Raw(a As Byte())
        m.Write(a, 0, a.Length)
    End Sub

    Public Sub BVarChar(s As String)
        U8(s.Length)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarChar(s As String)
        U16(s.Length)
        Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Function ToArray() As Byte()
        Return m.ToArray()
    End Function

    ''' <summary>A token with a ushort length: the body is written by fill.</summary>
    Public Sub Token(nToken As Byte, fill As Action(Of TdsWriter))
        Dim oBody As New TdsWriter
        fill(oBody)
        Dim a As Byte() = oBody.ToArray()
        U8(nToken)
        U16(a.Length)
        Raw(a)
    End Sub

    Public Sub EnvChange(nType As Byte, sNew As String, sOld As String)
        Token(&HE3, Sub(w)
                        w.U8(nType)
                        w.BVarChar(sNew)
                        w.BVarChar(sOld)
                    End Sub)
    End Sub

    ''' <summary>
    ''' DONE in a batch, DONEINPROC inside an RPC; status 0x01 more, 0x02 error, 0x10 count. The client
    ''' adds the count to the rows affected when the command is not a SELECT (0xC1).
    ''' </summary>
    Public Sub WriteDone(nStatus As Integer, nCount As Long, Optional nToken As Byte = 0, Optional nCommand As Integer = &HC1)
        If nToken = 0 Then nToken = If(InProc, CByte(&HFF), CByte(&HFD))
        U8(nToken)
        U16(nStatus Or If(HadError AndAlso (nStatus And 1) = 0, 2, 0))
        U16(nCommand)
        I64(nCount)
    End Sub

    Public Sub WriteError(nNumber As Integer, nState As Byte, nClass As Byte, sMessage As String, sServer As String, sProc As String, nLine As Integer, Optional lInfo As Boolean = False)
        If Not lInfo Then HadError = True
        Token(If(lInfo, CByte(&HAB), CByte(&HAA)), Sub(w)
                                                       w.I32(nNumber)
                                                       w.U8(nState)
                                                       w.U8(If(lInfo, 0, nClass))
                                                       w.UsVarChar(sMessage)
                                                       w.BVarChar(sServer)
                                                       w.BVarChar(sProc)
                                                       w.I32(nLine)
                                                   End Sub)
    End Sub

    Public Sub WriteResult(oRs As ResultSet)
        U8(&H81)
        U16(oRs.Names.Count)
        For i As Integer = 0 To oRs.Names.Count - 1
            I32(0)
            U16(1)
            Select Case oRs.Types(i)
                Case ColType.Int : Raw({&H26, 4})
                Case ColType.SmallInt : Raw({&H26, 2})
                Case ColType.BigInt : Raw({&H26, 8})
                Case ColType.Bit : Raw({&H68, 1})
                Case ColType.Float : Raw({&H6D, 8})
                Case ColType.DateTime : Raw({&H6F, 8})
                Case ColType.NText
                    Raw({&HE7, &HFF, &HFF})
                    Raw(TdsTypes.Collation)
                Case ColType.Binary : Raw({&HA5, &HFF, &HFF})
            End Select
            BVarChar(oRs.Names(i))
        Next
        For Each aRow As Object() In oRs.Rows
            U8(&HD1)
            For i As Integer = 0 To aRow.Length - 1
                ColumnValue(oRs.Types(i), aRow(i))
            Next
        Next
    End Sub

    Private Sub ColumnValue(nType As ColType, v As Object)
        If Not IsDBNull(v) Then
            Select Case nType
                Case ColType.Int, ColType.SmallInt, ColType.BigInt, ColType.Bit, ColType.Float : v = TdsTypes.ToNumber(v)
                Case ColType.DateTime : v = TdsTypes.ToDate(v)
            End Select
        End If
        Select Case nType
            Case ColType.Int : IntN(4, v)
            Case ColType.SmallInt : IntN(2, v)
            Case ColType.BigInt : IntN(8, v)
            Case ColType.Bit : IntN(1, If(IsDBNull(v), v, If(CDbl(v) <> 0, 1L, 0L)))
            Case ColType.Float
                If IsDBNull(v) Then
                    U8(0)
                Else
                    U8(8)
                    Raw(BitConverter.GetBytes(CDbl(v)))
                End If
            Case ColType.DateTime : DateTimeN(8, v)
            Case ColType.NText : Plp(If(IsDBNull(v), Nothing, Encoding.Unicode.GetBytes(TdsTypes.ToText(v))))
            Case ColType.Binary : Plp(If(IsDBNull(v), Nothing, If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(TdsTypes.ToText(v)))))
        End Select
    End Sub

    Private Sub IntN(nLength As Integer, v As Object)
        If IsDBNull(v) Then
            U8(0)
        Else
            U8(nLength)
            Raw(BitConverter.GetBytes(CLng(Math.Truncate(CDbl(v)))).Take(nLength).ToArray())
        End If
    End Sub

    Private Sub DateTimeN(nLength As Integer, v As Object)
        If IsDBNull(v) Then
            U8(0)
            Return
        End If
        Dim d As Date = CDate(v)
        U8(nLength)
        If nLength = 4 Then
            U16(CInt((d.Date - TdsTypes.Base).TotalDays))
            U16(CInt(d.TimeOfDay.TotalMinutes))
        Else
            I32(CInt((d.Date - TdsTypes.Base).TotalDays))
            I32(CInt(Math.Min(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3), 25919999)))
        End If
    End Sub

    Private Sub Plp(a As Byte())
        If a Is Nothing Then
            I64(-1)
            Return
        End If
        I64(a.Length)
        If a.Length > 0 Then
            I32(a.Length)
            Raw(a)
        End If
        I32(0)
    End Sub

    Public Sub WriteReturnStatus(nValue As Integer)
        U8(&H79)
        I32(nValue)
    End Sub

    ''' <summary>RETURNVALUE of a by-reference parameter, in the TYPE_INFO the client sent for it.</summary>
    Public Sub WriteReturnValue(nOrdinal As Integer, sName As String, ti As TypeInfo, v As Object)
        U8(&HAC)
        U16(nOrdinal)
        BVarChar(sName)
        U8(1)
        I32(0)
        U16(0)
        Raw(ti.Raw)
        If ti.IsChar OrElse ti.IsBinary Then
            Dim a As Byte() = Nothing
            If Not IsDBNull(v) Then
                If ti.IsBinary Then
                    a = If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(TdsTypes.ToText(v)))
                Else
                    Dim s As String = TdsTypes.ToText(v)
                    Dim nChars As Integer = If(ti.IsUnicode, ti.Length \ 2, ti.Length)
                    If Not ti.IsPlp AndAlso s.Length > nChars Then s = s.Substring(0, nChars)
                    If ti.Code = &HAF OrElse ti.Code = &HEF Then s = s.PadRight(nChars)
                    a = If(ti.IsUnicode, Encoding.Unicode, TdsTypes.Ansi()).GetBytes(s)
                End If
            End If
            If ti.IsPlp Then
                Plp(a)
            ElseIf a Is Nothing Then
                U16(&HFFFF)
            Else
                U16(a.Length)
                Raw(a)
            End If
            Return
        End If
        If Not IsDBNull(v) Then v = If(ti.Code = &H6F OrElse ti.Code = &H28, TdsTypes.ToDate(v), TdsTypes.ToNumber(v))
        If IsDBNull(v) Then
            U8(0)
            Return
        End If
        Select Case ti.Code
            Case &H26 : IntN(ti.Length, v)
            Case &H68 : IntN(1, If(CDbl(v) <> 0, 1L, 0L))
            Case &H6D
                U8(ti.Length)
                Raw(If(ti.Length = 4, BitConverter.GetBytes(CSng(v)), BitConverter.GetBytes(CDbl(v))))
            Case &H6E
                Dim nMoney As Long = CLng(Math.Round(CDbl(v) * 10000))
                U8(ti.Length)
                If ti.Length = 4 Then
                    I32(CInt(nMoney))
                Else
                    I32(CInt(nMoney >> 32))
                    I32(CInt(nMoney And &HFFFFFFFFL))
                End If
            Case &H6F : DateTimeN(ti.Length, v)
            Case &H28
                Dim nDays As Integer = CInt((CDate(v).Date - New Date(1, 1, 1)).TotalDays)
                U8(3)
                Raw(BitConverter.GetBytes(nDays).Take(3).ToArray())
            Case &H6A, &H6C
                ' Math.Round on a Decimal rounds halves to even, so 2.5 into scale 0 gives 2 here,
                ' while SQL Server rounds decimal conversions half away from zero and gives 3.
                Dim nValue As Decimal = Math.Round(CDec(v), ti.Scale)
                Dim aBits As Integer() = Decimal.GetBits(nValue)
                Dim nMagnitude As New Numerics.BigInteger(New Decimal(aBits(0), aBits(1), aBits(2), False, 0))
                nMagnitude *= Numerics.BigInteger.Pow(10, ti.Scale - ((aBits(3) >> 16) And &HFF))
                Dim nBytes As Integer = If(ti.Precision <= 9, 4, If(ti.Precision <= 19, 8, If(ti.Precision <= 28, 12, 16)))
                Dim aMagnitude(nBytes - 1) As Byte
                Dim aRaw As Byte() = nMagnitude.ToByteArray()
                Array.Copy(aRaw, aMagnitude, Math.Min(aRaw.Length, nBytes))
                U8(nBytes + 1)
                U8(If(nValue < 0, 0, 1))
                Raw(aMagnitude)
        End Select
    End Sub
End Class

''' <summary>
''' Converts the Object read from a DataRow or a parameter. DBNull and Nothing give the type's
''' empty value ("", 0, False, Nothing, " "c or 0); any other value is converted.
''' </summary>
Public Module Conversores

    Private Function EsNulo(ByVal oValor As Object) As Boolean
        Return oValor Is Nothing OrElse IsDBNull(oValor)
    End Function

    Public Function NStr(ByVal oValor As Object) As String
        Return If(EsNulo(oValor), "", CStr(oValor))
    End Function

    Public Function NInt(ByVal oValor As Object) As Integer
        Return If(EsNulo(oValor), 0, CInt(oValor))
    End Function

    Public Function NBool(ByVal oValor As Object) As Boolean
        Return If(EsNulo(oValor), False, CBool(oValor))
    End Function

    Public Function NBytes(ByVal oValor As Object) As Byte()
        Return If(EsNulo(oValor), Nothing, CType(oValor, Byte()))
    End Function

    Public Function NChar(ByVal oValor As Object) As Char
        Return If(EsNulo(oValor), " "c, CChar(oValor))
    End Function

    Public Function NByte(ByVal oValor As Object) As Byte
        Return If(EsNulo(oValor), CByte(0), CByte(oValor))
    End Function

End Module

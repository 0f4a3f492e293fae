''' <summary>
''' Enumerations of the grid and hazard files.
''' </summary>
Public Module Enumeraciones

    ''' <summary>
    ''' Type of the values stored in a grid file. Float and Float_4 are the same 4-byte single.
    ''' </summary>
    Public Enum TipoVariable As Integer
        Float_4 = 4
        Float = 4
    End Enum

    ''' <summary>
    ''' Type of hazard of an AME file (written as Int16 in its header).
    ''' </summary>
    Public Enum TipoAmenaza As Short
        Vacia = 0
        InundacionCota = 1
    End Enum

    Public Enum TipoInterpolacion
        BiLineal = 1
        BSpline = 2
    End Enum

    Public Enum TipoDeAreasUrbanas As Byte
        SinDefinir = 0
        Suburbana = 1
        Urbana = 2
        Rural = 3
        ConstruccionAlta = 4
    End Enum

    ''' <summary>
    ''' Bytes that one value of type tv takes in a grid file.
    ''' </summary>
    Public Function TamañoEnBytes(ByVal tv As TipoVariable) As Integer
        Select Case tv
            Case TipoVariable.Float_4
                Return 4
            Case Else
                Throw New ArgumentException("Unknown variable type " & CInt(tv))
        End Select
    End Function
End Module

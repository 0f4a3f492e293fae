'===========================================================================
'                            Estructuras usadas
'===========================================================================
#Region "Estructura DatosElipsoide"

''' <summary>
''' Five public Double fields in one Friend structure, so assigning it copies all five values.
''' </summary>
Friend Structure DatosElipsoide

    Public a As Double
    Public b As Double
    Public c As Double
    Public e1 As Double
    Public e2 As Double

End Structure

#End Region

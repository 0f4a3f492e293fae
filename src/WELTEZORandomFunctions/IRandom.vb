''' <summary>
''' Splits a distribution's contract into general members (mean, standard deviation) and particular
''' ones (bounds, moments, CDF and inverse), which IRandom joins for VariableAleatoria's shared
''' helpers.
''' </summary>
<CLSCompliant(True)> _
Public Interface IRandomGeneral
    ReadOnly Property MiClase() As String
    ReadOnly Property Media() As Double
    ReadOnly Property DesviacionEstandar() As Double
End Interface
<CLSCompliant(True)> _
Public Interface IRandomParticular
    ReadOnly Property Xmin() As Double
    ReadOnly Property Xmax() As Double
    ''' <summary>
    ''' Shared SacaDosConcentraciones passes Momento1 to 3 to DosConc as raw moments.
    ''' </summary>
    ReadOnly Property Momento1() As Double
    ReadOnly Property Momento2() As Double
    ReadOnly Property Momento3() As Double
    ''' <summary>
    ''' DistribucionInversaGeneral reads this as a non-exceedance probability.
    ''' </summary>
    Function Distribucion(ByVal x As Double) As Double
    Function DistribucionInversa(ByVal prob As Double) As Double
    ReadOnly Property MiNombre() As String
End Interface
''' <summary>
''' A distribution as VariableAleatoria uses it: the general and the particular members together.
''' </summary>
<CLSCompliant(True)> _
Public Interface IRandom
    Inherits IRandomGeneral, IRandomParticular
End Interface

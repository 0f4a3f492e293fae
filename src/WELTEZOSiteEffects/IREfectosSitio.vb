''' <summary>
''' Site effects at one place: the amplification for a period, a base acceleration level and a
''' quake type (0 for the mean of all types).
''' </summary>
<CLSCompliant(True)> _
Public Interface IREfectosSitio
    Function GetAmplitude(Optional ByVal JPeriodo As Integer = 1, Optional ByVal nivelAceleracion As Double = 0, Optional ByVal TipoSismo As Integer = 0) As Double
End Interface

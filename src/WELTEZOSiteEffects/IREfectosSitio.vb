''' <summary>
''' Site effects at one place: the amplification for a period, a base acceleration level and a
''' quake type (0 for the mean of all types).
''' </summary>
<CLSCompliant(True)> _
Public Interface IREfectosSitio
    Function GetAmplitude(Optional ByVal JPeriodo As Integer = 1, Optional ByVal nivelAceleracion As Double = 0, Optional ByVal TipoSismo As Integer = 0) As Double
End Interface

''' <summary>
''' A grid of site effects read from files that share a base name.
''' </summary>
<CLSCompliant(True)> _
Public Interface IMallaEfectosSitio
    ''' <summary>Reads the files; returns the error messages, empty on success.</summary>
    Function OpenRead(ByVal archivoBase As String) As ArrayList
    Sub Close()
    Function GetSiteEffectsFromGrid(ByVal punto As PointType, ByVal parametros() As Double) As IREfectosSitio
    ReadOnly Property MyGridHeader() As GridHeader
    ReadOnly Property PeriodoDeSitio(ByVal posicion As PointType) As Double
End Interface

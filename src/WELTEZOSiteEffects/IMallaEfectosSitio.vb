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

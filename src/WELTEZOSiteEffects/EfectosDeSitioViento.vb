''' <summary>
''' Crea un objeto de amplificaciones de sitio de tamaño fijo 
''' correspondiente al factor de exposición calculado en la malla
''' de factores de exposición (WELTEZOTopoC).
''' </summary>
''' <remarks>Únicamente le crea la FT horizontal accesible mediante la
''' propiedad 09/09/2014 vemos que no es suficiente, ya que es necesario un factor
''' método para sacar la frecuencia y la ventana</remarks>
<CLSCompliant(True)> _
Public Class EfectosDeSitioViento
    Implements IREfectosSitio

    ''' <summary>
    ''' A single value serves every period, acceleration level and base type, so GetAmplitude
    ''' ignores its arguments.
    ''' </summary>
    Private mvarAmplificacion As Double

    ''' <summary>
    ''' EH must not be Nothing. Only the amplification value is copied.
    ''' </summary>
    Public Sub Iguala(ByVal EH As EfectosDeSitioViento)
        mvarAmplificacion = EH.mvarAmplificacion
    End Sub
    Public Sub New(ByVal amplificacion As Double)
        mvarAmplificacion = amplificacion
    End Sub
    Public Function GetAmplitude(Optional ByVal JPeriodo As Integer = 1, Optional ByVal nivelAceleracion As Double = 0, Optional ByVal TipoBase As Integer = 0) As Double _
        Implements IREfectosSitio.GetAmplitude
        Return mvarAmplificacion
    End Function
End Class

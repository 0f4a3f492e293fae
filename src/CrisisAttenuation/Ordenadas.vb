Namespace Attenuation
    ''' <summary>
    ''' Intensity levels at which hazard is computed: NA levels spaced evenly in logarithm from
    ''' the first to the last, both included.
    ''' </summary>
    Public Class Ordenadas
        ''' <summary>
        ''' Number of levels, shared by every instance.
        ''' </summary>
        Private Shared mvarNA As Integer = 1
        Private mvarPrimero As Double = 1
        Private mvarUltimo As Double = 1
        Private mvarFactor As Double = 1

        ''' <summary>
        ''' Sets the range of levels. factor multiplies every level (1 leaves them as given);
        ''' unidades only names their units and takes no part in the levels.
        ''' </summary>
        Public Sub Llena(ByVal primero As Double, ByVal ultimo As Double, ByVal factor As Double, ByVal unidades As String)
            mvarPrimero = primero
            mvarUltimo = ultimo
            mvarFactor = factor
        End Sub

        Public Shared Sub SetNA(ByVal n As Integer)
            mvarNA = n
        End Sub

        ''' <summary>
        ''' Level k, k = 1..NA.
        ''' </summary>
        Public Function IntensityLevel(ByVal k As Integer) As Double
            If mvarNA <= 1 Then Return mvarPrimero * mvarFactor
            Return mvarPrimero * (mvarUltimo / mvarPrimero) ^ ((k - 1) / (mvarNA - 1)) * mvarFactor
        End Function
    End Class
End Namespace

''' <summary>
''' Base class for the distributions. Media and DesviacionEstandar cast the instance to IRandom and
''' derive the mean and standard deviation from its first two raw moments, so each subclass must
''' implement IRandom.
''' </summary>
<CLSCompliant(True)> _
Public Class GenRandom : Implements IRandomGeneral

    Public ReadOnly Property MiClase() As String Implements IRandomGeneral.MiClase
        Get
            MiClase = ToString()
        End Get
    End Property

    Public ReadOnly Property Media() As Double Implements IRandomGeneral.Media
        Get
            Dim esto As IRandom = Me
            Return esto.Momento1
        End Get
    End Property

    Public ReadOnly Property DesviacionEstandar() As Double Implements IRandomGeneral.DesviacionEstandar
        Get
            Dim esto As IRandom = Me
            Return Math.Sqrt(esto.Momento2 - esto.Momento1 ^ 2)
        End Get
    End Property
End Class

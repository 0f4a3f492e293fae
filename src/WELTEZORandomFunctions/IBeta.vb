''' <summary>
''' Models a beta distribution on [0, 1] with shape parameters A and B, giving its first three raw
''' moments, its cumulative distribution and a numeric inverse. Each moment is built from the one
''' before it, so Momento3 calls Momento2, which calls Momento1. GenRandom turns the first two
''' moments into the mean and standard deviation.
''' </summary>
Public Class IBeta : Inherits GenRandom : Implements IRandom

    Private mvarA As Double
    Private mvarB As Double

    Public Sub New(ByVal A As Double, ByVal B As Double)
        mvarA = A
        mvarB = B
    End Sub

    Public Shared Function NewBetaFromMoments(ByVal Media As Double, ByVal Sigma As Double) As IBeta
        Dim A As Double = 0
        Dim B As Double = 0

        ObtenerAyBdeBeta(Media, Sigma, A, B)

        NewBetaFromMoments = New IBeta(A, B)
    End Function


    Public ReadOnly Property Momento1() As Double Implements IRandom.Momento1
        Get
            ' With A = 2 and B = 3 the mean is 2 / 5 = 0.4.
            Momento1 = mvarA / (mvarA + mvarB)
        End Get
    End Property

    Public ReadOnly Property Momento2() As Double Implements IRandom.Momento2
        Get
            ' E[X²] = mean × (A + 1) / (A + B + 1); for A = 2, B = 3 that is 0.4 × 3 / 6 = 0.2,
            ' giving a standard deviation of √(0.2 − 0.16) = 0.2.
            Momento2 = Momento1() * (1 + mvarA) / (mvarA + mvarB + 1)
        End Get
    End Property

    Public ReadOnly Property Momento3() As Double Implements IRandom.Momento3
        Get
            Momento3 = Momento2() * (2 + mvarA) / (mvarA + mvarB + 2)
        End Get
    End Property

    Public Function Distribucion(ByVal x As Double) As Double Implements IRandom.Distribucion
        ' Values at or beyond the edges of the support are answered directly, so BetaAcumulada
        ' only sees x strictly inside (0, 1).
        If x <= 0 Then Return 0
        If x >= 1 Then Return 1
        Return BetaAcumulada(mvarA, mvarB, x)
    End Function

    Public ReadOnly Property A() As Double
        Get
            Return mvarA
        End Get
    End Property

    Public ReadOnly Property B() As Double
        Get
            Return mvarB
        End Get
    End Property

    Public ReadOnly Property MiNombre() As String Implements IRandom.MiNombre
        Get
            Return "Beta"
        End Get
    End Property

    Public Function DistribucionInversa(ByVal prob As Double) As Double Implements IRandom.DistribucionInversa
        Return VariableAleatoria.DistribucionInversaGeneral(Me, prob)
    End Function

    Public ReadOnly Property Xmax() As Double Implements IRandom.Xmax
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Xmin() As Double Implements IRandom.Xmin
        Get
            Return 0
        End Get
    End Property

End Class

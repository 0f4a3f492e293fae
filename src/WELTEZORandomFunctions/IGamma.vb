''' <summary>
''' Models a gamma distribution with shape a and rate r, optionally truncated to [Xmin, Xmax]. The
''' constructor evaluates GammaAcumulada at r·Xmin and r·Xmax for shapes a through a + 3 and stores
''' the results. Distribucion rescales the cumulative value by the shape-a pair. Each Momento k
''' multiplies the untruncated raw moment a(a+1)…/r^k by the ratio of the shape a + k difference to
''' the shape-a difference. With no truncation the stored values stay 0 and 1, so every ratio is 1.
''' </summary>
Public Class IGamma : Inherits GenRandom : Implements IRandom

    Private mvarR As Double = 1
    Private mvarA As Double = 1
    Private mvarXmax As Double = Double.PositiveInfinity
    Private mvarXmin As Double = 0
    Private mvarTruncadaIzquierda As Boolean = False
    Private mvarTruncadaDerecha As Boolean = False
    Private mvarPmin0 As Double = 0
    Private mvarPmin1 As Double = 0
    Private mvarPmin2 As Double = 0
    Private mvarPmin3 As Double = 0
    Private mvarPmax0 As Double = 1
    Private mvarPmax1 As Double = 1
    Private mvarPmax2 As Double = 1
    Private mvarPmax3 As Double = 1

    Public Sub New(ByVal a As Double, ByVal r As Double, Optional ByVal Xmin As Double = 0, Optional ByVal Xmax As Double = Double.PositiveInfinity)
        Dim PTrunc0 As Double
        Dim PTrunc1 As Double
        If Xmax = Xmin Then Throw New InvalidCastException("Xmax y Xmin tienen que ser diferentes")
        If a <= 0 Then Throw New InvalidCastException("a tiene que ser positiva")
        If r <= 0 Then Throw New InvalidCastException("r tiene que ser positiva")
        ' Bounds are clamped to be non-negative and then ordered, so swapped bounds are accepted:
        ' Xmin = 5, Xmax = 2 yields the range [2, 5].
        Xmin = Math.Max(Xmin, 0)
        Xmax = Math.Max(Xmax, 0)

        mvarA = a
        mvarR = r
        mvarXmax = Math.Max(Xmax, Xmin)
        mvarXmin = Math.Min(Xmax, Xmin)

        mvarTruncadaIzquierda = False
        ' A zero lower bound means no left truncation, which leaves the Pmin values at 0.
        If mvarXmin <> 0 Then
            mvarTruncadaIzquierda = True
            PTrunc0 = r * mvarXmin
            mvarPmin0 = GammaAcumulada(PTrunc0, a)
            mvarPmin1 = GammaAcumulada(PTrunc0, a + 1)
            mvarPmin2 = GammaAcumulada(PTrunc0, a + 2)
            mvarPmin3 = GammaAcumulada(PTrunc0, a + 3)
        End If

        If mvarXmax <> Double.PositiveInfinity Then
            mvarTruncadaDerecha = True
            PTrunc1 = r * mvarXmax
            mvarPmax0 = GammaAcumulada(PTrunc1, a)
            mvarPmax1 = GammaAcumulada(PTrunc1, a + 1)
            mvarPmax2 = GammaAcumulada(PTrunc1, a + 2)
            mvarPmax3 = GammaAcumulada(PTrunc1, a + 3)
        End If
    End Sub

    Public Function GetNewGammaFromMoments(ByVal Media As Double, ByVal Sigma As Double) As IGamma
        Dim r As Double
        Dim a As Double
        If Sigma <= 0 Then Throw New InvalidCastException("Sigma tiene que ser positiva")
        If Media <= 0 Then Throw New InvalidCastException("La media tiene que ser positiva")
        ' Solves mean = a / r and variance = a / r² for a and r: mean 4 and Sigma 2 give a = 4, r
        ' = 1. It is an instance method, but it reads none of the instance's fields.
        a = (Media / Sigma) ^ 2
        r = Media / Sigma ^ 2
        GetNewGammaFromMoments = New IGamma(a, r, 0, Double.PositiveInfinity)
    End Function

    Public Function Distribucion(ByVal x As Double) As Double Implements IRandom.Distribucion
        Dim acum As Double
        Dim Result As Double
        Dim Ac As Double
        If x <= mvarXmin Then Return 0
        If x >= mvarXmax Then Return 1
        Ac = mvarR * x
        acum = GammaAcumulada(Ac, mvarA)
        If (mvarTruncadaIzquierda Or mvarTruncadaDerecha) = False Then Return acum

        ' Rescales the cumulative value into the truncated range and clamps it to [0, 1] against
        ' rounding; with Pmin0 = 0.2 and Pmax0 = 0.7, a raw value of 0.45 maps to 0.5.
        Result = (acum - mvarPmin0) / (mvarPmax0 - mvarPmin0)
        Result = Math.Max(0, Result)
        Result = Math.Min(1, Result)
        Return Result
    End Function

    Public Function DistribucionInversa(ByVal prob As Double) As Double Implements IRandom.DistribucionInversa
        Return VariableAleatoria.DistribucionInversaGeneral(Me, prob)
    End Function

    Public ReadOnly Property MiNombre() As String Implements IRandom.MiNombre
        Get
            Return "Gamma"
        End Get
    End Property

    Public ReadOnly Property Momento1() As Double Implements IRandom.Momento1
        Get
            ' Untruncated, both ratios are 1 and this is a / r; a = 4, r = 1 gives 4.
            Return mvarA / mvarR * (mvarPmax1 - mvarPmin1) / (mvarPmax0 - mvarPmin0)
        End Get
    End Property

    Public ReadOnly Property Momento2() As Double Implements IRandom.Momento2
        Get
            Return (mvarA * (mvarA + 1)) / (mvarR ^ 2) * (mvarPmax2 - mvarPmin2) / (mvarPmax0 - mvarPmin0)
        End Get
    End Property

    Public ReadOnly Property Momento3() As Double Implements IRandom.Momento3
        Get
            Return (mvarA * (mvarA + 1) * (mvarA + 2)) / (mvarR ^ 3) * (mvarPmax3 - mvarPmin3) / (mvarPmax0 - mvarPmin0)
        End Get
    End Property

    Public ReadOnly Property Xmax() As Double Implements IRandom.Xmax
        Get
            Return mvarXmax
        End Get
    End Property

    Public ReadOnly Property Xmin() As Double Implements IRandom.Xmin
        Get
            Return mvarXmin
        End Get
    End Property
End Class

Public Class IStudent3
    Inherits GenRandom
    Implements IRandom
    Dim mvarMu As Double = 0
    Dim mvarBeta As Double = 1
    Dim mvarK As Double = 5
    Dim mvarXmin As Double = Double.NegativeInfinity
    Dim mvarXmax As Double = Double.PositiveInfinity

    ''' <summary>
    ''' Set by the constructor when the matching bound is finite; when both stay False, Distribucion
    ''' returns the untruncated probability without rescaling.
    ''' </summary>
    Dim mvarTruncadaIzquierda As Boolean = False
    Dim mvarTruncadaDerecha As Boolean = False

    ''' <summary>
    ''' Per bound, index 0 is the untruncated cumulative probability and 1 to 3 are partial terms of
    ''' the first three central moments. The defaults (0 and 1 for probability, 0 and Alpha2 for the
    ''' second term, 0 elsewhere) are the values for an open bound, so the Momento properties give
    ''' untruncated moments then.
    ''' </summary>
    Dim mvarPmin0 As Double = 0
    Dim mvarPmax0 As Double = 1
    Dim mvarPmin1 As Double = 0
    Dim mvarPmax1 As Double = 0
    Dim mvarPmin2 As Double = 0
    ''' <summary>
    ''' The constructor recomputes this with the given Beta and K; the initializer only uses the
    ''' defaults 1 and 5.
    ''' </summary>
    Dim mvarPmax2 As Double = Math.Pow(mvarBeta, 2) / (2 * mvarK - 3)
    Dim mvarPmin3 As Double = 0
    Dim mvarPmax3 As Double = 0

    Sub New(ByVal Mu As Double, ByVal Beta As Double, ByVal K As Double, Optional ByVal Xmin As Double = Double.NegativeInfinity, Optional ByVal Xmax As Double = Double.PositiveInfinity)
        MyBase.New()
        ' Equal bounds are rejected; reversed bounds are accepted and reordered below with Max and
        ' Min.
        If Xmax = Xmin Then Throw New InvalidCastException("Xmax y Xmin tienen que ser diferentes")
        If Beta <= 0 Then Throw New InvalidCastException("Sigma tiene que ser positiva")

        mvarMu = Mu
        mvarBeta = Beta
        mvarK = K
        mvarPmax2 = Math.Pow(mvarBeta, 2) / (2 * mvarK - 3)

        mvarXmax = Math.Max(Xmax, Xmin)
        mvarXmin = Math.Min(Xmax, Xmin)

        Dim Alpha0 As Double
        Dim Alpha2 As Double
        Dim Alpha3 As Double

        Dim Z As Double
        Dim U As Double

        ' Alpha2 = Beta²/(2K − 3) is the untruncated variance term that NewStudentFromMoments
        ' inverts; Alpha0 and Alpha3 scale U^(K−1) taken at a bound to give the first and third
        ' partial terms.
        Alpha0 = -mvarBeta * Math.Exp(VariableAleatoria.GAMMLN(mvarK - 1) - VariableAleatoria.GAMMLN(K - 0.5)) / 2 / Math.Sqrt(3.141592653589793)
        Alpha2 = Math.Pow(mvarBeta, 2) / (2 * mvarK - 3)
        Alpha3 = -Math.Pow(mvarBeta, 3) * Math.Exp(VariableAleatoria.GAMMLN(mvarK - 2) - VariableAleatoria.GAMMLN(K - 0.5)) / 2 / Math.Sqrt(3.141592653589793)

        If mvarXmin <> Double.NegativeInfinity Then
            mvarTruncadaIzquierda = True
            Z = (mvarXmin - Mu) / mvarBeta
            U = 1 / (1 + Z * Z)
            mvarPmin1 = Alpha0 * U ^ (mvarK - 1)
            mvarPmin3 = Alpha3 * (1 + Z * Z * (mvarK - 1)) * U ^ (mvarK - 1)
            ' Z ≤ 0 uses the lower half 0.5·I_U; above the centre the symmetric complement 1 −
            ' 0.5·I_U applies, so Pmin0 rises from 0 towards 1 as Xmin grows.
            If Z <= 0 Then
                mvarPmin0 = 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 0.5, 0.5, U)
                mvarPmin2 = Alpha2 * 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 1.5, 1.5, U)
            Else
                mvarPmin0 = 1 - 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 0.5, 0.5, U)
                mvarPmin2 = Alpha2 * (1 - 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 1.5, 1.5, U))
            End If
        End If

        If mvarXmax <> Double.PositiveInfinity Then
            mvarTruncadaDerecha = True
            Z = (mvarXmax - Mu) / mvarBeta
            U = 1 / (1 + Z * Z)
            mvarPmax1 = Alpha0 * U ^ (mvarK - 1)
            mvarPmax3 = Alpha3 * (1 + Z * Z * (mvarK - 1)) * U ^ (mvarK - 1)
            If Z <= 0 Then
                mvarPmax0 = 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 0.5, 0.5, U)
                mvarPmax2 = Alpha2 * 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 1.5, 1.5, U)
            Else
                mvarPmax0 = 1 - 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 0.5, 0.5, U)
                mvarPmax2 = Alpha2 * (1 - 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 1.5, 1.5, U))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Beta = Sigma·sqrt(2K − 3) makes Alpha2 equal Sigma²; e.g. Sigma = 1, K = 5 gives Beta =
    ''' sqrt(7) ≈ 2.646. The result is untruncated, centred on Media.
    ''' </summary>
    Shared Function NewStudentFromMoments(ByVal Media As Double, ByVal Sigma As Double, ByVal K As Double) As IStudent3
        Dim Beta As Double = Sigma * Math.Sqrt(2 * K - 3)
        Return New IStudent3(Media, Beta, K)
    End Function

    Function Distribucion(ByVal x As Double) As Double Implements IRandomParticular.Distribucion
        Dim U As Double
        Dim Z As Double
        Dim Probresultado As Double
        If x <= mvarXmin Then
            Return 0
        ElseIf x >= mvarXmax Then
            Return 1
        Else
            Z = (x - mvarMu) / mvarBeta
            U = 1 / (1 + Z * Z)
            Probresultado = 0
            If Z < 0 Then
                Probresultado = 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 0.5, 0.5, U)
            Else
                Probresultado = 1 - 0.5 * VariableAleatoria.BetaAcumulada(mvarK - 0.5, 0.5, U)
            End If

            Dim alfa0 As Double
            If Not mvarTruncadaIzquierda And Not mvarTruncadaDerecha Then
                Return Probresultado
            Else
                ' Truncated case: (F − Pmin0)/(Pmax0 − Pmin0), clamped into [0, 1].
                alfa0 = (Probresultado - mvarPmin0) / (mvarPmax0 - mvarPmin0)
                alfa0 = Math.Max(0, alfa0)
                alfa0 = Math.Min(1, alfa0)
                Return alfa0
            End If
        End If
    End Function

    Function DistribucionInversa(ByVal prob As Double) As Double Implements IRandomParticular.DistribucionInversa
        ' The general routine brackets and interpolates using this class's Distribucion, so
        ' truncation is honoured through it.
        Return VariableAleatoria.DistribucionInversaGeneral(Me, prob)
    End Function

    Public ReadOnly Property MiNombre() As String Implements IRandomParticular.MiNombre
        Get
            MiNombre = "Student3"
        End Get
    End Property

    Public ReadOnly Property Momento1() As Double Implements IRandomParticular.Momento1
        Get
            Dim Probesp1 As Double
            ' With no truncation Pmax1 = Pmin1 = 0 and the mean is Mu.
            Probesp1 = (mvarPmax1 - mvarPmin1) / (mvarPmax0 - mvarPmin0)
            Momento1 = mvarMu + Probesp1
        End Get
    End Property

    Public ReadOnly Property Momento2() As Double Implements IRandomParticular.Momento2
        Get
            Dim Probesp2 As Double
            Probesp2 = (mvarPmax2 - mvarPmin2) / (mvarPmax0 - mvarPmin0)
            ' Expands E[X²] = E[(X − Mu)²] + 2·Mu·E[X] − Mu². Untruncated example: Mu = 2, Beta =
            ' sqrt(7), K = 5 gives Alpha2 = 1 and Momento2 = 1 + 4 = 5.
            Momento2 = Probesp2 - mvarMu * mvarMu + 2 * mvarMu * Me.Momento1
        End Get
    End Property

    Public ReadOnly Property Momento3() As Double Implements IRandomParticular.Momento3
        Get
            Dim Probesp3 As Double
            Probesp3 = (mvarPmax3 - mvarPmin3) / (mvarPmax0 - mvarPmin0)
            ' Expands E[X³] = E[(X − Mu)³] + 3Mu·E[X²] − 3Mu²·E[X] + Mu³; for the same example the
            ' central term is 0, giving 30 − 24 + 8 = 14.
            Momento3 = Probesp3 + 3 * mvarMu * Me.Momento2 - 3 * mvarMu * mvarMu * Me.Momento1 + mvarMu ^ 3
        End Get
    End Property

    ReadOnly Property Xmax() As Double Implements IRandomParticular.Xmax
        Get
            Return mvarXmax
        End Get
    End Property

    ReadOnly Property Xmin() As Double Implements IRandomParticular.Xmin
        Get
            Return mvarXmin
        End Get
    End Property
End Class

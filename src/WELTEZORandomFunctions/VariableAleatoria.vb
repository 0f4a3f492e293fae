' Describes a random variable by a type, a centre, a dispersion, an optional truncation interval
' and a mixture weight, and holds the shared numerical routines that distribution classes call.
' For Normal, LogNormal, Gamma and Beta types, ProbNoExSinTruncar turns the parameters into a
' cumulative probability, ProbNoEx rescales it into [Xmin, Xmax] when Truncada is set, and
' InverseCDF inverts it by false-position search. SacaDosConcentraciones computes the first three
' raw moments and DosConc replaces the variable by two weighted points matching them. GAMMLN,
' BetaAcumulada, GammaAcumulada, FNorAc and FNorInv are also used by IRandom implementations such
' as IStudent3, and DistribucionInversaGeneral inverts any IRandom.
Imports System.Math

<Serializable()> _
<CLSCompliant(True)> _
Public Structure VariableAleatoria
    ''' <summary>
    ''' Meaning depends on Tipo: for Normal, Gamma and Beta these are mean and standard deviation;
    ''' for LogNormal, Central scales exp(Dispersion·z), Dispersion being the spread of the
    ''' logarithm.
    ''' </summary>
    Public Central As Double
    Public Dispersion As Double
    Public Xmin As Double
    Public Xmax As Double
    ''' <summary>
    ''' Mixture probability used by CombinaMedia.
    ''' </summary>
    Public Peso As Double
    Public Tipo As TipoDistribucion
    ''' <summary>
    ''' When True, ProbNoEx and InverseCDF work on [Xmin, Xmax], so both bounds must be finite for
    ''' InverseCDF's interpolation.
    ''' </summary>
    Public Truncada As Boolean

    Public Sub New(ByVal Tipo As TipoDistribucion)
        'Inicializa la variable aleatoria a cero
        Llena(0, 0, 0, 0, 0, Tipo, False)
    End Sub

    Public Sub Llena(ByVal newMedia As Double, _
            ByVal newSigma As Double, ByVal newXmin As Double, _
            ByVal newXmax As Double, ByVal newPeso As Double, _
            ByVal newtipo As TipoDistribucion, ByVal newTruncada As Boolean)
        Central = newMedia
        Dispersion = newSigma
        Xmin = newXmin
        Xmax = newXmax
        Peso = newPeso
        Tipo = newtipo
        Truncada = newTruncada
    End Sub

    ''' <summary>
    ''' False position between Xmin (probability 0) and Xmax (probability 1) until the truncated
    ''' probability is within 1e-5 of prob. Example: Normal 0, 1 truncated to [−1, 1] and prob 0.5
    ''' give a first Xc = −1 + 2·0.5 = 0, whose probability is 0.5, so the loop ends at once.
    ''' </summary>
    Function InverseCDF(ByVal prob As Double) As Double
        Dim Xa As Double
        Dim Xb As Double
        Dim Xc As Double

        Dim Pa As Double
        Dim Pb As Double
        Dim Pc As Double

        Dim Epsilon As Double = 0.00001


        If Not Truncada Then Return UntruncatedInverseCDF(prob)

        Xa = Xmin  'Valor de xi para el que la probabilidad es cero
        Pa = 0
        Xb = Xmax  'Valor de xi para el que es 1
        Pb = 1

        'Esto se repite hasta que se cumpla que Math.Abs(Pc - prob) <= Epsilon
        Do
            ' Linear interpolation of the bracket; Pa < prob < Pb is kept because each new point
            ' replaces the end on its own side of prob.
            Xc = Xa + (Xb - Xa) / (Pb - Pa) * (prob - Pa)
            Pc = Me.ProbNoEx(Xc)

            If Math.Abs(Pc - prob) <= Epsilon Then Exit Do
            If Pc < prob Then
                Xa = Xc
                Pa = Pc
            Else
                Xb = Xc
                Pb = Pc
            End If
        Loop
        Return Xc
    End Function

    ''' <summary>
    ''' Normal and LogNormal use the closed form with FNorInv; Beta and Gamma are searched
    ''' numerically with a looser 1e-4 tolerance.
    ''' </summary>
    Private Function UntruncatedInverseCDF(ByVal prob As Double) As Double
        Dim Xa As Double
        Dim Xb As Double
        Dim Xc As Double

        Dim Pa As Double
        Dim Pb As Double
        Dim Pc As Double

        Dim x As Double

        Dim Epsilon As Double = 0.0001

        Select Case Tipo
            Case TipoDistribucion.Normal
                x = FNorInv(prob)
                Return Central + Dispersion * x
            Case TipoDistribucion.LogNormal
                x = FNorInv(prob)
                ' Consistent with ProbNoExSinTruncar, which uses ln(x/Central)/Dispersion as the
                ' standard normal argument.
                Return Exp(x * Dispersion) * Central
            Case TipoDistribucion.Beta, TipoDistribucion.Gamma
                Xa = 0  'Valor de xi para el que la probabilidad es cero
                Pa = 0
                ' The Gamma bracket treats Central+10·Dispersion as having probability 1, moved out
                ' by 10·Dispersion while its probability falls short of prob by more than Epsilon.
                Xb = IIf(Tipo = TipoDistribucion.Beta, 1, Central + 10 * Dispersion)  'Valor de xi para el que es 1
                Pb = 1
                Do While Tipo = TipoDistribucion.Gamma And Me.ProbNoEx(Xb) < prob - Epsilon
                    Xb += 10 * Dispersion
                Loop

                'Esto se repite hasta que se cumpla que Math.Abs(Pc - prob) <= Epsilon
                Do
                    ' Same false-position search as InverseCDF, on [0, 1] for Beta or the extended
                    ' Gamma bracket.
                    Xc = Xa + (Xb - Xa) / (Pb - Pa) * (prob - Pa)
                    Pc = Me.ProbNoEx(Xc)

                    If Math.Abs(Pc - prob) <= Epsilon Then Exit Do
                    If Pc < prob Then
                        Xa = Xc
                        Pa = Pc
                    Else
                        Xb = Xc
                        Pb = Pc
                    End If
                Loop
                Return Xc
        End Select
    End Function

    Function ProbEx(ByVal x As Double) As Double
        ' Exceedance probability, the complement of ProbNoEx.
        Return 1 - Me.ProbNoEx(x)
    End Function

    ''' <summary>
    ''' Truncated probability (F(x) − F(Xmin))/(F(Xmax) − F(Xmin)). Example: Normal 0, 1 truncated
    ''' to [0, +∞) at x = 1 gives (0.8413 − 0.5)/(1 − 0.5) ≈ 0.683.
    ''' </summary>
    Function ProbNoEx(ByVal x As Double) As Double
        Dim tmp As Double

        Dim Probresultado As Double
        Dim PNEmin As Double
        Dim PNEmax As Double

        Probresultado = Me.ProbNoExSinTruncar(x)

        If Not Truncada Then Return Probresultado

        If x <= Xmin Then
            Return 0
        ElseIf x >= Xmax Then
            Return 1
        Else
            PNEmin = Me.ProbNoExSinTruncar(Xmin)
            PNEmax = Me.ProbNoExSinTruncar(Xmax)
            ' A reversed interval throws; an interval holding no probability returns 0 for every
            ' interior x.
            If PNEmax < PNEmin Then
                Throw New InvalidCastException("Pmax<=Pmin when computing truncated probabilities")
            ElseIf PNEmax > PNEmin Then
                tmp = Probresultado - PNEmin
                tmp /= (PNEmax - PNEmin)
                Return tmp
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a 1-based array of two concentrations whose first three raw moments match the
    ''' variable's. Zero Dispersion gives all weight on Central.
    ''' </summary>
    Public Function SacaDosConcentraciones() As ProbabilityConcentration()
        Dim Resultado As ProbabilityConcentration()
        Dim M1 As Double
        Dim M2 As Double
        Dim M3 As Double

        Dim mualnx As Double
        Dim siglnx As Double

        'En las variables log-normales se saca la S de la variable normal asociada
        Dim alfa As Double
        Dim beta As Double

        Dim t2 As Double

        If Dispersion = 0 Then
            ReDim Resultado(2)
            Resultado(1).Value = Central
            Resultado(2).Value = Central
            Resultado(1).Weight = 1
            Resultado(2).Weight = 0
            Return Resultado
        End If
        Select Case Tipo
            Case TipoDistribucion.LogNormal
                If Central <= 0 Then
                    ReDim Resultado(2)
                    Resultado(1).Value = 0
                    Resultado(2).Value = 0
                    Resultado(1).Weight = 1
                    Resultado(2).Weight = 0
                    Return Resultado
                End If
                'USA MOMENTOS DE LA VARIABLE NORMAL ASOCIADA
                mualnx = Central
                ' siglnx holds the variance of the logarithm, and E[X^n] =
                ' Central^n·exp(n²·siglnx/2) gives the factors 1/2, 2 and 4.5.
                siglnx = Dispersion ^ 2

                M1 = mualnx * Exp(siglnx / 2)
                M2 = mualnx * mualnx * Exp(2 * siglnx)
                M3 = mualnx * mualnx * mualnx * Exp(4.5 * siglnx)

            Case TipoDistribucion.Gamma
                ' t2 is the shape (mean/sd)² and beta the rate shape/mean. Example: Central 2,
                ' Dispersion 1 give shape 4, rate 2, M2 = 2·5/2 = 5 (4 + 1) and M3 = 5·6/2 = 15.
                t2 = (Central / Dispersion) ^ 2
                beta = t2 / Central
                M1 = Central
                M2 = M1 * (t2 + 1) / beta
                M3 = M2 * (t2 + 2) / beta
            Case TipoDistribucion.Normal
                ' Zero Dispersion was handled above, so this else branch only sees a negative
                ' value.
                If Dispersion > 0 Then
                    M1 = Central
                    M2 = Central ^ 2 + Dispersion ^ 2
                    M3 = Central ^ 3 + 3 * Central * Dispersion ^ 2
                Else
                    ReDim Resultado(2)
                    Resultado(1) = New ProbabilityConcentration
                    Resultado(2) = New ProbabilityConcentration
                    Resultado(1).Value = Central
                    Resultado(2).Value = Central
                    Resultado(1).Weight = 1
                    Resultado(2).Weight = 0
                    Return Resultado
                End If
            Case TipoDistribucion.Beta
                ObtenerAyBdeBeta(Central, Dispersion, alfa, beta)
                M1 = Central
                M2 = Central ^ 2 + Dispersion ^ 2
                'de la webpage wikipedia, tabla de distribuciones
                'mean	alpha / (alpha + beta)
                'variance	(alpha·beta) / ((alpha + beta)^2(alpha + beta + 1))
                M3 = M2 * (2 + alfa) / (2 + alfa + beta)
            Case Else
                Throw New Exception("Random variable is not of an implemented type. Concentrations cannot be computed")
        End Select
        Return DosConc(M1, M2, M3)
    End Function

    ''' <summary>
    ''' Fills ProbCad(0..n) with Poisson probabilities of mean lambda·T, building i! and
    ''' (lambda·T)^i step by step instead of calling factorials. Example: lambda 1, T 2, n 2 give
    ''' 0.1353, 0.2707, 0.2707. The array is 0-based, unlike the concentration arrays.
    ''' </summary>
    Shared Function ProbPoisson(ByVal n As Integer, ByVal lambda As Double, ByVal T As Double) As Double()
        'CALCULA LAS PROBABILIDADES DE QUE LA VARIABLE ALEATORIA DE POISSON
        'QUE OCURRAN N ACONTECIMIENTOS
        '
        'N Numero de veces máximo que ocurre el acontecimiento
        'lambda Frecuencia media del acontecimiento
        '(Es decir, lambda * T es la media del acontecimiento periodo de retorno)
        'T Periodo temporal durante el cual se mira la probabilidad
        'ProbCad matriz de tamaño n+1 donde va la probabilidad
        '
        'Xi vale cero, no ocurre el acontecimiento
        'Xi vale 1 sólo ocurre una vez.....
        Dim ProbCad() As Double
        Dim i As Integer

        Dim Acumulador As Double

        Dim u As Double
        Dim ProbVacio As Double
        Dim MediaPoisson As Double

        ReDim ProbCad(n)

        u = 1
        Acumulador = 1

        'Calculo el valor inicial
        'u almacena (lambda*T)^i
        'Acumulador almacena el valor de i!

        MediaPoisson = lambda * T
        ProbVacio = Exp(-MediaPoisson)

        For i = 0 To n
            ProbCad(i) = ProbVacio * u / Acumulador
            u *= MediaPoisson
            Acumulador *= i + 1
        Next i

        Return ProbCad

    End Function

    ''' <summary>
    ''' Regularized lower incomplete gamma P(a, x); the series serves x &lt; a + 1, otherwise the
    ''' complement of the continued fraction. Negative x or non-positive a return 0.
    ''' </summary>
    Shared Function GammaAcumulada(ByVal x As Double, ByVal a As Double) As Double
        If x < 0 Or a <= 0 Then
            GammaAcumulada = 0
        ElseIf x < a + 1 Then
            'Utiliza la representación de la Serie
            GammaAcumulada = GamSer(a, x)
        Else
            'Utiliza la representación de la función en fracciones continuas
            'y calcula su complementario
            GammaAcumulada = 1 - GammContFrac(a, x)
        End If
    End Function

    ''' <summary>
    ''' Works on the smaller tail s and flips the sign for P &gt; 0.5, so one rational approximation
    ''' serves both halves; P = 0.5 lands near 0.
    ''' </summary>
    Shared Function FNorInv(ByVal P As Double) As Double
        Dim s As Double
        Dim t As Double

        If P <= 0.5 Then
            s = P
        Else
            s = 1 - P
        End If
        t = Math.Sqrt(Log(1 / s / s))
        t = t - (2.515517 + 0.802853 * t + 0.010328 * t * t) / _
        (1 + 1.432788 * t + 0.189269 * t * t + 0.001308 * t * t * t)

        If P <= 0.5 Then
            Return -t
        Else
            Return t
        End If
    End Function
    ''' <summary>
    ''' Standard normal cumulative probability from a polynomial in U = 1/(1 + c·|Arg|), giving the
    ''' lower tail for negative Arg and its complement otherwise. Arg is ByRef but not assigned.
    ''' </summary>
    Shared Function FNorAc(ByRef Arg As Double) As Double
        Dim U As Double
        Dim U2 As Double
        Dim U3 As Double


        U = 1 / (1 + 0.2316419 * Math.Abs(Arg))
        U2 = U * U
        U3 = U2 * U
        FNorAc = U * 0.31938153 + U2 * (-0.356563782) + U3 * 1.781477937 + _
        U2 * U2 * (-1.821255978) + U2 * U3 * 1.330274429
        FNorAc = 0.3989423 * Math.Exp(-(0.5 * Arg * Arg)) * FNorAc
        Select Case Arg
            Case Is >= 0
                Return 1 - FNorAc
            Case Else
                Return FNorAc
        End Select
    End Function

    ''' <summary>
    ''' Regularized incomplete beta I_x(a, b): bt is the x^a·(1 − x)^b/B(a, b) factor, and the
    ''' continued fraction is applied on the side where it converges, using I_x(a, b) = 1 −
    ''' I_{1−x}(b, a) above (a + 1)/(a + b + 2). Values outside (0, 1) clamp to 0 or 1.
    ''' </summary>
    Shared Function BetaAcumulada(ByVal a As Double, ByVal b As Double, ByVal x As Double) As Double
        Dim bt As Double

        If x >= 1 Then
            BetaAcumulada = 1
        ElseIf x <= 0 Then
            BetaAcumulada = 0
        Else
            bt = Math.Exp(GAMMLN(a + b) - GAMMLN(a) - GAMMLN(b) + a * Log(x) + b * Log(1 - x))
            If x < (a + 1) / (a + b + 2) Then
                BetaAcumulada = bt * BetaCF(a, b, x) / a
            Else
                BetaAcumulada = 1 - bt * BetaCF(b, a, 1 - x) / b
            End If
        End If
    End Function

    ''' <summary>
    ''' Approximates the logarithm of the gamma function, as BetaAcumulada relies on when it forms
    ''' the beta-function factor; cof is 1-based, leaving element 0 unused.
    ''' </summary>
    Shared Function GAMMLN(ByVal XX As Double) As Double
        Dim cof(6) As Double
        Dim j As Integer

        Dim X As Double
        Dim Tmp As Double
        Dim Ser As Double

        cof(1) = 76.18009173
        cof(2) = -86.50532033
        cof(3) = 24.01409822
        cof(4) = -1.231739516
        cof(5) = 0.00120858003
        cof(6) = -0.00000536382


        X = XX - 1
        Tmp = X + 5.5
        Tmp = (X + 0.5) * Log(Tmp) - Tmp
        Ser = 1
        For j = 1 To 6
            X = X + 1
            Ser = Ser + cof(j) / X
        Next j

        Return Tmp + Log(2.50662827465 * Ser)
    End Function

    ''' <summary>
    ''' Method-of-moments beta parameters from mean E and deviation Sdv. Example: E = 0.5, Sdv = 0.1
    ''' give C = 0.04, A = 0.48/0.04 = 12, B = 12, whose variance 144/(576·25) is 0.01.
    ''' </summary>
    Shared Sub ObtenerAyBdeBeta(ByVal E As Double, ByVal Sdv As Double, _
    ByRef A As Double, ByRef B As Double)
        Dim C As Double
        C = (Sdv / E) ^ 2
        A = (1 - E - E * C) / C
        B = A * (1 - E) / E
    End Sub

    ''' <summary>
    ''' Only Central and Dispersion of the result are set; P is 1-based and the Peso values act as
    ''' probabilities. The absolute value keeps the square root's argument nonnegative.
    ''' </summary>
    Shared Function CombinaMedia(ByVal P() As VariableAleatoria) As VariableAleatoria
        'calcula media y desviacion de una variable que sea 
        'la mezcla de P(1)%(v1)+p(2)%(v2)+...donde %=probabilidad.
        '
        'Se supone que v1....vnf son variables aleatorias independientes
        '
        'Resultado.Central = media de la Variable mezcla
        'Resultado.Dispersion = desviacion tipica de la variable mezcla
        Dim Resultado As VariableAleatoria

        Dim Suma1 As Double
        Dim Suma2 As Double
        Dim Suma3 As Double
        Dim i As Integer
        Dim N As Integer

        N = UBound(P)
        Suma1 = 0
        Suma2 = 0
        Suma3 = 0
        For i = 1 To N
            Suma1 += P(i).Central * P(i).Peso
            Suma3 += P(i).Dispersion * P(i).Dispersion * P(i).Peso
            Suma2 += P(i).Central ^ 2 * P(i).Peso
        Next i

        Resultado.Central = Suma1
        Resultado.Dispersion = Math.Sqrt(Suma3 + Math.Abs(Suma2 - Suma1 ^ 2))

        Return Resultado

    End Function

    Shared Function SacaDosConcentraciones(ByVal Rv As IRandom) As ProbabilityConcentration()
        Dim M1 As Double
        Dim M2 As Double
        Dim M3 As Double

        ' A zero or negative deviation yields one point at Momento1 with weight 1, like DosConc
        ' does for zero variance.
        If Rv.DesviacionEstandar > 0 Then
            M1 = Rv.Momento1
            M2 = Rv.Momento2
            M3 = Rv.Momento3
            Return DosConc(M1, M2, M3)
        Else
            Dim p(2) As ProbabilityConcentration
            p(1) = New ProbabilityConcentration
            p(2) = New ProbabilityConcentration
            p(1).Value = Rv.Momento1
            p(2).Value = 0
            p(1).Weight = 1
            p(2).Weight = 0
            Return p
        End If
    End Function


    ''' <summary>
    ''' Returns Xmax for prob ≥ 1 and Xmin for prob ≤ 0. Otherwise it starts at Media + sign(prob −
    ''' 0.5)·sqrt(1/(1 − prob))·sd, e.g. prob 0.9 starts 3.16 deviations above the mean and prob 0.5
    ''' at the mean.
    ''' </summary>
    Shared Function DistribucionInversaGeneral(ByVal randomVar As IRandom, ByVal prob As Double) As Double
        Const DeltaX As Double = 0.5   'Distancia entre puntos inicial
        Dim FMaximo As Double
        Const Epsilon As Double = 0.0001
        Dim ExtremoIzquierdo As Double
        Dim ExtremoDerecho As Double
        Dim ParametroCentral As Double
        Dim Parametrodispersion As Double
        Dim Parametro As Double
        Dim Intento As Double
        Dim ProbAlcanzada As Double
        Dim mediEnIntervalo As Double
        Dim Fa As Double
        Dim Fb As Double
        Dim Fc As Double
        Dim EFrac As Double

        If prob >= 1 Then
            '   ESTO SIGNIFICA QUE LA PROBABILIDAD NO ES NO EXCEDENCIA
            '   SINO EXCEDENCIA, LA PROBABILIDAD DEBERIA SER MAYOR QUE MEDIA
            Return randomVar.Xmax
        ElseIf prob <= 0 Then
            Return randomVar.Xmin
        End If

        Parametrodispersion = randomVar.DesviacionEstandar
        ParametroCentral = randomVar.Media

        Parametro = Math.Sqrt(1 / (1 - prob))
        Parametro = Parametro * Math.Sign(prob - 0.5)

        Intento = ParametroCentral + Parametro * Parametrodispersion

        ProbAlcanzada = 0

        ' Steps left by half a deviation until the probability is at most prob, giving the left
        ' end.
        Do
            ProbAlcanzada = randomVar.Distribucion(Intento)
            If ProbAlcanzada <= prob Then Exit Do
            Intento = Intento - DeltaX * Parametrodispersion
        Loop

        ExtremoIzquierdo = Intento
        Fa = ProbAlcanzada

        ' Starts one step right of the left end and moves right until the probability reaches
        ' prob, giving the right end.
        Intento = Intento + DeltaX * Parametrodispersion   'Intento tiene que ser mayor que prob
        FMaximo = 0
        Do
            FMaximo = randomVar.Distribucion(Intento)
            If FMaximo >= prob Then Exit Do
            Intento = Intento + DeltaX * Parametrodispersion
        Loop

        '===============================================================
        'Ya tengo los extremos del intervalo, ahora busco el resultado
        ExtremoDerecho = Intento
        Fb = FMaximo

        ' False position with a relative tolerance |Fc − prob|/prob ≤ 1e-4, so small probabilities
        ' are resolved as finely as large ones.
        Do
            mediEnIntervalo = ExtremoIzquierdo + (ExtremoDerecho - ExtremoIzquierdo) / (Fb - Fa) * (prob - Fa)
            Fc = randomVar.Distribucion(mediEnIntervalo)
            EFrac = Math.Abs(Fc - prob) / prob

            If EFrac <= Epsilon Then Exit Do
            If prob > Fc Then
                ExtremoIzquierdo = mediEnIntervalo
                Fa = Fc
            Else
                ExtremoDerecho = mediEnIntervalo
                Fb = Fc
            End If
        Loop

        Return mediEnIntervalo
    End Function

    ''' <summary>
    ''' Series for the regularized lower incomplete gamma; non-positive x returns 0, and so does a
    ''' series that has not settled to 3e-7 relative change within 100 terms.
    ''' </summary>
    Private Shared Function GamSer(ByVal a As Double, ByVal x As Double) As Double
        Dim ITMAX As Integer
        Dim EPS As Double

        Dim Gln As Double
        Dim Ap As Double
        Dim Sum As Double
        Dim Del As Double
        Dim n As Integer

        ITMAX = 100
        EPS = 0.0000003

        If x < 0 Then
            GamSer = 0
        ElseIf x = 0 Then
            GamSer = 0
        Else
            Gln = GAMMLN(a)
            Ap = a
            Del = 1 / a
            Sum = 1 / a
            For n = 1 To ITMAX
                Ap += 1
                Del = Del * x / Ap
                Sum = Sum + Del
                If Math.Abs(Del) < Math.Abs(Sum) * EPS Then
                    GamSer = Sum * Exp(-x + a * Log(x) - Gln)
                    Exit Function
                End If
            Next

            'Sale sin encontrar el resultado
            GamSer = 0
        End If
    End Function

    ''' <summary>
    ''' Continued fraction for the upper incomplete gamma, evaluated as a running product of
    ''' correction factors DEL; FPMin replaces near-zero denominators so no division by zero occurs.
    ''' Without convergence in 100 steps it returns 0, which makes GammaAcumulada return 1.
    ''' </summary>
    Private Shared Function GammContFrac(ByVal a As Double, ByVal x As Double) As Double
        Dim ITMAX As Integer
        Dim EPS As Double
        Dim FPMin As Double

        Dim Gln As Double
        Dim B As Double
        Dim C As Double
        Dim d As Double
        Dim H As Double
        Dim n As Integer
        Dim An As Double
        Dim DEL As Double

        ITMAX = 100
        EPS = 0.0000003
        FPMin = 0.000000000000000000000000000001

        Gln = GAMMLN(a)
        B = x + 1 - a
        C = 1 / FPMin
        d = 1 / B
        H = d

        For n = 1 To ITMAX
            An = -n * (n - a)
            B = B + 2
            d = An * d + B
            If Math.Abs(d) < FPMin Then d = FPMin
            C = B + An / C
            If Math.Abs(C) < FPMin Then C = FPMin
            d = 1 / d
            DEL = d * C
            H *= DEL
            If Math.Abs(DEL - 1) < EPS Then
                GammContFrac = Math.Exp(-x + a * Log(x) - Gln) * H
                Exit Function
            End If
        Next n

        GammContFrac = 0
    End Function

    ''' <summary>
    ''' Evaluates the incomplete-beta continued fraction two terms per pass, dividing through by Bpp
    ''' each time so the convergents stay of order one; it stops when Az changes by under 1e-5 or
    ''' after 99 passes.
    ''' </summary>
    Private Shared Function BetaCF(ByVal a As Double, ByVal B As Double, ByVal X As Double) As Double
        Const MaxM As Integer = 100
        Const eps As Double = 0.00001

        Dim QAB As Double
        Dim QAP As Double
        Dim QAM As Double
        Dim m As Integer
        Dim Em As Double
        Dim Tem As Double

        Dim d As Double
        Dim Am As Double
        Dim Bm As Double
        Dim Az As Double
        Dim Bz As Double
        Dim Ap As Double
        Dim Bp As Double
        Dim App As Double
        Dim Bpp As Double
        Dim AOld As Double

        Am = 1
        Bm = 1
        Az = 1

        QAB = a + B
        QAP = a + 1
        QAM = a - 1
        Bz = 1 - QAB * X / QAP
        m = 1
        Do
            Em = m
            Tem = Em + Em
            d = Em * (B - m) * X / ((QAM + Tem) * (a + Tem))
            Ap = Az + d * Am
            Bp = Bz + d * Bm
            d = -(a + Em) * (QAB + Em) * X / ((a + Tem) * (QAP + Tem))
            App = Ap + d * Az
            Bpp = Bp + d * Bz
            AOld = Az
            Am = Ap / Bpp
            Bm = Bp / Bpp
            Az = App / Bpp
            Bz = 1

            If Math.Abs(Az - AOld) < eps Then Exit Do
            m += 1
        Loop While m < MaxM

        Return Az
    End Function

    ''' <summary>
    ''' Places two points t1, t2 as roots of the quadratic fixed by M1, M2, M3, with weights solving
    ''' W1 + W2 = 1 and W1·t1 + W2·t2 = M1. Example: M1 = 0, M2 = 1, M3 = 0 give raiz = 4, points −1
    ''' and 1, weights 0.5 each.
    ''' </summary>
    Shared Function DosConc(ByVal M1 As Double, ByVal M2 As Double, ByVal M3 As Double) As ProbabilityConcentration()
        Dim t1 As Double
        Dim t2 As Double
        Dim raiz As Double

        Dim Resultado(2) As ProbabilityConcentration
        Dim W1 As Double
        Dim W2 As Double

        ' Zero or negative variance gives a single point at M1.
        If M2 - M1 * M1 <= 0 Then
            Resultado(1).Value = M1
            Resultado(1).Weight = 1
            Resultado(2).Value = M1
            Resultado(2).Weight = 0
            Return Resultado
        End If

        raiz = M3 ^ 2 - 6 * M3 * M2 * M1 - 3 * M2 ^ 2 * M1 ^ 2 + _
            4 * M1 ^ 3 * M3 + 4 * M2 ^ 3

        If raiz >= 0 Then

            t1 = .5 * (-M3 + M2 * M1 + raiz ^ .5) / (M1 * M1 - M2)
            t2 = .5 * (-M3 + M2 * M1 - raiz ^ .5) / (M1 * M1 - M2)

            If t1 = t2 Then
                W1 = 1
                W2 = 0
            Else
                W2 = (t1 - M1) / (t1 - t2)
                W1 = -(t2 - M1) / (t1 - t2)
            End If
        Else
            ' A negative discriminant has no real points, so both points and weights come back as
            ' 0.
            t1 = 0
            t2 = 0
            W1 = 0
            W2 = 0
        End If

        Resultado(1).Value = t1
        Resultado(1).Weight = W1
        Resultado(2).Value = t2
        Resultado(2).Weight = W2
        Return Resultado
    End Function

    ''' <summary>
    ''' Untruncated cumulative probability per Tipo. Gamma uses shape (Central/Dispersion)² and rate
    ''' shape/Central, and a zero Dispersion becomes a step at Central.
    ''' </summary>
    Private Function ProbNoExSinTruncar(ByVal x As Double) As Double
        Dim FNorx As Double
        Dim t1 As Double

        'Para transformar a beta , calcula alfa y beta
        'a partir de media y desviación
        Dim ALFA As Double
        Dim BETA As Double
        Dim lambda As Double
        Dim k As Double

        Select Case Me.Tipo
            Case TipoDistribucion.Gamma
                If x <= 0 Or Me.Central <= 0 Then
                    Return 0
                ElseIf Me.Dispersion = 0 Then
                    If x >= Me.Central Then
                        Return 1
                    Else
                        Return 0
                    End If
                Else
                    'Calcula alfa y lambda
                    k = Me.Dispersion / Me.Central
                    ALFA = 1 / k / k
                    lambda = ALFA / Me.Central

                    Return GammaAcumulada(lambda * x, ALFA)
                End If
            Case TipoDistribucion.Normal
                FNorx = (x - Me.Central) / Me.Dispersion
                Return FNorAc(FNorx)
            Case TipoDistribucion.Beta
                ObtenerAyBdeBeta(Me.Central, Me.Dispersion, ALFA, BETA)
                Return BetaAcumulada(ALFA, BETA, x)
            Case TipoDistribucion.LogNormal
                If x <= 0 Then
                    Return 0
                ElseIf Me.Central <= 0 Then
                    Return 1
                Else
                    t1 = (Log(x / Me.Central)) / Me.Dispersion
                    Return FNorAc(t1)
                End If
            Case Else
                Throw New InvalidCastException("An attempt has been made to compute exceedance probabilities for a non-implemented distribution")
        End Select
    End Function
End Structure

''' <summary>
''' Numeric helpers for probability work. They cover Poisson probabilities, approximations of the
''' standard normal CDF and its inverse, log-gamma, and the regularized incomplete beta and gamma
''' functions. They also reduce a random variable to two weighted points that match its first three
''' raw moments. SacaDosConcentraciones computes those moments by distribution type and hands them
''' to DosConc; its Beta case first gets shape parameters from ObtenerAyBdeBeta. BetaAcumulada and
''' GammaAcumulada both normalize with GAMMLN and choose a series or a continued fraction by where x
''' lies. Concentration and weighted-variable arrays are read and filled from index 1.
''' </summary>
Public Module Funciones
    ''' <summary>
    ''' Returns P(0..n), where P(j) = e^(-λT)(λT)^j / j!. Example: λT = 2 gives P(0) ≈ 0.135, P(1) ≈
    ''' 0.271 and P(2) ≈ 0.271.
    ''' </summary>
    Public Function ProbPoisson(ByVal n As Integer, ByVal lambda As Double, ByVal T As Double) As Double()
        Dim Jota As Integer
        Dim pj As Double, Fac As Double, Exp_lt As Double, Lt As Double
        Dim P() As Double

        ReDim P(n)

        Fac = 1.0#
        pj = 1.0#
        Lt = lambda * T
        Exp_lt = Math.Exp(-Lt)
        ' Each pass Fac holds (λT)^j and pj holds j!, so no power or factorial is recomputed.
        For Jota = 0 To n
            P(Jota) = Exp_lt * Fac / pj
            Fac = Fac * Lt
            pj = pj * (Jota + 1)
        Next

        Return P
    End Function

    ''' <summary>
    ''' Returns z with standard normal CDF ≈ P and needs 0 &lt; P &lt; 1. A rational function of t =
    ''' sqrt(ln(1/Num²)) is used on the smaller tail Num. Example: P = 0.975 gives Num = 0.025, t ≈
    ''' 2.716, ratio ≈ 0.756 and z ≈ 1.960.
    ''' </summary>
    Public Function FNorInv(ByVal P As Double) As Double
        Dim Num As Double, Salida As Double

        If P <= 0.5 Then
            Num = P
        Else
            Num = 1 - P
        End If

        Salida = Math.Sqrt(Math.Log(1 / Num / Num))
        Salida = Salida - (2.515517 + 0.802853 * Salida + 0.010328 * Salida * Salida) / (1 + 1.432788 * Salida + 0.189269 * _
                    Salida * Salida + 0.001308 * Salida * Salida * Salida)


        ' The lower half mirrors the tail value to a negative z.
        If P <= 0.5 Then
            Return -Salida
        Else
            Return Salida
        End If

    End Function

    ''' <summary>
    ''' Standard normal CDF: a fifth-degree polynomial in K = 1/(1 + p|Arg|) times the density,
    ''' where 0.3989423 is 1/sqrt(2π). This first gives the tail beyond |Arg|. Arg is passed by
    ''' reference but never changed.
    ''' </summary>
    Public Function FNorAc(ByRef Arg As Double) As Double

        Dim K As Double, K2 As Double, K3 As Double, Sum As Double

        Const P As Double = 0.2316419
        Const a1 As Double = 0.31938153
        Const a2 As Double = -0.356563782
        Const a3 As Double = 1.781477937
        Const a4 As Double = -1.821255978
        Const a5 As Double = 1.330274429

        K = 1 / (1 + P * Math.Abs(Arg))
        K2 = K * K
        K3 = K2 * K

        Sum = K * a1 + K2 * a2 + K3 * a3 + K2 * K2 * a4 + K2 * K3 * a5

        FNorAc = 0.3989423 * Math.Exp(-0.5 * Arg * Arg) * Sum

        ' For negative Arg the tail value already equals Φ(Arg) by symmetry, so only non-negative
        ' Arg needs the complement.
        If Arg >= 0 Then FNorAc = 1 - FNorAc

    End Function

    ''' <summary>
    ''' Returns ln Γ(XX) for XX &gt; 0 from a six-coefficient series on x = XX − 1. The array is
    ''' used from index 1, so c(0) stays unused.
    ''' </summary>
    Public Function GAMMLN(ByVal XX As Double) As Double
        Dim c(6) As Double
        Dim x As Double
        Dim Temp As Double
        Dim Ser As Double

        c(1) = 76.18009173
        c(2) = -86.50532033
        c(3) = 24.01409822
        c(4) = -1.231739516
        c(5) = 0.00120858003
        c(6) = -0.00000536382

        x = XX - 1

        Temp = x + 5.5
        Temp = (x + 0.5) * Math.Log(Temp) - Temp

        Ser = 1
        For j = 1 To 6
            x = x + 1
            Ser = Ser + c(j) / x
        Next j

        ' 2.50662827465 is sqrt(2π).
        Return Temp + Math.Log(2.50662827465 * Ser)
    End Function

    ''' <summary>
    ''' Regularized incomplete beta I_x(a, b), clamped to 0 or 1 outside (0, 1). bt is the common
    ''' prefactor x^a(1−x)^b / B(a, b).
    ''' </summary>
    Public Function BetaAcumulada(ByVal a As Double, ByVal b As Double, ByVal x As Double) As Double
        Dim bt As Double
        Select Case x
            Case Is >= 1 : Return 1
            Case Is <= 0 : Return 0
            Case Else
                bt = Math.Exp(GAMMLN(a + b) - GAMMLN(a) - GAMMLN(b) + a * Math.Log(x) + b * Math.Log(1 - x))
                ' The continued fraction converges fast below (a+1)/(a+b+2); above it the identity
                ' I_x(a,b) = 1 − I_(1−x)(b,a) is used. Example: a = 2, b = 3 gives a threshold of
                ' 3/7, so x = 0.3 takes the direct branch and x = 0.6 the swapped one.
                If x < (a + 1) / (a + b + 2) Then
                    Return bt * BetaCF(a, b, x) / a
                Else
                    Return 1 - bt * BetaCF(b, a, 1 - x) / b
                End If
        End Select
    End Function

    ''' <summary>
    ''' Evaluates the incomplete-beta continued fraction by recurrence. Each step divides by Bpp and
    ''' resets Bzd to 1 to keep the terms from growing. It stops when successive estimates differ by
    ''' less than 1e-5, or after 99 steps, returning the latest estimate either way.
    ''' </summary>
    Private Function BetaCF(ByVal a As Double, ByVal B As Double, ByVal X As Double) As Double
        Dim Apd As Double, Bpd As Double, Fd As Double, Bzd As Double
        Dim Ap As Double, Bp As Double, App As Double, Bpp As Double, Fold As Double
        Dim Em As Double, Aa As Double, D2 As Double
        Dim m As Integer
        Dim AB As Double, a1 As Double, aM As Double
        Apd = 1
        Bpd = 1
        Fd = 1
        AB = a + B
        a1 = a + 1
        aM = a - 1
        Bzd = 1 - AB * X / a1

        m = 1
        Do
            Em = m
            D2 = Em + Em
            ' Even-step coefficient m(b−m)x / ((a−1+2m)(a+2m)); the second Aa below is the
            ' odd-step one.
            Aa = Em * (B - m) * X / ((aM + D2) * (a + D2))
            Ap = Fd + Aa * Apd
            Bp = Bzd + Aa * Bpd
            Aa = -(a + Em) * (AB + Em) * X / ((a + D2) * (a1 + D2))
            App = Ap + Aa * Fd
            Bpp = Bp + Aa * Bzd
            Fold = Fd
            Apd = Ap / Bpp
            Bpd = Bp / Bpp
            Fd = App / Bpp
            Bzd = 1
            If Math.Abs(Fd - Fold) < 0.00001 Then Exit Do
            m = m + 1
        Loop While m < 100
        Return Fd
    End Function

    ''' <summary>
    ''' Combines weighted components into one mean and spread, with the weights expected to sum to
    ''' 1. The variance is Σwσ² + (Σwμ² − mean²). Example: weights 0.5 and 0.5, means 0 and 2, σ = 1
    ''' give Central = 1 and Dispersion = sqrt(2).
    ''' </summary>
    Public Function CombinaMedia(ByVal P() As VariableAleatoria) As VariableAleatoria
        Dim S1 As Double, S2 As Double, S3 As Double
        Dim N As Integer
        Dim i As Integer

        N = UBound(P)

        S1 = 0.0#
        S2 = 0.0#
        S3 = 0.0#

        For i = 1 To N
            S1 = S1 + P(i).Central * P(i).Peso
            S3 = S3 + P(i).Dispersion * P(i).Dispersion * P(i).Peso
            S2 = S2 + P(i).Central ^ 2 * P(i).Peso
        Next

        CombinaMedia.Central = S1
        ' Abs absorbs a slightly negative rounding result of S2 − S1².
        CombinaMedia.Dispersion = Math.Sqrt(S3 + Math.Abs(S2 - S1 ^ 2))

    End Function

    ''' <summary>
    ''' Finds two points and weights with weights summing to 1 that reproduce raw moments M1, M2 and
    ''' M3. The points are the roots of a quadratic whose discriminant is Raiz. Example: M1 = 0, M2
    ''' = 1, M3 = 0 gives Raiz = 4, points −1 and 1, weight 0.5 each.
    ''' </summary>
    Private Function DosConc(ByVal M1 As Double, ByVal M2 As Double, ByVal M3 As Double) As ProbabilityConcentration()
        Dim C1 As Double, C2 As Double, Raiz As Double, P1 As Double, P2 As Double
        Dim R() As ProbabilityConcentration

        ReDim R(2)

        Raiz = (M3 ^ 2 - 6 * M3 * M2 * M1 - 3 * (M2 ^ 2) * (M1 ^ 2) + 4 * (M1 ^ 3) * M3 + 4 * M2 ^ 3)

        If Raiz >= 0 Then
            ' The divisor M1² − M2 is minus the variance, so zero spread must be handled by the
            ' caller.
            C1 = 1 / 2 * (-M3 + M2 * M1 + Raiz ^ 0.5) / (M1 ^ 2 - M2)
            C2 = 1 / 2 * (-M3 + M2 * M1 - Raiz ^ 0.5) / (M1 ^ 2 - M2)

            If C1 = C2 Then
                P1 = 1.0#
                P2 = 0.0#
            Else
                ' These weights solve P1·C1 + P2·C2 = M1 with P1 + P2 = 1.
                P2 = (C1 - M1) / (C1 - C2)
                P1 = -(C2 - M1) / (C1 - C2)
            End If
        Else
            C1 = 0.0#
            C2 = 0.0#
            P1 = 0.0#
            P2 = 0.0#
        End If

        R(1).Value = C1
        R(1).Weight = P1
        R(2).Value = C2
        R(2).Weight = P2

        Return R

    End Function

    ''' <summary>
    ''' Zero dispersion returns one point of weight 1.
    ''' </summary>
    Public Function SacaDosConcentraciones(ByVal U As VariableAleatoria) As ProbabilityConcentration()

        Dim a As Double, B As Double
        Dim Z As Double, M1 As Double, M2 As Double, M3 As Double

        Dim Sdv2 As Double
        Dim C() As ProbabilityConcentration

        If U.Dispersion = 0 Then
            ReDim C(2)
            C(1).Value = U.Central
            C(2).Value = U.Central
            C(1).Weight = 1
            C(2).Weight = 0
            Return C
        End If

        Select Case U.Tipo
            ' Central acts as the scale Z and Dispersion as the log-standard deviation, giving M_k
            ' = Z^k·exp(k²σ²/2).
            Case TipoDistribucion.Lognormal
                Z = U.Central
                Sdv2 = U.Dispersion ^ 2
                M1 = Z * Math.Exp(Sdv2 / 2)
                M2 = Z * Z * Math.Exp(2 * Sdv2)
                M3 = Z * Z * Z * Math.Exp(4.5 * Sdv2)
            Case TipoDistribucion.Gamma
                ' Z is the shape (mean/sd)² and a the rate shape/mean, so M2 = M1(k+1)/a and M3 =
                ' M2(k+2)/a.
                Z = (U.Central / U.Dispersion) ^ 2
                a = Z / U.Central
                M1 = U.Central
                M2 = M1 * (Z + 1) / a
                M3 = M2 * (Z + 2) / a
            Case TipoDistribucion.Normal
                If U.Dispersion > 0 Then
                    M1 = U.Central
                    M2 = U.Central ^ 2 + U.Dispersion ^ 2
                    M3 = U.Central ^ 3 + 3 * U.Dispersion ^ 2 * U.Central
                Else
                    ReDim C(2)
                    C(1) = New ProbabilityConcentration
                    C(2) = New ProbabilityConcentration
                    C(1).Value = U.Central
                    C(2).Value = U.Central
                    C(1).Weight = 1
                    C(2).Weight = 0
                    Return C
                End If
            Case TipoDistribucion.Beta
                Call ObtenerAyBdeBeta(U.Central, U.Dispersion, a, B)
                M1 = U.Central
                M2 = U.Central ^ 2 + U.Dispersion ^ 2
                ' Beta third raw moment: E[X³] = E[X²](α+2)/(α+β+2).
                M3 = M2 * (2 + a) / (2 + a + B)
            Case Else
                Throw New System.Exception("Obteniendo concentraciones de probabilidad. La variable aleatoria no tiene tipo definido")
        End Select

        Return DosConc(M1, M2, M3)

    End Function

    ''' <summary>
    ''' Method-of-moments beta shapes from mean E and standard deviation. Dispersion2 is the squared
    ''' coefficient of variation, capped at 99% of 1/E − 1 so that the variance stays below E(1−E).
    ''' Example: E = 0.5 and Sdv = 0.1 give A = B = 12.
    ''' </summary>
    Public Sub ObtenerAyBdeBeta(ByVal E As Double, ByVal Sdv As Double, ByRef A As Double, ByRef B As Double)
        Dim Dispersion2 As Double
        If E > 0.999 Then
            E = 0.999
            Dispersion2 = 1 - E
        Else
            Dispersion2 = (Sdv / E) ^ 2
        End If
        If Dispersion2 > 1 / E - 1 Then Dispersion2 = 0.99 * (1 / E - 1)

        A = (1 - E - E * Dispersion2) / Dispersion2
        B = A * (1 - E) / E
    End Sub

    ''' <summary>
    ''' Returns Σ weight·value^M over indices 1 to UBound. With DosConc output and M = 1, 2 or 3 it
    ''' gives back the matched moments.
    ''' </summary>
    Public Function MomentosDeConcentraciones(ByVal C() As ProbabilityConcentration, ByVal M As Integer) As Double
        Dim I As Integer
        Dim S As Double
        S = 0
        For I = 1 To UBound(C)
            S = S + C(I).Weight * C(I).Value ^ M
        Next
        Return S
    End Function

    ''' <summary>
    ''' Regularized lower incomplete gamma P(a, x), with 0 for x &lt; 0 or a ≤ 0. The series serves
    ''' x &lt; a + 1 and the continued fraction for Q otherwise. Example: a = 2 sends x = 1.5 to the
    ''' series and x = 4 to 1 − Q.
    ''' </summary>
    Public Function GammaAcumulada(ByVal x As Double, ByVal a As Double) As Double
        Select Case x < 0 Or a <= 0
            Case True
                Return 0
        End Select

        Select Case x < a + 1
            Case True
                Return GamSer(a, x)
            Case Else
                Return 1 - GammContFrac(a, x)
        End Select
    End Function

    ''' <summary>
    ''' Sums x^n / (a(a+1)…(a+n)) until a term falls below 3e-7 of the running sum. It returns 0 if
    ''' that does not happen within 100 terms.
    ''' </summary>
    Private Function GamSer(ByVal a As Double, ByVal x As Double) As Double

        Dim ITMAX As Integer, EPS As Double
        Dim doAn As Double, Ap As Double, D2 As Double, GLN As Double

        Select Case x < 0
            Case True
                Return 0
        End Select

        Select Case x = 0
            Case True
                Return 0
        End Select

        ITMAX = 100
        EPS = 0.0000003

        GLN = GAMMLN(a)
        Ap = a
        D2 = 1 / a
        doAn = 1 / a
        For n = 1 To ITMAX
            Ap = Ap + 1
            D2 = D2 * x / Ap
            doAn = doAn + D2
            Select Case Math.Abs(D2) < Math.Abs(doAn) * EPS
                Case True
                    Return doAn * Math.Exp(-x + a * Math.Log(x) - GLN)
            End Select
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Evaluates the continued fraction for Q(a, x) using the ratio pair C and D2, each floored at
    ''' FPMIN to avoid division by zero. It stops when the step factor is within 3e-7 of 1 and
    ''' returns 0 after 100 steps without convergence.
    ''' </summary>
    Private Function GammContFrac(ByVal a As Double, ByVal x As Double) As Double

        Dim ITMAX As Integer, EPS As Double, FPMIN As Double
        Dim doAn As Double, b As Double, C As Double, D2 As Double, DH As Double, GLN As Double

        ITMAX = 100
        EPS = 0.0000003
        FPMIN = 1.0E-30

        GLN = GAMMLN(a)
        b = x + 1 - a
        C = 1 / FPMIN
        D2 = 1 / b
        DH = D2

        For i = 1 To ITMAX
            doAn = -i * (i - a)
            b = b + 2
            D2 = doAn * D2 + b
            Select Case Math.Abs(D2) < FPMIN
                Case True
                    D2 = FPMIN
            End Select

            C = b + doAn / C

            Select Case Math.Abs(C) < FPMIN
                Case True
                    C = FPMIN
            End Select

            D2 = 1 / D2
            doAn = D2 * C
            DH = DH * doAn
            Select Case Math.Abs(doAn - 1) < EPS
                Case True
                    Return Math.Exp(-x + a * Math.Log(x) - GLN) * DH
            End Select
        Next

        Return 0

    End Function

End Module

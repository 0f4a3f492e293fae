Public Module Math

    ''' <summary>
    ''' Calcula la probabilidad máxima de referencia. Sin dimensiones
    ''' </summary>
    ''' <param name="Mag">Magnitud</param>
    ''' <param name="M0">Valor mínimo de la magnitud de la distribución</param>
    ''' <param name="B">Valor del parámetro B de Gutenber-Richter</param>
    ''' <param name="MU">Valor máximo de la magnitud</param>
    ''' <returns>Densidad de probabilidad para la magnitud Mag</returns>
    Function PM(ByRef Mag As Double, ByRef M0 As Double, ByRef B As Double, ByRef MU As Double) As Double
        ' Truncated exponential density normalized over [M0, MU], and 0 above MU. Mag below M0
        ' is not tested, so the formula applies there too.
        Select Case Mag
            Case Is <= MU
                PM = B * System.Math.Exp(-B * Mag) / (System.Math.Exp(-B * M0) - System.Math.Exp(-B * MU))
            Case Else
                PM = 0
        End Select
    End Function

    '*****************************************************************************************
    '                          SUBROUTINE  LAGUER
    '******************************************************************************************

    Function LAGUER(ByRef NCON As Integer, ByRef AK As Double, ByRef L As Double) As WELTEZO.RandomFunctions.ProbabilityConcentration()

        ' Returns NCON values and weights at indexes 1 to NCON, and element 0 keeps its
        ' default. The values are the roots of the degree NCON polynomial from COEFI. The
        ' weights sum to 1.
        Dim A(30) As Double
        Dim B(30) As Double
        Dim C(30) As Double
        Dim PROB(NCON) As Double
        Dim ERR(NCON) As Double
        Dim L1 As Integer
        Dim SUMA As Double
        Dim SIGNO As Double
        Dim I As Integer


        COEFI(A, NCON, NCON + 1, AK, L)
        ' Makes the leading coefficient positive. A zero leading coefficient gives 0/0 here.
        SIGNO = A(NCON + 1) / System.Math.Abs(A(NCON + 1))
        For I = 1 To NCON + 1
            A(I) = A(I) * SIGNO
        Next I

        ' RAIZ deflates A in place and starts its search at AK/L. L1 is then reused below as
        ' the degree NCON-1.
        RAIZ(A, NCON, NCON + 1, PROB, AK / L, L1)

        '---------------------------------------------------------------------

        L1 = NCON - 1
        COEFI(A, L1, L1 + 1, AK, L)
        For I = 1 To NCON
            EVALUA(PROB(I), B(I), A, L1, L1 + 1)
        Next I
        ' AK is ByRef, so the caller's AK comes back increased by 1.
        AK = AK + 1.0#
        COEFI(A, L1, L1 + 1, AK, L)
        For I = 1 To NCON
            EVALUA(PROB(I), C(I), A, L1, L1 + 1)
        Next I

        '--------------CALCULA PARAMETROS PARA LAS PROBABILIDADES------------------------
        SUMA = 0#
        For I = 1 To NCON
            ' Each weight is 1/(B*C) divided by the sum over all roots. Raw values 2 and 6 sum
            ' to 8 and give weights 0.25 and 0.75. A root where either polynomial is zero
            ' divides by zero.
            ERR(I) = 1.0# / (B(I) * C(I))
            SUMA = SUMA + ERR(I)
        Next I

        For I = 1 To NCON
            ERR(I) = ERR(I) / SUMA
        Next I

        Dim LaguerProbs(NCON) As WELTEZO.RandomFunctions.ProbabilityConcentration
        For I = 1 To NCON
            LaguerProbs(I).Value = PROB(I)
            LaguerProbs(I).Weight = ERR(I)
        Next
        Return LaguerProbs
    End Function


    '*****************************************************************************************
    '                             SUBROUTINE COEFI  
    '*****************************************************************************************

    Sub COEFI(ByRef COEF() As Double, ByRef N As Integer, ByRef n1 As Integer, ByRef AK As Double, ByRef L As Double)

        Dim GAMI As Double
        Dim PRO As Double
        Dim J As Integer
        Dim GAMA As Double


        ' COEF(J+1) multiplies x^J for J = 0..N, so COEF needs at least N+2 elements. The
        ' gamma terms are added as logarithms and exponentiated once per coefficient.
        GAMA = WELTEZO.RandomFunctions.VariableAleatoria.GAMMLN(N + AK)
        For J = 0 To N
            PRO = GAMA
            PRO = PRO - WELTEZO.RandomFunctions.VariableAleatoria.GAMMLN(N - J + 1)
            PRO = PRO + WELTEZO.RandomFunctions.VariableAleatoria.GAMMLN(N + 1)
            PRO = PRO - WELTEZO.RandomFunctions.VariableAleatoria.GAMMLN(J + AK)
            PRO = PRO - WELTEZO.RandomFunctions.VariableAleatoria.GAMMLN(J + 1)
            ' Signs alternate with J. The division by L^(N-J) needs L to be nonzero.
            GAMI = ((-1) ^ J) * System.Math.Exp(PRO)
            COEF(J + 1) = GAMI / L ^ (N - J)
        Next J

    End Sub

    '*****************************************************************************************
    '                              SUBROUTINE EVALUA  
    '*****************************************************************************************

    Sub EVALUA(ByRef X As Double, ByRef Y As Double, ByRef COEF() As Double, ByRef N As Integer, ByRef n1 As Integer)

        Dim J As Integer

        ' Plain power sum of COEF(J+1)*X^J for J = 0..N. N = 0 returns COEF(1).
        Y = COEF(1)
        For J = 1 To N
            Y = Y + COEF(J + 1) * X ^ J
        Next J

    End Sub

    '*****************************************************************************************
    '                            SUBROUTINE RAIZ  
    '*****************************************************************************************
    ''' <summary>
    ''' ALGORITMO DE MULLER PARA OBTENER LAS RAICES COMPLEJAS DE UN POLINOMIO IMPLEMENTADO EN EL PROGRAMA ZANLAG
    ''' </summary>
    Sub RAIZ(ByRef A() As Double, ByRef KN As Integer, ByRef n1 As Integer, ByRef X() As Double, ByRef Pt As Double, ByRef Ier As Integer)

        Dim B() As Double
        Dim C() As Double
        Dim D() As Double
        Dim TP As Double
        Dim TNOL As Double
        Dim A1 As Double
        Dim B1 As Double
        Dim C1 As Double
        Dim R As Double
        Dim DISC As Double
        Dim ERR As Double
        Dim G As Integer
        Dim N As Integer
        Dim NG As Integer
        Dim I As Integer
        Dim J As Integer
        Dim K As Integer
        Dim L As Integer
        Dim KI As Integer
        Dim M As Integer
        Dim NN As Integer
        Dim ITERA As Integer

        ' B, C and D hold 21 elements and D reads C(N+1), so the degree KN must not exceed 19.
        ReDim B(20)
        ReDim C(20)
        ReDim D(20)

        Ier = 0
        N = KN
        R = Pt
        NN = N
        M = N + 1

        ' Each pass finds one root and deflates A by it. The first KN-2 roots come from
        ' iteration and the last two from the quadratic formula below.
        For I = 1 To N - 2
            ' C holds the coefficients of p' and D those of p'', in the same low-to-high order
            ' as A. Both are rebuilt from the deflated A on every pass.
            For J = 1 To N
                C(J) = A(J + 1) * J
            Next J
            For K = 1 To N
                D(K) = C(K + 1) * K
            Next K
            ITERA = 0
            NG = 0
NN200:
            ITERA = ITERA + 1
            A1 = 0.0#
            B1 = 0.0#
            C1 = 0.0#
            For L = 1 To N + 1
                J = L - 1
                A1 = A1 + A(L) * R ^ J
                If Not (L > N) Then
                    B1 = B1 + C(L) * R ^ J
                    If Not (L > N - 1) Then C1 = C1 + D(L) * R ^ J
                End If
            Next L
            KI = N - 1
            DISC = KI * (KI * B1 * B1 - N * A1 * C1)
            ' Complex roots are not handled. Ier gets 100 added and the routine returns with
            ' only X(1) to X(I-1) filled.
            If DISC < 0.0# Then
                Ier = 100 + Ier
                Exit Sub
            End If
            ' Laguerre's update for a polynomial of degree N, where A1, B1 and C1 are p(R),
            ' p'(R) and p''(R). Only the + square root of DISC is used, so the step stays
            ' real.
            TP = R - N * A1 / (B1 + System.Math.Sqrt(DISC))
            ERR = System.Math.Abs((TP - R) / R)
            ' The root counts as found when the relative step is below 1E-5 or |p(R)| is below
            ' 1E-3. R = 0 makes the relative step a division by zero.
            If Not ((ERR < 0.00001) Or (System.Math.Abs(A1) < 0.001)) Then
                ' After 200 iterations the search restarts once from Pt, with NG marking the
                ' restart. A second overrun adds 100 to Ier and returns.
                If ITERA <= 200 Then
                    R = TP
                    A1 = 0.0#
                    B1 = 0.0#
                    C1 = 0.0#
                ElseIf Not (NG = 1) Then
                    NG = 1
                    R = Pt
                    ITERA = 0
                Else
                    Ier = 100 + Ier
                    Exit Sub
                End If
                GoTo NN200
            End If
            X(I) = TP
            ' Ier counts the roots found, so a full run ends with Ier = KN.
            Ier = Ier + 1
            N = N - 1
            ' The next root search starts from the root just found.
            R = TP
            TNOL = N - I + 1
            M = M - 1
            ' Synthetic division by (x - TP), with the remainder dropped. Example: A = (-6,
            ' 11, -6, 1), i.e. x^3 - 6x^2 + 11x - 6, with TP = 1 gives B = (6, -5, 1), i.e.
            ' x^2 - 5x + 6.
            B(M) = A(M + 1)
            For G = 1 To M - 1
                B(M - G) = B(M + 1 - G) * TP + A(M + 1 - G)
            Next G
            ' A is overwritten in place, so the caller's array ends up holding the final
            ' quadratic.
            For G = 1 To M
                A(G) = B(G)
            Next G
        Next I

        ' A now holds A(1) + A(2)x + A(3)x^2. A negative discriminant sets Ier to 98 and the
        ' root count is lost.
        A1 = A(2) * A(2) - 4.0# * A(3) * A(1)
        If A1 < 0.0# Then
            Ier = 98
            Exit Sub
        End If
        A1 = System.Math.Sqrt(A1)
        M = KN - 1
        ' X(KN-1) gets the root taken with +sqrt and X(KN) the root taken with -sqrt.
        X(M) = (A1 - A(2)) / 2.0# / A(3)
        X(KN) = (-A1 - A(2)) / 2.0# / A(3)
        Ier = Ier + 2

    End Sub

    ''' <summary>
    ''' Computes the Simpson partial integral between Min and M, and assume Y is a magnitude matrix with three component to each magnitude.
    ''' </summary>
    ''' <param name="M">Actual magnitude</param>
    ''' <param name="MIni">Minimum magnitude of Gutenber-Richter law</param>
    ''' <param name="y1">previous functional evaluation in corresponding position, y2 is the evaluation in position actual and y3 the posterior position.</param>
    ''' <param name="y2">previous functional evaluation in corresponding position, y2 is the evaluation in position actual and y3 the posterior position.</param>
    ''' <param name="y3">previous functional evaluation in corresponding position, y2 is the evaluation in position actual and y3 the posterior position.</param>
    ''' <param name="Delta">Grid space</param>
    ''' <returns>Partial integral between previous magnitude Min and actual magnitude M.</returns>
    ''' <remarks>Es corregida para el tercio de Simpson</remarks>
    Function SimpsonTercioParcial(ByVal M As Double, ByVal MIni As Double, ByVal y1 As Double, ByVal y2 As Double, ByVal y3 As Double, ByVal Delta As Double) As Double
        ' JC is the distance from MIni in grid steps. The parabola through (MIni, y1),
        ' (MIni+Delta, y2), (MIni+2Delta, y3) is integrated from MIni to M. JC = 2 gives (y1 +
        ' 4y2 + y3)*Delta/3, and JC = 1 gives (5y1 + 8y2 - y3)*Delta/12.
        Dim JC As Double = (M - MIni) / Delta
        Dim S1 As Double
        Dim S2 As Double
        Dim S3 As Double

        If JC = 0 Then Return 0

        S1 = (1 - 3 * JC / 4 + JC * JC / 6) * y1
        S2 = (JC - JC * JC / 3) * y2
        S3 = (JC * JC / 6 - JC / 4) * y3

        Return (S1 + S2 + S3) * JC * Delta
    End Function

    ''' <summary>
    ''' Calcula la integral para J-ésimo elemento, en una matriz Y con Nx filas, asumiendo uniformidad entre elementos.
    ''' </summary>
    ''' <param name="Y">Magnitud</param>
    ''' <param name="J">Fila a integrar</param>
    ''' <param name="Nx">Número de filas</param>
    ''' <param name="Dx">Espaciado de la malla</param>
    ''' <returns>Integral Simpsom de J-ésima fila en matriz Y</returns>
    ''' <remarks>Suma 2/3 para fila par y 4/3 para fila impar</remarks>
    Public Function SimpsonTercioMatriz(ByVal Y(,) As Double, ByVal J As Integer, ByVal Nx As Integer, ByVal Dx As Double) As Double
        Dim I As Integer

        SimpsonTercioMatriz = 0

        ' Panels start at rows 1, 3, 5 and so on, and row 0 is ignored. Nx must be odd or row
        ' Nx is left out. Example: Nx = 5, Dx = 1 and all ones gives 4.
        For I = 1 To Nx - 2 Step 2
            SimpsonTercioMatriz = SimpsonTercioMatriz + (Y(I, J) + 4 * Y(I + 1, J) + Y(I + 2, J)) / 3
        Next I

        SimpsonTercioMatriz = SimpsonTercioMatriz * Dx
    End Function

    ''' <summary>
    ''' Calcula la integral para toda la fila, en un vector Y con Nx elementos, asumiendo uniformidad entre elementos.
    ''' </summary>
    ''' <param name="Y">Magnitud</param>
    ''' <param name="Nx">Número de filas</param>
    ''' <param name="Dx">Espaciado de la malla</param>
    ''' <returns>Integral Simpsom de vector Y</returns>
    ''' <remarks>Suma 2/3 para fila par y 4/3 para fila impar</remarks>
    Public Function SimpsonTercioVector(ByVal Y() As Double, ByVal Nx As Integer, ByVal Dx As Double) As Double
        Dim I As Integer

        SimpsonTercioVector = 0

        ' Same panel rule as SimpsonTercioMatriz, over Y(1) to Y(Nx).
        For I = 1 To Nx - 2 Step 2
            SimpsonTercioVector = SimpsonTercioVector + (Y(I) + 4 * Y(I + 1) + Y(I + 2)) / 3
        Next I

        SimpsonTercioVector = SimpsonTercioVector * Dx
    End Function

    ''' <summary>
    ''' Compute the contribution of a specified range to the final distribution value.
    ''' </summary>
    ''' <param name="Mag1">Minimum value of the range</param>
    ''' <param name="Mag2">Maximum value of the range</param>
    ''' <param name="Y">Values in specified range only</param>
    ''' <param name="M0">Minimum value of Mo range</param>
    ''' <param name="Dm">Delta of Mo range</param>
    ''' <param name="Nm">Number of elements in Mo range</param>
    ''' <returns>Contribution to final distribution</returns>
    ''' <remarks>Está corregida, en el tercio de Simpson</remarks>
    Public Function CalContriV(ByRef Mag1 As Double, ByRef Mag2 As Double, ByRef Y() As Double, _
                              ByRef M0 As Double, ByRef Dm As Double, ByRef Nm As Integer) As Double
        Dim Vini As Double
        Dim Imag1 As Integer
        Dim Imag2 As Integer
        Dim A1 As Double
        Dim A2 As Double
        Dim J As Integer
        Dim A3 As Double
        Dim K As Double
        Dim M02 As Double
        Dim M01 As Double
        ' These copies keep the clipping below from changing the caller's ByRef Mag1 and Mag2.
        Dim MagA As Double = Mag1
        Dim MagB As Double = Mag2

        ' K is the last grid magnitude. The range is clipped to [M0, K], and a range outside
        ' it gives 0.
        K = M0 + (Nm - 1) * Dm

        If MagA > K Or MagB < M0 Then Return 0
        If MagB > K Then MagB = K
        If MagA < M0 Then MagA = M0

        Imag1 = SacaPi(MagA, M0, Nm, Dm)
        Imag2 = SacaPi(MagB, M0, Nm, Dm)

        ' Both ends lie in the same three-point panel, so the result is the difference of two
        ' partial integrals from the panel start.
        If Imag1 = Imag2 Then
            M01 = M0 + (Imag1 - 1) * Dm
            Vini = SimpsonTercioParcial(MagB, M01, Y(Imag1), Y(Imag1 + 1), Y(Imag1 + 2), Dm) - SimpsonTercioParcial(MagA, M01, Y(Imag1), Y(Imag1 + 1), Y(Imag1 + 2), Dm)
        Else
            M01 = M0 + (Imag1 - 1) * Dm
            M02 = M01 + 2 * Dm
            ' The total is the rest of the first panel from MagA, plus the head of the last
            ' panel up to MagB, plus any whole panels between.
            A1 = SimpsonTercioParcial(M02, M01, Y(Imag1), Y(Imag1 + 1), Y(Imag1 + 2), Dm) - SimpsonTercioParcial(MagA, M01, Y(Imag1), Y(Imag1 + 1), Y(Imag1 + 2), Dm)
            M01 = M0 + (Imag2 - 1) * Dm
            A2 = SimpsonTercioParcial(MagB, M01, Y(Imag2), Y(Imag2 + 1), Y(Imag2 + 2), Dm)
            Vini = A1 + A2

            ' Panel starts are odd, so the gap is even, and more than 2 means at least one
            ' whole panel in between.
            If Imag2 - Imag1 > 2 Then
                A3 = 0
                For J = Imag1 + 2 To Imag2 - 2 Step 2
                    M01 = M0 + (J - 1) * Dm
                    M02 = M01 + 2 * Dm
                    A3 = A3 + SimpsonTercioParcial(M02, M01, Y(J), Y(J + 1), Y(J + 2), Dm)
                Next J
                Vini = Vini + A3
            End If
        End If

        Return Vini
    End Function

    ''' <summary>
    '''  Finds the interval in the grid of types M0 + i * Dm to which belongs the actual magnitude Mag ( I grid point).
    ''' </summary>
    ''' <param name="Mag">Value of actual magnitude</param>
    ''' <param name="M0">Minimum value of magnitude range</param>
    ''' <param name="Nm">Number of elements in magnitude range</param>
    ''' <param name="Dm">Step of magnitude range</param>
    ''' <returns>Number of magnitude grid interval which content actual value</returns>
    Public Function SacaPi(ByVal Mag As Double, ByVal M0 As Double, ByVal Nm As Integer, ByVal Dm As Double) As Integer
        Dim Diff As Double = Mag - M0
        Dim I As Integer
        Dim K1 As Double
        Dim K2 As Double

        For I = 1 To Nm - 2 Step 2
            K1 = (I - 1) * Dm
            K2 = (I + 1) * Dm

            If Diff >= K1 And Diff <= K2 Then Return I
        Next I

        Return 0

    End Function

    ''' <summary>
    ''' Es una función ARCTANGENTE que toma valores entre 0 y 2*Pi
    ''' </summary>
    ''' <param name="X">Variable independiente</param>
    ''' <param name="Y">Variable dependiente</param>
    ''' <returns>Retorna el valor de la función arctangente</returns>
    Public Function Atan3(ByVal X As Double, ByVal Y As Double) As Double
        If X = 0 And Y = 0 Then
            Atan3 = 0
        Else
            Atan3 = Atn2(X, Y)
            If Atan3 < 0 Then Atan3 = CSng(6.283185308 + Atan3)
        End If

    End Function

    '    A= ROTOR(X,Y) = ATAN(Y/X) en dos dimensiones
    '
    'PARAMETROS:
    '       X > LOS VALORES DE ENTRADA, X e Y, ADMITEN CUALQUIER SIGNO
    '       Y                           
    '       A RETORNA EL VALOR DEL ARCO TANGENTE ENTRE 0 Y 2*PI

    Public Function Atn2(ByRef X As Double, ByRef Y As Double) As Double


        ' Angle of the point (X, Y) in [0, 2π], with (0, 0) giving 0. X = 1, Y = -1 gives 2π -
        ' π/4, and X = -1, Y = 1 gives π - π/4. The constants and CSng results are single
        ' precision, so results match System.Math.Atan2 to only about 7 digits.
        Select Case X
            Case 0
                Select Case Y
                    Case Is > 0
                        Atn2 = 1.5707963705062866 ' PI/2
                    Case Is < 0
                        Atn2 = 4.71238899230957 '(3 * Math.PI) / 2
                    Case Else
                        Atn2 = 0
                End Select

            Case Else
                Select Case Y
                    Case 0
                        Select Case X
                            Case Is > 0
                                Atn2 = 0
                            Case Is < 0
                                Atn2 = 3.1415927410125732 'PI
                            Case Else
                                Atn2 = 0
                        End Select

                    Case Else

                        Select Case X
                            Case Is > 0
                                Select Case Y
                                    Case Is > 0
                                        Atn2 = CSng(System.Math.Atan(Y / X))
                                    Case Else
                                        Atn2 = CSng(6.2831854820251465 - System.Math.Atan(System.Math.Abs(Y / X)))
                                End Select

                            Case Else
                                Select Case Y
                                    Case Is > 0
                                        Atn2 = CSng(3.1415927410125732 - System.Math.Atan(System.Math.Abs(Y / X)))
                                    Case Else
                                        Atn2 = CSng(3.1415927410125732 + System.Math.Atan(System.Math.Abs(Y / X)))
                                End Select
                        End Select
                End Select
        End Select

    End Function

End Module

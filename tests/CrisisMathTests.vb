Imports CMath = Crisis.Math.Math

''' <summary>
''' Checks the Crisis.Math routines through the CMath alias, each against a closed form or a known
''' moment.
''' </summary>
Public Class CrisisMathTests

    <Fact>
    Public Sub MagnitudeDensity()
        ' Truncated exponential on [4, 8] integrates to 1; 0 above the maximum.
        Dim y(41) As Double
        ' Arrays are used from index 1, so y(1) to y(41) hold x = 4.0, 4.1, ..., 8.0, and y(0)
        ' stays unused at zero.
        For i = 1 To 41
            y(i) = CMath.PM(4 + (i - 1) * 0.1, 4, 2, 8)
        Next
        ' 41 nodes spaced 0.1 make 40 panels, an even count as Simpson's one-third rule needs.
        Assert.Equal(1, CMath.SimpsonTercioVector(y, 41, 0.1), 4)
        Assert.Equal(0, CMath.PM(9, 4, 2, 8))
    End Sub

    <Fact>
    Public Sub LaguerreConcentrations()
        ' Gamma shape 3, rate 2: mean 1.5, second moment 3.
        Dim ak As Double = 3
        ' Three concentrations of a gamma law; the loop sums weight, weight·value and
        ' weight·value², which must give 1, shape/rate = 1.5 and shape(shape + 1)/rate² = 12/4 =
        ' 3.
        Dim c = CMath.LAGUER(3, ak, 2)
        Dim w = 0.0, m1 = 0.0, m2 = 0.0
        For i = 1 To 3
            w += c(i).Weight
            m1 += c(i).Weight * c(i).Value
            m2 += c(i).Weight * c(i).Value ^ 2
        Next
        Assert.Equal(1, w, 6)
        Assert.Equal(1.5, m1, 4)
        Assert.Equal(3, m2, 4)
    End Sub

    <Fact>
    Public Sub MullerRoots()
        ' (x - 1)(x - 2)(x - 3) = -6 + 11x - 6x^2 + x^3, coefficients from the constant up.
        Dim a() As Double = {0, -6, 11, -6, 1}
        Dim x(3) As Double
        Dim ier As Integer
        ' The roots come back in x(1) to x(3); ier receives a status the test does not check.
        CMath.RAIZ(a, 3, 4, x, 0.5, ier)
        Dim r = {x(1), x(2), x(3)}
        ' The roots can come back in any order, so they are sorted before comparing.
        Array.Sort(r)
        Assert.Equal(1, r(0), 5)
        Assert.Equal(2, r(1), 5)
        Assert.Equal(3, r(2), 5)
    End Sub

    <Fact>
    Public Sub SimpsonIntegrators()
        ' x^2 on [0, 2] with 5 nodes: exact 8/3.
        Dim v(5) As Double, m(5, 2) As Double
        ' Nodes x = 0, 0.5, ..., 2 fill index 1 to 5 of both the vector and column 1 of the
        ' matrix.
        For i = 1 To 5
            v(i) = ((i - 1) * 0.5) ^ 2
            m(i, 1) = v(i)
        Next
        Assert.Equal(8 / 3, CMath.SimpsonTercioVector(v, 5, 0.5), 9)
        Assert.Equal(8 / 3, CMath.SimpsonTercioMatriz(m, 1, 5, 0.5), 9)
        Assert.Equal(8 / 3, CMath.SimpsonTercioParcial(2, 0, 0, 1, 4, 1), 9)
        ' Partial range inside one panel and across panels: integral of x^2 is x^3/3.
        Dim a As Double = 0.25, b As Double = 0.75
        ' Both ends lie inside the first panel pair [0, 1]: (0.421875 - 0.015625)/3 = 0.1354167.
        Assert.Equal((b ^ 3 - a ^ 3) / 3, CMath.CalContriV(a, b, v, 0, 0.5, 5), 9)
        b = 1.75
        ' Now the range crosses into the second pair: (5.359375 - 0.015625)/3 = 1.78125.
        Assert.Equal((b ^ 3 - a ^ 3) / 3, CMath.CalContriV(a, b, v, 0, 0.5, 5), 9)
        ' The call must leave a as it was.
        Assert.Equal(0.25, a)
        a = 3 : b = 4
        ' A range wholly past the last node, x = 2, contributes nothing.
        Assert.Equal(0, CMath.CalContriV(a, b, v, 0, 0.5, 5))
        ' With 5 nodes from 0 in steps of 0.5, 0.3 maps to 1 and 1.5 to 3, while 5, past the last
        ' node, gives 0.
        Assert.Equal(1, CMath.SacaPi(0.3, 0, 5, 0.5))
        Assert.Equal(3, CMath.SacaPi(1.5, 0, 5, 0.5))
        Assert.Equal(0, CMath.SacaPi(5, 0, 5, 0.5))
    End Sub

    <Fact>
    Public Sub ArcTangents()
        ' The expected angles lie in [0, 2π): Atan3(1, -1) is 7π/4, Atn2(-1, 1) is 3π/4, Atn2(-1,
        ' -1) is 5π/4 and Atn2(0, 3) is π/2.
        Assert.Equal(2 * Math.PI - Math.PI / 4, CMath.Atan3(1, -1), 5)
        Assert.Equal(Math.PI - Math.PI / 4, CMath.Atn2(-1, 1), 5)
        Assert.Equal(Math.PI + Math.PI / 4, CMath.Atn2(-1, -1), 5)
        Assert.Equal(Math.PI / 2, CMath.Atn2(0, 3), 5)
        ' The origin, where the angle is undefined, gives 0.
        Assert.Equal(0, CMath.Atan3(0, 0))
    End Sub
End Class

''' <summary>
''' Checks the distribution classes reached through IRandom (normal, lognormal, gamma, beta and the
''' three-parameter Student), each untruncated and truncated. It then checks the VariableAleatoria
''' wrapper, which selects a distribution by TipoDistribucion, along with its two-point
''' concentrations, mixtures and the matching Funciones members. CheckDistribution is the shared
''' probe: it evaluates the CDF at a point, inverts the probability back, and compares the mean and
''' standard deviation within a tolerance. Trailing constructor arguments are truncation bounds, and
''' equal lower and upper bounds are expected to raise InvalidCastException. The expected numbers
''' come from the closed forms worked in the comments.
''' </summary>
Public Class RandomFunctionsTests

    ''' <summary>
    ''' The probability is compared to 3 decimals and the inverse to 2, so the inputs need only be
    ''' quantiles given to about four places.
    ''' </summary>
    Private Shared Sub CheckDistribution(rv As IRandom, x As Double, p As Double, mean As Double, sd As Double, tol As Double)
        Assert.Equal(p, rv.Distribucion(x), 3)
        Assert.Equal(x, rv.DistribucionInversa(p), 2)
        Assert.InRange(rv.Media, mean - tol, mean + tol)
        Assert.InRange(rv.DesviacionEstandar, sd - tol, sd + tol)
    End Sub

    <Fact>
    Public Sub NormalUntruncatedAndTruncated()
        ' 12 lies one standard deviation above 10, so F = Φ(1) = 0.8413.
        CheckDistribution(New INormal(10, 2), 12, 0.8413, 10, 2, 0.001)
        ' Truncated at the mean from below: mean 2/sqrt(2 pi), sd sqrt(1 - 2/pi).
        Dim half As New INormal(0, 1, 0)
        ' 0.6745 is the standard normal upper quartile; once the lower half is cut away, it
        ' becomes the median.
        CheckDistribution(half, 0.6745, 0.5, 0.7979, 0.6028, 0.002)
        ' Values below the truncation point have zero probability.
        Assert.Equal(0, half.Distribucion(-1), 6)
        Assert.Throws(Of InvalidCastException)(Function() New INormal(0, 1, 2, 2))
    End Sub

    <Fact>
    Public Sub LognormalUntruncatedAndTruncated()
        ' Median 1, log-sd 1: mean e^0.5, sd sqrt((e-1) e).
        CheckDistribution(New ILognormal(1, 1), 1, 0.5, 1.6487, 2.1612, 0.001)
        ' The bounds 0 and 1 keep only the mass below the median 1, which is half of it.
        Dim tr As New ILognormal(1, 1, 0, 1)
        Assert.Equal(1, tr.Distribucion(1), 6)
        ' e^-0.6745 is the untruncated lower quartile, 0.25; divided by the kept mass of 0.5, it
        ' becomes 0.5.
        Assert.Equal(0.5, tr.Distribucion(Math.Exp(-0.6745)), 3)
        ' Below the median: E[X | X < 1] = e^0.5 · Φ(-1) / Φ(0) = 1.648721 · 0.158655 / 0.5.
        Assert.Equal(0.523157, tr.Media, 5)
        Assert.Throws(Of InvalidCastException)(Function() New ILognormal(1, 1, 3, 3))
    End Sub

    <Fact>
    Public Sub GammaUntruncatedAndTruncated()
        ' Shape 1, rate 1 is the unit exponential: P(X <= ln 2) = 0.5.
        CheckDistribution(New IGamma(1, 1), Math.Log(2), 0.5, 1, 1, 0.001)
        ' Memoryless: truncated below at 1 it is 1 + Exp(1).
        Dim tr As New IGamma(1, 1, 1)
        ' 1 + Exp(1) has mean 2, standard deviation 1 and median 1 + ln 2.
        CheckDistribution(tr, 1 + Math.Log(2), 0.5, 2, 1, 0.002)
        Assert.Throws(Of InvalidCastException)(Function() New IGamma(1, 1, 5, 5))
    End Sub

    <Fact>
    Public Sub BetaThroughGeneralInverse()
        ' Beta(2, 2): symmetric, mean 0.5, variance 1/20; F(0.25) = 0.15625.
        CheckDistribution(New IBeta(2, 2), 0.25, 0.15625, 0.5, Math.Sqrt(0.05), 0.001)
        Dim b = IBeta.NewBetaFromMoments(0.5, 0.1)
        ' This agrees with A = m(m(1 − m)/s² − 1) = 0.5 · (0.25 / 0.01 − 1) = 12.
        Assert.Equal(12, b.A, 6)
        ' 2 lies beyond the support [0, 1], so the CDF is 1.
        Assert.Equal(1, b.Distribucion(2))
    End Sub

    <Fact>
    Public Sub StudentUntruncatedAndTruncated()
        ' Going by the variance comment, the arguments read as centre 5, scale 1 and K 5; by
        ' symmetry the median and mean sit at the centre.
        Dim s As New IStudent3(5, 1, 5)
        Assert.Equal(0.5, s.Distribucion(5), 6)
        Assert.Equal(5, s.DistribucionInversa(0.5), 2)
        Assert.Equal(5, s.Media, 6)
        ' Variance Beta^2 / (2K - 3) = 1/7.
        Assert.Equal(Math.Sqrt(1 / 7), s.DesviacionEstandar, 4)
        ' The fourth argument truncates below at the centre, 0.
        Dim tr As New IStudent3(0, 1, 5, 0)
        Assert.Equal(0, tr.Distribucion(0), 6)
        ' Density Γ(K) / (√π Γ(K - 0.5)) (1 + z²)^-K kept above 0: mean Γ(4) / (√π Γ(4.5)) =
        ' 6 / (1.772454 · 11.631728) = 0.291026; median where the untruncated F is 0.75, that is
        ' z = t(0.75; 9 degrees) / 3 = 0.702722 / 3 = 0.234241.
        Assert.Equal(0.291026, tr.Media, 5)
        Assert.Equal(0.234241, tr.DistribucionInversa(0.5), 3)
        Assert.Throws(Of InvalidCastException)(Function() New IStudent3(0, 1, 5, 1, 1))
    End Sub

    <Fact>
    Public Sub VariableAleatoriaProbabilities()
        Dim v As New VariableAleatoria(TipoDistribucion.Normal)
        ' The Llena arguments are central value, dispersion, lower and upper bounds, weight, type
        ' and truncation flag; here it is an untruncated normal with mean 10 and sd 2.
        v.Llena(10, 2, 0, 0, 1, TipoDistribucion.Normal, False)
        Assert.Equal(0.8413, v.ProbNoEx(12), 3)
        ' ProbEx is the complement of ProbNoEx: 1 − 0.8413.
        Assert.Equal(0.1587, v.ProbEx(12), 3)
        Assert.Equal(12, v.InverseCDF(0.8413), 1)
        v.Llena(1, 1, 0, 0, 1, TipoDistribucion.LogNormal, False)
        Assert.Equal(0.5, v.ProbNoEx(1), 3)
        Assert.Equal(1, v.InverseCDF(0.5), 2)
        ' A mean of 0.5 and sd of √0.05 give Beta(2, 2): a = 0.5 · (0.25 / 0.05 − 1) = 2.
        v.Llena(0.5, Math.Sqrt(0.05), 0, 0, 1, TipoDistribucion.Beta, False)
        Assert.Equal(0.15625, v.ProbNoEx(0.25), 3)
        Assert.Equal(0.25, v.InverseCDF(0.15625), 2)
        v.Llena(1, 1, 0, 0, 1, TipoDistribucion.Gamma, False)
        Assert.Equal(0.5, v.ProbNoEx(Math.Log(2)), 3)
        Assert.Equal(Math.Log(2), v.InverseCDF(0.5), 2)
        ' Zero dispersion: all the mass at 5.
        v.Llena(5, 0, 0, 0, 1, TipoDistribucion.Gamma, False)
        Assert.Equal({0.0, 1.0}, {v.ProbNoEx(4), v.ProbNoEx(6)})
        ' Coefficient of variation 3: P(X <= 31) = 0.99897, so 0.9995 lies past Central + 10·Dispersion.
        Dim wide As New VariableAleatoria(TipoDistribucion.Gamma)
        wide.Llena(1, 3, 0, 0, 1, TipoDistribucion.Gamma, False)
        Assert.Equal(0.99897, wide.ProbNoEx(31), 5)
        ' Running InverseCDF on another task with a 10 s limit turns a search that never ends into
        ' a failed assertion rather than a hung run.
        Dim q = Task.Run(Function() wide.InverseCDF(0.9995))
        Assert.True(q.Wait(10000))
        ' The quantile is checked by mapping it back through ProbNoEx rather than against a fixed
        ' value.
        Assert.InRange(wide.ProbNoEx(q.Result), 0.9994, 0.9996)
        ' Truncated normal to [10, 20]: half the mass below 10 is removed.
        v.Llena(10, 2, 10, 20, 1, TipoDistribucion.Normal, True)
        Assert.Equal(0, v.ProbNoEx(9))
        Assert.Equal(1, v.ProbNoEx(21))
        ' (Φ(1) − Φ(0)) / (Φ(5) − Φ(0)) = 0.3413 / 0.5 = 0.6826, since the bound 20 lies five
        ' deviations up.
        Assert.Equal(0.6826, v.ProbNoEx(12), 3)
        Assert.Equal(12, v.InverseCDF(0.6826), 1)
    End Sub

    <Fact>
    Public Sub ConcentrationsAndMixtures()
        Dim v As New VariableAleatoria(TipoDistribucion.Normal)
        v.Llena(0, 1, 0, 0, 1, TipoDistribucion.Normal, False)
        ' The points ±1 with weight 0.5 each match mean 0 and variance 1. Their order is not
        ' fixed, hence Min and Max.
        Dim c = v.SacaDosConcentraciones()
        Assert.Equal(-1, Math.Min(c(1).Value, c(2).Value), 6)
        Assert.Equal(1, Math.Max(c(1).Value, c(2).Value), 6)
        Assert.Equal(0.5, c(1).Weight, 6)
        c = Funciones.SacaDosConcentraciones(v)
        Assert.Equal(0.5, c(2).Weight, 6)
        Assert.Equal(1, Math.Abs(c(2).Value), 6)
        ' Gamma mean 2 sd 1: M2 = 5, M3 = 15 reproduced by the two points.
        v.Llena(2, 1, 0, 0, 1, TipoDistribucion.Gamma, False)
        c = v.SacaDosConcentraciones()
        ' MomentosDeConcentraciones(c, n) gives the n-th raw moment of the weighted points. M2 = 1
        ' + 2² = 5, and for the gamma of shape 4 and scale 0.5, M3 = 4·5·6·0.125 = 15.
        Assert.Equal(5, ProbabilityConcentration.MomentosDeConcentraciones(c, 2), 6)
        Assert.Equal(15, Funciones.MomentosDeConcentraciones(Funciones.SacaDosConcentraciones(v), 3), 6)
        ' The shared overload takes an IRandom directly: M1 = 3 and M2 = 2² + 3² = 13.
        c = VariableAleatoria.SacaDosConcentraciones(New INormal(3, 2))
        Assert.Equal(3, ProbabilityConcentration.MomentosDeConcentraciones(c, 1), 6)
        Assert.Equal(13, ProbabilityConcentration.MomentosDeConcentraciones(c, 2), 6)
        ' Zero dispersion collapses the distribution to one point at 4 carrying all the weight.
        v.Llena(4, 0, 0, 0, 1, TipoDistribucion.LogNormal, False)
        c = v.SacaDosConcentraciones()
        Assert.Equal(4, c(1).Value)
        Assert.Equal(1, c(1).Weight)

        ' Elements 1 and 2 are used without New, which works only because VariableAleatoria is a
        ' value type; element 0 is left unused.
        Dim mix(2) As VariableAleatoria
        mix(1).Llena(0, 1, 0, 0, 0.5, TipoDistribucion.Normal, False)
        mix(2).Llena(2, 1, 0, 0, 0.5, TipoDistribucion.Normal, False)
        ' An equal-weight mixture of N(0, 1) and N(2, 1) has mean 1 and variance 0.5·(1 + 0) +
        ' 0.5·(1 + 4) − 1 = 2.
        For Each r In {VariableAleatoria.CombinaMedia(mix), Funciones.CombinaMedia(mix)}
            Assert.Equal(1, r.Central, 9)
            Assert.Equal(Math.Sqrt(2), r.Dispersion, 9)
        Next
    End Sub

    <Fact>
    Public Sub FuncionesModule()
        Assert.Equal(0.5, Funciones.FNorAc(0), 6)
        Assert.Equal(0.975, Funciones.FNorAc(1.96), 3)
        Assert.Equal(1.96, Funciones.FNorInv(0.975), 2)
        Assert.Equal(-1.96, Funciones.FNorInv(0.025), 2)
        Assert.Equal(0.15625, Funciones.BetaAcumulada(2, 2, 0.25), 5)
        ' For shape 1 at 1 this is 1 − e^-1; for shape 2 at 2 it is 1 − e^-2(1 + 2).
        Assert.Equal(1 - Math.Exp(-1), Funciones.GammaAcumulada(1, 1), 6)
        Assert.Equal(1 - 3 * Math.Exp(-2), Funciones.GammaAcumulada(2, 2), 6)
        ' A negative value returns 0 rather than failing.
        Assert.Equal(0, Funciones.GammaAcumulada(-1, 2))
        Dim a, b As Double
        ' A symmetric mean of 0.5 with sd 0.1 gives A = B = 12, the same as NewBetaFromMoments.
        Funciones.ObtenerAyBdeBeta(0.5, 0.1, a, b)
        Assert.Equal(12, a, 6)
        Assert.Equal(12, b, 6)
        ' A spread too large for the mean is capped: (0.9 / 0.5)² = 3.24 > 1 / 0.5 - 1 = 1 becomes
        ' 0.99, so A = (1 - 0.5 - 0.5 · 0.99) / 0.99 = 0.005 / 0.99 and B = A.
        Funciones.ObtenerAyBdeBeta(0.5, 0.9, a, b)
        Assert.Equal(0.005 / 0.99, a, 12)
        Assert.Equal(a, b)
        ' The two calls take the same numbers in different orders, and both yield Poisson
        ' probabilities for mean 2: e^-2, 2e^-2 and 2e^-2 for counts 0, 1 and 2.
        For Each p In {Funciones.ProbPoisson(2, 1, 2), VariableAleatoria.ProbPoisson(2, 2, 1)}
            Assert.Equal(0.1353, p(0), 4)
            Assert.Equal(0.2707, p(1), 4)
            Assert.Equal(0.2707, p(2), 4)
        Next
    End Sub
End Class

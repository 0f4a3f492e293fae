Imports System.IO
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.SiteEffects

Public Class SiteEffectsTests

    ''' <summary>
    ''' Levels and periods are 1-based after a 0 placeholder, and each value depends only on quake
    ''' type and level, not on period.
    ''' </summary>
    Private Shared Function TwoTypes() As FTSitioSismo
        ' Two quake types, levels 0.1 and 0.3, periods 0.5, 1 and 2.
        Dim ft As New FTSitioSismo(2, {0, 0.1, 0.3}, {0, 0.5, 1, 2})
        For k = 1 To 3
            ft.SetFTValue(1, 1, k, 1)
            ft.SetFTValue(1, 2, k, 3)
            ft.SetFTValue(2, 1, k, 2)
            ft.SetFTValue(2, 2, k, 5)
        Next
        Return ft
    End Function

    <Fact>
    Public Sub TransferFunctions()
        Dim ft = TwoTypes()
        Assert.Equal(5, ft.GetFTValue(2, 2, 3))
        ' Type 3 lies beyond the two types, and level 0 and period 4 are out of range.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ft.SetFTValue(3, 1, 1, 0))
        Assert.Throws(Of IndexOutOfRangeException)(Function() ft.GetFTValue(1, 0, 1))
        Assert.Throws(Of IndexOutOfRangeException)(Function() ft.GetFTValue(1, 1, 4))
        ' The default property returns the period at a 1-based position: ft(2) is 1.
        Assert.Equal(1, ft(2))
        Assert.Throws(Of IndexOutOfRangeException)(Function() ft(0))

        ' The first argument is a period position. Levels are interpolated linearly and clamped at
        ' the ends: 0.01 takes level 0.1's value of 1, 0.9 takes level 0.3's value of 3, and 0.15
        ' gives 1 + 0.25·(3 − 1) = 1.5.
        Assert.Equal(1, ft.GetAmplitude(2, 0.01, 1), 6)
        Assert.Equal(3, ft.GetAmplitude(2, 0.9, 1), 6)
        Assert.Equal(1.5, ft.GetAmplitude(2, 0.15, 1), 6)
        ' Type 0 is the mean of both types: (1.5 + 2.75) / 2.
        Assert.Equal(2.125, ft.GetAmplitude(2, 0.15, 0), 6)
        ' With a single level, the value holds at any intensity; the type argument is omitted
        ' here.
        Dim oneLevel As New FTSitioSismo(1, {0, 0.2}, {0, 1})
        oneLevel.SetFTValue(1, 1, 1, 4)
        Assert.Equal(4, oneLevel.GetAmplitude(1, 0.7), 6)

        Dim copy As New FTSitioSismo()
        ' Iguala copies the values, so zeroing the source with HazNula leaves the copy unchanged.
        copy.Iguala(ft)
        ft.HazNula()
        Assert.Equal(0, ft.GetAmplitude(1, 0.2), 6)
        Assert.Equal(5, copy.GetFTValue(2, 2, 1))
        ft.HazUnitaria()
        Assert.Equal(1, ft.GetAmplitude(3, 0.2, 2), 6)

        For Each suelo As Byte In {1, 2, 3}
            ' FTFuera builds a one-type, one-level function for each soil over the given periods,
            ' and every tabulated value is at least 1.
            Dim f = FTSitioSismo.FTFuera(suelo, {0, 0.1, 0.5, 1, 3})
            Assert.Equal(suelo, f.TipoDeSuelo)
            For k = 1 To 4
                Assert.True(f.GetFTValue(1, 1, k) >= 1)
            Next
        Next
        ' At T = 0.5 (period 2): (1 + 25·0.5^1.5) / (1 + 35·0.5^2.94) = 9.83883 / 5.56078 = 1.76933;
        ' soil 2: (1 + 23·0.5^1.8) / (1 + 22·0.5^3.35) / 1.76933 = 7.60501 / 3.15761 / 1.76933 = 1.36124;
        ' soil 3: (0.9 + 8.6·0.5^1.2) / (1 + 5·0.5^2.8) / 1.76933 = 4.64337 / 1.71794 / 1.76933 = 1.52763.
        Assert.Equal(1.36124, FTSitioSismo.FTFuera(2, {0, 0.1, 0.5, 1, 3}).GetFTValue(1, 1, 2), 5)
        Assert.Equal(1.52763, FTSitioSismo.FTFuera(3, {0, 0.1, 0.5, 1, 3}).GetFTValue(1, 1, 2), 5)
    End Sub

    <Fact>
    Public Sub AmplificationCurves()
        Dim ft = TwoTypes()
        ' There is one curve per pair of type and level, 2 × 2 = 4. Index 3 is type 2, level 2, so
        ' its period 2 reads back as 7.
        Dim curvas = ft.CurvasAmplificacion
        Assert.Equal(4, curvas.Count)
        curvas(3).Amplificacion(2) = 7
        ft.CurvasAmplificacion = curvas
        Assert.Equal(7, ft.GetFTValue(2, 2, 2))
        ' An empty object takes the sizes of the levels and periods given before the curves.
        Dim loaded As New FTSitioSismo()
        loaded.PeriodosXml = ft.PeriodosXml
        loaded.NivelesXml = ft.NivelesXml
        loaded.CurvasAmplificacion = curvas
        Assert.Equal(7, loaded.GetFTValue(2, 2, 2))
        curvas.RemoveAt(0)
        ' A list one curve short no longer matches the sizes and is rejected.
        Assert.Throws(Of Exception)(Sub() ft.CurvasAmplificacion = curvas)
    End Sub

    Private Shared Function TempBase() As String
        Return Path.Combine(Path.GetTempPath(), "site" & Guid.NewGuid().ToString("N"))
    End Function

    Private Shared Sub WriteGrid(fileName As String, value As Double, xhi As Double)
        ' Builds a 4 by 4 single-precision grid filled with one value, spanning x from 0 to xhi,
        ' and writes it as a single GRN record.
        Dim g As New ModGRN(TipoVariable.Float_4, 4, 4, 0, xhi, 0, 10, 0)
        For i = 1 To 4
            For j = 1 To 4
                g.SetZValue(i, j, value)
            Next
        Next
        Using fs As New FileStream(fileName, FileMode.Create)
            g.WriteNextGRN(fs)
        End Using
    End Sub

    <Fact>
    Public Sub SimpleGrid()
        Dim base = TempBase()
        Dim malla As New MallaSimple()
        ' With neither file present, OpenRead returns one message for each missing file.
        Dim msgs = malla.OpenRead(base)
        Assert.Equal(2, msgs.Count)
        Assert.Contains(".grd", CStr(msgs(0)))
        Assert.Contains(".ft", CStr(msgs(1)))
        WriteGrid(base & ".grd", 0, 10)
        ' The text holds the period count, then one line per period with its amplitude.
        File.WriteAllText(base & ".ft", "3" & vbLf & "0.1, 1" & vbLf & "1.0, 10" & vbLf & "2.0, 10" & vbLf)
        Assert.Empty(malla.OpenRead(base))
        Assert.Equal(3, malla.NumPeriodos)
        Assert.Equal(10, malla.MyGridHeader.Xhi)
        ' 0.05 lies below the first tabulated period and 5 beyond the last, so each takes the
        ' nearest end value; 0.316 falls between 0.1 and 1.0.
        Dim efectos = malla.GetSiteEffectsFromGrid(New PointType(5, 5), {0, 0.05, 0.316, 5})
        Assert.Equal(1, efectos.GetAmplitude(1), 5)
        Assert.Equal(3.16, efectos.GetAmplitude(2), 2)
        Assert.Equal(10, efectos.GetAmplitude(3), 5)
        ' x = 50 is outside the grid's 0 to 10 span, which yields a neutral amplitude of 1.
        efectos = malla.GetSiteEffectsFromGrid(New PointType(50, 5), {0, 0.05, 0.316})
        Assert.Equal(1, efectos.GetAmplitude(2), 9)
        malla.Close()
        ' After Close, NumPeriodos reads -1.
        Assert.Equal(-1, malla.NumPeriodos)
    End Sub

    <Fact>
    Public Sub HydroGrid()
        Dim base = TempBase()
        ' For this grid type, the .ft file is itself a GRN grid holding 20 over x from 0 to 30.
        WriteGrid(base & ".ft", 20, 30)
        FileTypesTests.WriteRegions(base)
        Dim malla As New MallaESHidro()
        Assert.Empty(malla.OpenRead(base))
        Assert.Equal(30, malla.MyGridHeader.Xhi)
        ' Exposure 20 / 10 = 2 times 1.56·(UU / BB)^AA with UU = 2/3 · 30 = 20.
        Dim p() As Double = {0, 30}
        Assert.Equal(2 * 1.56 * (20 / 245) ^ 0.099, malla.GetSiteEffectsFromGrid(New PointType(5, 5), p).GetAmplitude(), 5)
        Assert.Equal(2 * 1.56 * (20 / 315) ^ 0.128, malla.GetSiteEffectsFromGrid(New PointType(25, 5), p).GetAmplitude(), 5)
        ' At x = 15 only the plain 2 × 1.56 remains, while at x = 5 and x = 25 the regions from
        ' WriteRegions supply different divisors and exponents.
        Assert.Equal(2 * 1.56, malla.GetSiteEffectsFromGrid(New PointType(15, 5), p).GetAmplitude(), 5)
        Assert.Equal(0, malla.PeriodoDeSitio(New PointType(5, 5)))

        Dim other = TempBase()
        WriteGrid(other & ".ft", 20, 30)
        FileTypesTests.WriteRegions(other, "OTHER")
        ' Regions written with a different field name make OpenRead return a single message.
        Assert.Equal({"El shape de áreas urbanas no contiene el campo ID_RUG"}, New MallaESHidro().OpenRead(other).ToArray())
    End Sub
End Class

Imports System.Drawing
Imports System.IO
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports WELTEZO.FileTypes
Imports WELTEZO.HazardGrid

' WinForms under Mono wants one UI thread: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes a three-scenario hazard file and checks reading back, lookups, hazard maps, drawing, the
''' metadata dialog and rate interpolation.
''' </summary>
Public Class HazardGridTests

    ''' <summary>
    ''' Each grid is 11×11 over xlo..xlo + 1 by 19..20, so node spacing is 0.1; moment 1 takes the
    ''' given mean and moment 2 takes 0.5 everywhere.
    ''' </summary>
    Private Shared Function Scenario(k As Integer, name As String, frequency As Double, xlo As Double, mean As Func(Of Integer, Integer, Double)) As EscenarioNormal
        Dim esc As New EscenarioNormal(1, 2, frequency, name)
        esc.mvarGrids(1, 1) = New ModGRN(TipoVariable.Float_4, 11, 11, xlo, xlo + 1, 19, 20, 0)
        esc.mvarGrids(1, 2) = New ModGRN(TipoVariable.Float_4, 11, 11, xlo, xlo + 1, 19, 20, 0)
        For i = 1 To 11
            For j = 1 To 11
                esc.mvarGrids(1, 1).SetZValue(i, j, mean(i, j))
                esc.mvarGrids(1, 2).SetZValue(i, j, 0.5)
            Next
        Next
        Return esc
    End Function

    ''' <summary>
    ''' Three flood scenarios: (i + j)/10 over [-99, -98] × [19, 20]; twice that one degree west;
    ''' and, built on a GridHeader, 1 in the west half and 4 in the east half.
    ''' </summary>
    Friend Shared Function WriteAME() As String
        Dim md As New WELTEZO.MetadatosCAPRA
        md.mvarIntensidades = {New WELTEZO.IntensidadCAPRA With {.Descripcion = "Flood depth"}}
        ' One intensity with two moments, matching the scenarios' grid arrays.
        Dim ame As New AMENormal(Enumeraciones.TipoAmenaza.InundacionCota, 1, 2, WELTEZO.RandomFunctions.TipoDistribucion.LogNormal, TipoVariable.Float_4, md)
        Dim path = IO.Path.GetTempFileName()
        ' Scenarios are added between OpenWrite and Close and are numbered 1 to 3 in that order.
        ame.OpenWrite(path)
        ame.AddScenario(Scenario(1, "one", 0.1, -99, Function(i, j) (i + j) / 10))
        ame.AddScenario(Scenario(2, "two", 0.01, -99.5, Function(i, j) 2 * (i + j) / 10))
        ' Built on a header, this scenario comes with its grids already allocated.
        Dim third As New EscenarioNormal(1, 2, 0.001, "three", New GridHeader(11, 11, -99, -98, 19, 20, 0, 0), TipoVariable.Float_4)
        For i = 1 To 11
            For j = 1 To 11
                ' i ≤ 6 covers x up to -98.5, the west half.
                third.mvarGrids(1, 1).SetZValue(i, j, If(i <= 6, 1, 4))
                third.mvarGrids(1, 2).SetZValue(i, j, 0.5)
            Next
        Next
        ame.AddScenario(third)
        ame.Close()
        Return path
    End Function

    <Fact>
    Public Sub WriteAndReadBack()
        Dim path = WriteAME()
        Dim ame As New AMENormal()
        Assert.True(ame.OpenRead(path))
        Assert.Equal(3, ame.NumScenarios)
        Assert.Equal(2, ame.NumMoments)
        Assert.Equal(Enumeraciones.TipoAmenaza.InundacionCota, ame.HazardType)
        Assert.Equal("Flood depth", ame.Metadata.mvarIntensidades(0).Descripcion)
        Assert.Equal({"one", "two", "three"}, {ame.ScenarioName(1), ame.ScenarioName(2), ame.ScenarioName(3)})
        Assert.Equal(0.01, ame.Frequency(2))
        Dim b = ame.BoundsXY
        ' The bounds join every scenario: scenario 2 starts at -99.5.
        Assert.Equal({-99.5, -98.0, 19.0, 20.0}, {b.Xmin, b.Xmax, b.Ymin, b.Ymax})

        ' Node (5.5, 4.5) of scenario 1: (5.5 + 4.5) / 10.
        Assert.Equal(1, ame.GetIntensidad(1, 1, 1, New PointType(-98.55, 19.35)), 5)
        ' In scenario 2, -99.05 is node 5.5 from -99.5, giving 2·(5.5 + 4.5)/10 = 2.
        Assert.Equal(2, ame.GetIntensidad(2, 1, 1, New PointType(-99.05, 19.35)), 5)
        ' -99.2 lies west of scenario 1's grid, which starts at -99.
        Assert.True(Double.IsNaN(ame.GetIntensidad(1, 1, 1, New PointType(-99.2, 19.35))))
        ' Scenario 4, intensity 2 and moment 3 each lie past what was written.
        Assert.Throws(Of IndexOutOfRangeException)(Function() ame.GetIntensidad(4, 1, 1, New PointType(-98.5, 19.5)))
        Assert.Throws(Of IndexOutOfRangeException)(Function() ame.GetIntensidad(1, 2, 1, New PointType(-98.5, 19.5)))
        Assert.Throws(Of IndexOutOfRangeException)(Function() ame.GetIntensidad(1, 1, 3, New PointType(-98.5, 19.5)))

        Dim grid(,) As Double = Nothing
        ' The grid is loaded as the current scenario; node (3, 4) is (3 + 4)/10 = 0.7.
        ame.GetIntensityGrid(grid, 1, 1, 1)
        Assert.Equal(0.7, grid(3, 4), 5)
        Assert.Equal(1, ame.CurrentScenarioNumber)
        Assert.Equal(-98, ame.CurrentScenarioGridHeader(1, 1).Xhi)
        ame.ReadScenario(2)
        Dim all = ame.GetBoundsXYZ(1, 1)
        ' The x range spans every scenario; Zhi 4.4 is scenario 2's largest mean, 2·22/10.
        Assert.Equal({-99.5, -98.0, 0.0, 4.4}, {all.Xlo, all.Xhi, Math.Round(all.Zlo, 5), Math.Round(all.Zhi, 5)})
        Assert.Equal(2, ame.CurrentScenarioNumber)
        Assert.Equal("two", DirectCast(ame.CurrentScenario, EscenarioNormal).mvarName)
        Assert.Equal("two", ame.currentScenarioName)
        Assert.Throws(Of IndexOutOfRangeException)(Sub() ame.ReadScenario(0))
        ame.Close()

        Assert.False(New AMENormal().OpenRead(path & ".missing"))
        Dim other = IO.Path.GetTempFileName()
        ' A length-prefixed type string unlike the expected one, followed by filler, must make
        ' OpenRead return False.
        Using w As New BinaryWriter(File.Create(other))
            w.Write("WELTEZO.HazardGrid.Other")
            w.Write(New Byte(200) {})
        End Using
        Assert.False(New AMENormal().OpenRead(other))
    End Sub

    <Fact>
    Public Sub HazardMaps()
        Dim ame As New AMENormal()
        Assert.True(ame.OpenRead(WriteAME()))
        Dim last As Double = 0
        AddHandler ame.TerminoEscenarioAmenaza, Sub(p) last = p
        ' A 5×5 calculation mesh over the same square as scenario 1, spacing 0.25.
        Dim malla As New Crisis.GeneralClasses.Clases.MallaCalculo With {.Nlo = 5, .Nla = 5, .Loi = -99, .Lof = -98, .Lai = 19, .Laf = 20}
        ' The return periods are used from index 1; the -1 entry produces no map.
        Dim maps = ame.ComputeHazardMaps(malla, 1, {0, 10, 100, -1}, 20, 0, 10, Nothing)
        Assert.Equal(100, last, 6)
        Assert.Equal(3, maps.Length - 1)
        Assert.Null(maps(3))
        Assert.Equal(5, maps(1).Nx)
        For i = 1 To 5
            For j = 1 To 5
                Assert.True(maps(1).GetZ(i, j) > 0)
                ' The longer return period always gives the deeper map.
                Assert.True(maps(2).GetZ(i, j) > maps(1).GetZ(i, j))
            Next
        Next
        ' Rate(z) = 0.1·P1 + 0.01·P2 + 0.001·P3, Pk = 1 - Φ(ln(z / median k) / 0.5), at the levels
        ' z = 0.01·10^(4(k - 1)/19), k = 1..20; ln z is interpolated against ln rate at 1/T.
        ' Node (1, 1) = (-99, 19), medians 0.2, 1.4, 1: levels 5 and 6 (0.069519, 0.112884) have
        ' rates 0.109272 and 0.098367, so the 10-year depth is 0.104632.
        Assert.Equal(0.104632, maps(1).GetZ(1, 1), 0.00001)
        ' Node (2, 2) = (-98.75, 19.25), medians 0.7, 2.4, 1: levels 11 and 12 (1.274275, 2.069138)
        ' have rates 0.020831 and 0.007749, so the 100-year depth is 1.825958.
        Assert.Equal(1.825958, maps(2).GetZ(2, 2), 0.00001)
        ' With only the unused element, there is no map to compute.
        Assert.Null(ame.ComputeHazardMaps(malla, 1, {0}, 20, 0, 10, Nothing))
    End Sub

    <Fact>
    Public Sub Drawing()
        Dim ame As New AMENormal()
        Assert.True(ame.OpenRead(WriteAME()))
        Dim ce = ColorStructure.FromColor1ToColor2(Color.Blue, Color.Red)
        Dim zoom As New BoundingBox(-99, -98, 19, 20)
        ' Scenario 3 at 100 pixels over one degree: pixel 20 is -98.8, value 1, so blue; pixel 80
        ' is -98.2, value 4, so red.
        Dim bm = ame.DrawPureBitMap(100, 80, zoom, 3, 1, 1, ce)
        Assert.Equal(New Size(100, 80), bm.Size)
        Assert.Equal(Color.Blue.ToArgb(), bm.GetPixel(20, 40).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), bm.GetPixel(80, 40).ToArgb())
        ' Pixel 50 is -99.5, west of scenario 3, so the black background shows; pixel 180 is
        ' -98.2, so red.
        Dim g As New GraficaWELTEZO(New BoundingBox(-100, -98, 19, 20), 200, 100, Color.Black, New Font(FontFamily.GenericSansSerif, 8))
        ame.DrawBitMap(g, 3, 1, 1, ce)
        Assert.Equal(Color.Black.ToArgb(), g.BM.GetPixel(50, 50).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), g.BM.GetPixel(180, 50).ToArgb())
    End Sub

    <Fact>
    Public Sub MetadataDialog()
        Dim ame As New AMENormal()
        Assert.True(ame.OpenRead(WriteAME()))
        Dim shown = False
        ' DisplayMetadata returns only once its form closes, so a timer on the same message loop
        ' looks for the read-only description box and closes every open form.
        Using t As New Windows.Forms.Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   For Each f As Windows.Forms.Form In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).ToList()
                                       shown = shown Or f.Controls(0).Controls.OfType(Of Windows.Forms.TextBox).Any(Function(b) b.Text = "Flood depth" And b.ReadOnly)
                                       f.Close()
                                   Next
                               End Sub
            t.Start()
            ame.DisplayMetadata()
        End Using
        Assert.True(shown)
    End Sub

    <Fact>
    Public Sub InterpolationOfRates()
        ' Log intensities for levels 1, 10 and 100, used from index 1.
        Dim ln() As Double = {0, Math.Log(1), Math.Log(10), Math.Log(100)}
        Dim err As Integer
        ' Rates 1, 0.01 and 0.0001 at those levels; 0.1 lies halfway in log, giving √10 and err 0.
        Assert.Equal(Math.Sqrt(10), Crisis.GeneralFunctions.AInterpola(ln, {0, 1, 0.01, 0.0001}, 3, 0.1, err), 9)
        Assert.Equal(0, err)
        ' A rate above the largest gives 0 with err 1; one below the smallest gives the last
        ' level, 100, with err 2.
        Assert.Equal(0, Crisis.GeneralFunctions.AInterpola(ln, {0, 1, 0.01, 0.0001}, 3, 2, err))
        Assert.Equal(1, err)
        Assert.Equal(100, Crisis.GeneralFunctions.AInterpola(ln, {0, 1, 0.01, 0.0001}, 3, 0.00001, err), 9)
        Assert.Equal(2, err)
        ' Rates that do not fall steadily still give a finite value, here between 10 and 100.
        Dim v = Crisis.GeneralFunctions.AInterpola(ln, {0, 1, 0.5, 0}, 3, 0.25, err)
        Assert.False(Double.IsNaN(v))
        Assert.InRange(v, 10, 100)
        Dim o As New Crisis.Attenuation.Attenuation.Ordenadas()
        o.Llena(0.01, 100, 1, "Nothing")
        ' SetNA is shared and is called after Llena, yet the levels read back use 5 steps,
        ' log-spaced by factors of 10 from 0.01 to 100.
        Crisis.Attenuation.Attenuation.Ordenadas.SetNA(5)
        Assert.Equal({0.01, 0.1, 1.0, 10.0, 100.0}, Enumerable.Range(1, 5).Select(Function(k) Math.Round(o.IntensityLevel(k), 9)).ToArray())
    End Sub
End Class

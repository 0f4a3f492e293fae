Imports System.Drawing
Imports System.IO
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports WELTEZO.FileTypes
Imports WELTEZO.MiniGraph

''' <summary>
''' Checks color scales, axis limits, map tiles, MiniGRAPH plots and grid drawing.
''' </summary>
Public Class GraphTests

    ''' <summary>
    ''' Colors are compared through ToArgb because Color equality also compares names, so Color.Red
    ''' would differ from an equal FromArgb color.
    ''' </summary>
    Private Shared Sub SameColor(expected As Color, actual As Color)
        Assert.Equal(expected.ToArgb(), actual.ToArgb())
    End Sub

    <Fact>
    Public Sub ColorScales()
        ' With the range 0 to 10 passed as the later calls do, values outside are held to the end
        ' colors and 5 falls halfway, R 127 or 128 depending on rounding.
        Dim ce = ColorStructure.FromColor1ToColor2(Color.Black, Color.White)
        SameColor(Color.Black, ce.GetColor(0, 10, 0))
        SameColor(Color.White, ce.GetColor(10, 10, 0))
        SameColor(Color.White, ce.GetColor(50, 10, 0))
        SameColor(Color.Black, ce.GetColor(-5, 10, 0))
        Assert.InRange(CInt(ce.GetColor(5, 10, 0).R), 127, 128)
        Dim d = ColorStructure.DefaultStructure()
        ' Between levels 0.1 (0, 200, 200) and 0.3 (0, 128, 64): halfway is (0, 164, 132).
        SameColor(Color.FromArgb(0, 164, 132), d.GetColor(0.2, 1, 0))
        ' The top of the default scale is red.
        SameColor(Color.FromArgb(255, 0, 0), d.GetColor(1, 1, 0))
        ' The bottom of CapraTopo is black at alpha 128, and RedBlue gives its argument as the
        ' alpha, blue at the top and white in the middle.
        SameColor(Color.FromArgb(128, 0, 0, 0), ColorStructure.CapraTopoStructure().GetColor(0, 1, 0))
        SameColor(Color.FromArgb(60, 0, 0, 255), ColorStructure.RedBlueStructure(60).GetColor(1, 1, 0))
        SameColor(Color.FromArgb(255, 255, 255), ColorStructure.RedBlueStructure(255).GetColor(0.5, 1, 0))
        SameColor(Color.Yellow, ColorStructure.MicrozoningStructure().GetColor(0, 1, 0))

        ' Opacidad sets the alpha of every color the scale returns.
        d.Opacidad = 100
        Assert.Equal(100, d.GetColor(1, 1, 0).A)
        ' Copying ColorCode and Niveles is enough to reproduce the scale.
        Dim copy As New ColorStructure With {.ColorCode = d.ColorCode, .Niveles = d.Niveles}
        SameColor(d.GetColor(1, 1, 0), copy.GetColor(1, 1, 0))
        ' Changing the number of colors resizes both the color and the level arrays.
        d.NumColores = 2
        Assert.Equal(2, d.Colores.Length)
        Assert.Equal(2, d.Niveles.Length)
        ' A new, unset structure gives black.
        SameColor(Color.Black, New ColorStructure().GetColor(1, 2, 0))
    End Sub

    <Fact>
    Public Sub AxisLimits()
        Dim lo As Double = 0, hi As Double = 37, n As Integer, dx As Double
        ' LimGraf widens lo and hi to round values and returns the tick count and step through its
        ' ByRef arguments: 0..37 becomes 0..40 in 5 ticks of 10.
        Graficas.LimGraf(lo, hi, n, dx)
        Assert.Equal({0.0, 40.0, 10.0}, {lo, hi, dx})
        Assert.Equal(5, n)
        ' |-1.5| is the larger: e = Int(log10 1.5 - 0.3) = -1, so -1.5..1.2 in steps of 0.1 gives 28
        ' ticks; doubling the step: 0.2 gives 15 (hi 1.3), 0.4 gives 8 (hi -1.5 + 7 x 0.4 = 1.3).
        lo = -1.5 : hi = 1.2
        Graficas.LimGraf(lo, hi, n, dx)
        ' The bounds are built from repeated sums, so they are rounded before comparing.
        Assert.Equal({-1.5, 1.3, 0.4}, {lo, hi, dx}.Select(Function(v) Math.Round(v, 6)).ToArray())
        Assert.Equal(8, n)
        ' e = Int(log10 5 - 0.3) = 0: equal bounds spread to 4.5..5.5 with step 1 (2 ticks); halving
        ' the step: 0.5 gives 3, 0.25 gives 5.
        lo = 5 : hi = 5
        Graficas.LimGraf(lo, hi, n, dx)
        Assert.Equal({4.5, 5.5, 0.25}, {lo, hi, dx})
        Assert.Equal(5, n)
    End Sub

    ''' <summary>
    ''' Last progress percentage seen by either handler, read after the run.
    ''' </summary>
    Private Shared mvarAvance As Double

    Private Shared Sub OnAvance(msg As String, pct As Double)
        mvarAvance = pct
    End Sub

    ''' <summary>
    ''' Throwing from the handler aborts the tile run, and the exception leaves GeneraMosaicoBing,
    ''' as Assert.Throws shows.
    ''' </summary>
    Private Shared Sub StopAfterFirstLevel(msg As String, pct As Double)
        mvarAvance = pct
        Throw New OperationCanceledException()
    End Sub

    <Fact>
    Public Sub MapTiles()
        ' A 6×6 grid over longitude -99..-98.5 and latitude 19..19.5, with z = i + j.
        Dim grid As New ModGRN(TipoVariable.Float_4, 6, 6, -99, -98.5, 19, 19.5, 0)
        For i = 1 To 6
            For j = 1 To 6
                grid.SetZValue(i, j, i + j)
            Next
        Next
        Dim dir = Path.Combine(Path.GetTempPath(), "tiles" & Guid.NewGuid().ToString("N"))
        AddHandler Graficas.Avance, AddressOf OnAvance
        ' Success returns an empty string; the spaces around the prefix are dropped, as the file
        ' names show.
        Assert.Equal("", Graficas.GeneraMosaicoBing(grid, ColorStructure.DefaultStructure(), dir, " t_ ", 3))
        RemoveHandler Graficas.Avance, AddressOf OnAvance
        Assert.Equal(100, mvarAvance, 6)
        ' A quadkey has one digit per level, so sorting by length puts levels 1 to 3 in order.
        Dim files = Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f.Length).ToArray()
        ' One tile a level holds the grid: longitude -99 is tile x 0, 0, 1 and latitude 19 tile
        ' y 0, 1, 3 at levels 1 to 3.
        Assert.Equal({"t_0.png", "t_02.png", "t_023.png"}, files)
        Using bmp As New Bitmap(Path.Combine(dir, "t_023.png"))
            ' The corner pixel lies off the grid and stays transparent.
            Assert.Equal(0, bmp.GetPixel(0, 0).A)
            Dim px, py As Integer
            Dim lat As Double, lon As Double
            ' px, py are the global pixel origin of tile (1, 3); each tile pixel is turned back
            ' into a latitude and longitude, and every opaque one must fall inside the grid.
            Microsoft.MapPoint.TileSystem.TileXYToPixelXY(1, 3, px, py)
            Dim found = False
            For rr = 0 To 255
                For cc = 0 To 255
                    Microsoft.MapPoint.TileSystem.PixelXYToLatLong(px + rr, py + cc, 3, lat, lon)
                    If bmp.GetPixel(rr, cc).A = 255 Then found = True : Assert.True(grid.InsideGrid(New PointType(lon, lat)))
                Next
            Next
            Assert.True(found)
        End Using
        Directory.Delete(dir, True)
        ' An empty prefix names the tiles by their quadkey alone, still inside the folder.
        Assert.Equal("", Graficas.GeneraMosaicoBing(grid, ColorStructure.DefaultStructure(), dir, "", 3))
        Assert.Equal({"0.png", "02.png", "023.png"}, Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f.Length).ToArray())
        Directory.Delete(dir, True)
        ' Levels 1 to 16 hold 5726623060 tiles, past the Integer range; the first level's 4 tiles
        ' are reported before the handler stops the run.
        AddHandler Graficas.Avance, AddressOf StopAfterFirstLevel
        ' Each level holds four times as many tiles as the one before: 4 + 16 + ... + 4^16 = (4^17
        ' - 4)/3.
        Assert.Throws(Of OperationCanceledException)(Function() Graficas.GeneraMosaicoBing(grid, ColorStructure.DefaultStructure(), dir, "", 16))
        RemoveHandler Graficas.Avance, AddressOf StopAfterFirstLevel
        ' 4 tiles of 5726623060 make 100·4/5726623060 percent.
        Assert.Equal(400 / 5726623060.0, mvarAvance, 15)
        Directory.Delete(dir, True)
        ' An empty directory returns a message instead of throwing.
        Assert.Equal("Directory cannot be empty", Graficas.GeneraMosaicoBing(grid, ColorStructure.DefaultStructure(), "", "x"))
    End Sub

    <Fact>
    Public Sub MiniGraphCurvesAndGrids()
        Dim mg As New MiniGRAPH()
        mg.AddCurva(3, Color.Red, {1.0, 10.0, 100.0}, {2.0, 20.0, 200.0})
        mg.AddCurva(3, Color.Blue, {1.0, 100.0}, {300.0, 300.0})
        Dim font As New Font(FontFamily.GenericSansSerif, 8)
        ' On linear axes, (55, 110) lies on the red segment from (10, 20) to (100, 200), where y =
        ' 2x.
        mg.DibujaEnBM(400, 300, font, True, True)
        Assert.Equal(New Size(400, 300), mg.BM.Size)
        Dim p = mg.LogToPix(New PointF(55, 110))
        SameColor(Color.Red, mg.BM.GetPixel(p.X, p.Y))
        ' The extra flags switch to log axes, where LogToPix takes log10 coordinates: (30, 60)
        ' lies on the red line and (10, 300) on the blue one.
        mg.DibujaEnBM(400, 300, font, True, True, True, True)
        p = mg.LogToPix(New PointF(CSng(Math.Log10(30)), CSng(Math.Log10(60))))
        SameColor(Color.Red, mg.BM.GetPixel(p.X, p.Y))
        p = mg.LogToPix(New PointF(1, CSng(Math.Log10(300))))
        SameColor(Color.Blue, mg.BM.GetPixel(p.X, p.Y))
        ' X and Y take the curve and then the point, both from 1; an index past either range
        ' throws.
        Assert.Equal(100, mg.X(1, 3))
        Assert.Equal(300, mg.Y(2, 2))
        Assert.Equal(2, mg.NumPuntos(2))
        Assert.Throws(Of IndexOutOfRangeException)(Function() mg.X(3, 1))
        Assert.Throws(Of IndexOutOfRangeException)(Function() mg.Y(1, 4))
        Assert.Throws(Of IndexOutOfRangeException)(Function() mg.NumPuntos(0))
        ' Autoscaled all-negative values: -200 to -20 gives an axis from -200 to 0.
        Dim negative As New MiniGRAPH()
        negative.AddCurva(3, Color.Red, {1.0, 2.0}, {-200.0, -20.0})
        negative.DibujaEnBM(400, 300, font, True, True)
        ' Autoscaling all-negative data extends the axis up to 0.
        Assert.Equal({0F, -200F}, {negative.EscalaLogica.Top, negative.EscalaLogica.Bottom})
        p = negative.LogToPix(New PointF(1.5, -110))
        SameColor(Color.Red, negative.BM.GetPixel(p.X, p.Y))

        Dim withGrid As New MiniGRAPH()
        Dim g As New ModGRN(TipoVariable.Float_4, 3, 3, 0, 2, 0, 2, 0)
        g.SetZValue(1, 1, 0) : g.SetZValue(2, 2, 10)
        ' A 3×3 grid, colored from blue to red, is drawn beneath the plot area.
        withGrid.AddMalla(New Malla With {.grd = g, .Ce = ColorStructure.FromColor1ToColor2(Color.Blue, Color.Red)})
        withGrid.SetScale(0, 2, 3, 0, 2, 3)
        withGrid.DibujaEnBM(300, 300, font, False, False)
        p = withGrid.LogToPix(New PointF(0.5, 0.5))
        SameColor(Color.Blue, withGrid.BM.GetPixel(p.X, p.Y))
        p = withGrid.LogToPix(New PointF(1.5, 1.5))
        SameColor(Color.Red, withGrid.BM.GetPixel(p.X, p.Y))

        Using box As New Windows.Forms.PictureBox With {.Width = 200, .Height = 150}
            ' The picture box shows BM itself, redrawn at the box's size.
            mg.DibujaENPictureBox(box, True, True)
            Assert.Same(mg.BM, box.Image)
            Assert.Equal(New Size(200, 150), box.Image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub MapDrawingOfAGrid()
        Dim g As New ModGRN(TipoVariable.Float_4, 11, 11, 0, 10, 0, 10, 0)
        For i = 1 To 11
            For j = 1 To 11
                ' Columns i ≤ 5, x up to 4, hold 0 and the rest hold 10.
                g.SetZValue(i, j, If(i <= 5, 0, 10))
            Next
        Next
        ' A 200×100 map over x -10..10 and y 0..10, which is 10 pixels per unit.
        Dim dibujo As New GraficaWELTEZO(New BoundingBox(-10, 10, 0, 10), 200, 100, Color.Black, New Font(FontFamily.GenericSansSerif, 8))
        dibujo.DibujaGRN(g, ColorStructure.FromColor1ToColor2(Color.Blue, Color.Red), 0)
        ' Pixel 125 is x = 2.5, value 0, so blue; pixel 175 is x = 7.5, so red; pixel 50 is x =
        ' -5, off the grid, so it keeps the black background.
        SameColor(Color.Blue, dibujo.BM.GetPixel(125, 50))
        SameColor(Color.Red, dibujo.BM.GetPixel(175, 50))
        SameColor(Color.Black, dibujo.BM.GetPixel(50, 50))
        Assert.Equal(New Size(200, 100), dibujo.BM.Size)
    End Sub
End Class

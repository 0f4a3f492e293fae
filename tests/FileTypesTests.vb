Imports System.IO
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries

''' <summary>
''' Checks ModGRN grids through Surfer binary round trips, interpolation and header geometry, and
''' region lookup from shapefiles.
''' </summary>
Public Class FileTypesTests

    ''' <summary>
    ''' A grid over [0, 10] × [0, 20] with 11 × 11 nodes holding z = 2x + 3y + offset.
    ''' </summary>
    Friend Shared Function PlaneGrid(Optional offset As Double = 0) As ModGRN
        ' Node spacing is 1 in x over 0..10 and 2 in y over 0..20.
        Dim g As New ModGRN(TipoVariable.Float_4, 11, 11, 0, 10, 0, 20, 0)
        For i = 1 To 11
            For j = 1 To 11
                ' Nodes are indexed from 1, and GetCoordinates gives each node's x, y, so z = 2x +
                ' 3y holds exactly at every node.
                Dim p = g.GetCoordinates(i, j)
                g.SetZValue(i, j, 2 * p.x + 3 * p.y + offset)
            Next
        Next
        Return g
    End Function

    <Fact>
    Public Sub GridFilesRoundTrip()
        ' The second grid is offset by 100, so a read that lands on it can be told from one that
        ' lands on the first.
        Dim a = PlaneGrid(), b = PlaneGrid(100)
        Dim path = IO.Path.GetTempFileName()
        Using fs As New FileStream(path, FileMode.Create)
            a.WriteNextGRN(fs)
            ' After one grid the stream holds only the header and 121 four-byte values, so the
            ' second grid starts right after them.
            Assert.Equal(ModGRN.HeaderLength + 121 * Enumeraciones.TamañoEnBytes(TipoVariable.Float_4), fs.Length)
            b.WriteNextGRN(fs)
        End Using
        ' Surfer 6 binary: "DSBB", nx and ny as Int16, xlo xhi ylo yhi zlo zhi as doubles, then the
        ' values as singles by rows from ylo; z = 2x + 3y gives 0..80, 0 at (0, 0) and 2 at (1, 0).
        Using br As New BinaryReader(File.OpenRead(path))
            Assert.Equal("DSBB", New String(br.ReadChars(4)))
            Assert.Equal({11S, 11S}, {br.ReadInt16(), br.ReadInt16()})
            Assert.Equal({0.0, 10.0, 0.0, 20.0, 0.0, 80.0}, Enumerable.Range(1, 6).Select(Function(k) br.ReadDouble()).ToArray())
            Assert.Equal({0.0F, 2.0F}, {br.ReadSingle(), br.ReadSingle()})
        End Using
        Using fs As New FileStream(path, FileMode.Open)
            Dim r1 As New ModGRN(TipoVariable.Float_4), r2 As New ModGRN(TipoVariable.Float_4)
            ' Two reads from one stream: each leaves the position after its grid, so r2 gets the
            ' second grid.
            r1.ReadGRNRandomByte(fs)
            r2.ReadGRNRandomByte(fs)
            Assert.Equal(11, r1.Nx)
            Assert.Equal(20, r1.Yhi)
            Assert.Equal(a.Zhi, r1.Zhi)
            ' Node (4, 7) is x = 3, y = 12, so a holds 6 + 36 = 42 and b holds 142.
            Assert.Equal(a.GetZ(4, 7), r1.GetZ(4, 7))
            Assert.Equal(b.GetZ(4, 7), r2.GetZ(4, 7))
        End Using
        Dim whole As New ModGRN(TipoVariable.Float_4)
        ' Reading the whole file gives its first grid; node (11, 11) is 2·10 + 3·20 = 80.
        whole.ReadGRNFromFile(path)
        Assert.Equal(a.GetZ(11, 11), whole.GetZ(11, 11))
        Using fs As New FileStream(path, FileMode.Open)
            ' Starting one byte in misaligns the header, so the read must throw
            ' InvalidDataException rather than return a grid.
            fs.Position = 1
            Assert.Throws(Of InvalidDataException)(Sub() whole.ReadGRNRandomByte(fs))
        End Using
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub Interpolation()
        Dim g = PlaneGrid()
        Dim p As New PointType(4.3, 9.1)
        ' The default interpolation reproduces a plane exactly: 8.6 + 27.3 = 35.9.
        Assert.Equal(2 * 4.3 + 3 * 9.1, g.GetZValue(p), 9)
        Assert.Equal(2 * 4.3 + 3 * 9.1, g.GetZValue(p, TipoInterpolacion.BSpline), 9)
        ' B-spline smooths: at a node of a curved surface it is not the node value.
        Dim c As New ModGRN(TipoVariable.Float_4, 5, 5, 0, 4, 0, 4, 0)
        c.SetZValue(3, 3, 6)
        Assert.Equal(6, c.GetZValue(New PointType(2, 2)), 9)
        ' The cubic B-spline weights a node by 4/6 along each axis, so the spike gives 6·(4/6)² ≈
        ' 2.667.
        Assert.Equal(6 * (4 / 6) ^ 2, c.GetZValue(New PointType(2, 2), TipoInterpolacion.BSpline), 9)
        ' A point outside the grid gives NaN.
        Assert.True(Double.IsNaN(g.GetZValue(New PointType(-1, 5))))
        ' SacaIndices gives the lower-left node of the cell holding the point, kept within 1..10
        ' in both axes.
        Assert.Equal(New Drawing.Point(1, 1), g.SacaIndices(New PointType(0, 0)))
        Assert.Equal(New Drawing.Point(10, 10), g.SacaIndices(New PointType(10, 20)))
        Assert.Equal(New Drawing.Point(10, 1), g.SacaIndices(New PointType(50, -5)))
        ' Here 4.5 lies in x cell 5 (4..5) and 8.5 in y cell 5 (8..10).
        Assert.Equal(New Drawing.Point(5, 5), g.SacaIndices(New PointType(4.5, 8.5)))
    End Sub

    <Fact>
    Public Sub HeaderGeometryAndRange()
        ' 3 columns over x 10..20, spacing 5, and 5 rows over y 0..8, spacing 2; the box is read
        ' back later as xmin, xmax, ymin, ymax.
        Dim g As New ModGRN(TipoVariable.Float_4, New GridHeader(3, 5, New BoundingBox(10, 20, 0, 8)))
        g.SetZValue(2, 2, -4)
        g.SetZValue(3, 5, 9)
        ' The other nodes stay 0, so the range runs from -4 to 9.
        Assert.Equal(-4, g.Zlo)
        Assert.Equal(9, g.Zhi)
        Dim p = g.GetCoordinates(3, 5)
        Assert.Equal(20, p.x)
        Assert.Equal(8, p.y)
        Assert.True(g.InsideGrid(p))
        ' x = 9.9 lies just left of xmin = 10.
        Assert.False(g.InsideGrid(New PointType(9.9, 1)))
        Dim b = g.ToBoundingBox
        Assert.Equal({10.0, 20.0, 0.0, 8.0}, {b.Xmin, b.Xmax, b.Ymin, b.Ymax})
        ' Replacing the header changes the geometry but keeps the stored values.
        g.SetGridHeader(New GridHeader(3, 5, 0, 1, 0, 1, -4, 9))
        Assert.Equal(9, g.GetZ(3, 5))
    End Sub

    ''' <summary>
    ''' Writes two 10×10 squares, at x 0..10 and 20..30, whose field holds 1 and 2.
    ''' </summary>
    Friend Shared Sub WriteRegions(baseName As String, Optional field As String = "ID_RUG")
        Dim gf As New GeometryFactory()
        Dim feats As New List(Of IFeature)
        Dim squares = {New Coordinate() {New Coordinate(0, 0), New Coordinate(0, 10), New Coordinate(10, 10), New Coordinate(10, 0), New Coordinate(0, 0)},
                       New Coordinate() {New Coordinate(20, 0), New Coordinate(20, 10), New Coordinate(30, 10), New Coordinate(30, 0), New Coordinate(20, 0)}}
        For k = 0 To 1
            Dim at As New AttributesTable()
            at.Add(field, k + 1)
            ' The second square has a hole 24..26 x 6..8.
            Dim hole = gf.CreateLinearRing({New Coordinate(24, 6), New Coordinate(26, 6), New Coordinate(26, 8), New Coordinate(24, 8), New Coordinate(24, 6)})
            ' Only the second square gets the hole; the first gets Nothing and so has none.
            feats.Add(New Feature(gf.CreatePolygon(gf.CreateLinearRing(squares(k)), If(k = 1, {hole}, Nothing)), at))
        Next
        ' The writer also puts the attribute table beside the .shp, where Shape.OpenRead finds it
        ' by the base name.
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(feats, baseName & ".shp")
    End Sub

    <Fact>
    Public Sub ShapeRegions()
        ' A unique base name keeps separate runs from clashing.
        Dim baseName = Path.Combine(Path.GetTempPath(), "regions" & Guid.NewGuid().ToString("N"))
        WriteRegions(baseName)
        Dim sh As New Shape
        Assert.True(sh.OpenRead(baseName))
        ' Fields are counted from 1, and an absent name gives 0.
        Assert.Equal(1, sh.GetFieldIndex("ID_RUG"))
        Assert.Equal(0, sh.GetFieldIndex("OTHER"))
        Dim errores As New ArrayList
        ' With 1000 passed, no message is added to errores; with 1, the later call adds exactly
        ' one.
        Dim reg = claseRegion.CreaDeShape(sh, 1000, "ID_RUG", errores)
        Assert.Empty(errores)
        Assert.Equal(1, CInt(reg.SacaAtributoPreferido(New PointType(5, 5))))
        Assert.Equal(2, CInt(reg.SacaAtributoPreferido(New PointType(25, 5))))
        ' The gap between the squares and the hole in the second both give Nothing.
        Assert.Null(reg.SacaAtributoPreferido(New PointType(15, 5)))
        Assert.Null(reg.SacaAtributoPreferido(New PointType(25, 7)))
        claseRegion.CreaDeShape(sh, 1, "ID_RUG", errores)
        Assert.Single(errores)
        Assert.False(New Shape().OpenRead(baseName & "missing"))
    End Sub
End Class

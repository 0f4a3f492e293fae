Imports System.IO
Imports Crisis.Geometry

''' <summary>
''' Checks Poligono editing, area and containment, binary polygon files, clipping, triangulation and
''' the nearest point on a Segmento.
''' </summary>
Public Class GeometryTests

    ''' <summary>
    ''' Builds a polygon from x, y pairs in order, with z = 0; the count must be even.
    ''' </summary>
    Friend Shared Function Poly(ParamArray xy() As Double) As Poligono
        Dim p As New Poligono(0)
        For k = 0 To xy.Length - 1 Step 2
            p.AddVertex(New PointType(xy(k), xy(k + 1), 0))
        Next
        Return p
    End Function

    Private Shared Function TotalArea(polys As IEnumerable(Of Poligono)) As Double
        ' Area is signed by orientation, as the clockwise check shows, so its absolute value is
        ' summed.
        Return polys.Sum(Function(p) Math.Abs(p.Area))
    End Function

    <Fact>
    Public Sub OutlineEditingAndQueries()
        ' Counterclockwise square, so its signed area is +4 and its centroid is (1, 1).
        Dim sq = Poly(0, 0, 2, 0, 2, 2, 0, 2)
        Assert.Equal(4, sq.Area, 9)
        Assert.True(sq.InsidePol(New PointType(1, 1)))
        Assert.False(sq.InsidePol(New PointType(3, 1)))
        Assert.Equal(1, sq.Centroide.x, 9)
        Assert.Equal(1, sq.Centroide.y, 9)
        Dim b = sq.Bounds
        Assert.Equal({0.0, 2.0, 0.0, 2.0}, {b.Xmin, b.Xmax, b.Ymin, b.Ymax})
        Assert.Equal(4, sq.AreaXYOfBounds, 9)
        ' A right angle has cosine 0.
        Assert.Equal(0, sq.InternalCosineAtVertex(1), 9)
        Dim nrm = sq.NormalVectorAtVertex(1)
        ' A polygon lying in the xy plane has its normal along z.
        Assert.Equal(1, Math.Abs(nrm.z), 9)
        ' Vertex 5 of a four-vertex polygon throws InvalidCastException, while the indexer gives
        ' Nothing for 9.
        Assert.Throws(Of InvalidCastException)(Function() sq.NormalVectorAtVertex(5))
        Assert.Null(sq(9))

        sq.PonSentido(TipoSentido.Antihorario)
        Assert.Equal(4, sq.Area, 9)
        ' Clockwise order gives area -4 and keeps (0, 0) as vertex 1, so (0, 2) comes second.
        sq.PonSentido(TipoSentido.Horario)
        Assert.Equal(-4, sq.Area, 9)
        Assert.Equal(0, sq(1).x)
        Assert.Equal(2, sq(2).y)
        sq.PonSentido(TipoSentido.Antihorario)
        Assert.Equal(4, sq.Area, 9)

        ' (1, 0) becomes vertex 2 and pushes (2, 0) to index 3.
        sq.InsertVertice(2, New PointType(1, 0))
        Assert.Equal(5, sq.Nver)
        Assert.Equal(2, sq(3).x)
        sq.SetVertex(6, New PointType(0, 1))
        sq.AddVertex(New PointType(0, 1))
        sq.AddVertex(New PointType(0, 1))
        ' The repeated (0, 1) vertices collapse into one, leaving 6.
        sq.QuitaDuplicados()
        Assert.Equal(6, sq.Nver)
        ' Removing (1, 0) brings (2, 0) back to index 2; (0, 1) lies on the left edge, so the area
        ' stays 4.
        sq.RemoveVertice(2)
        Assert.Equal(5, sq.Nver)
        Assert.Equal(2, sq(2).x)
        Assert.Equal(4, sq.Area, 9)
        ' Changing the copy leaves the source untouched, as the last check shows.
        Dim copy As New Poligono(sq)
        copy.SetVertex(1, New PointType(-1, -1))
        Assert.Equal(0, sq(1).x)
    End Sub

    ''' <summary>
    ''' Writes the layout the readers expect: an Int32 count, one 1-based byte offset per polygon,
    ''' then the records.
    ''' </summary>
    Private Shared Sub WritePolygons(path As String, polys() As Poligono)
        Using w As New BinaryWriter(File.Create(path))
            w.Write(polys.Length)
            ' For two polygons the header is 12 bytes, so the first offset is 13; a has 4
            ' vertices, so its record is 4 + 20 + 4 + 16 + 32 = 76 bytes and the second offset is
            ' 89.
            Dim pos As Integer = 4 + 4 * polys.Length
            For Each p In polys
                w.Write(pos + 1)
                pos += 4 + 20 + 4 + 16 + 8 * p.Nver
            Next
            For Each p In polys
                w.Write(p.Nver)
                ' The name is padded to 20 characters, which BinaryWriter's default UTF-8 writes
                ' as 20 bytes when they are ASCII.
                w.Write(p.NombrePol.PadRight(20).ToCharArray())
                w.Write(p.Atributo)
                For k = 1 To 4
                    ' Four zero singles fill the 16 bytes between the attribute and the vertices.
                    w.Write(0.0F)
                Next
                For k = 1 To p.Nver
                    w.Write(CSng(p(k).x)) : w.Write(CSng(p(k).y))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub BinaryPolygonFiles()
        Dim a = Poly(0, 0, 2, 0, 2, 2, 0, 2), b = Poly(5, 5, 8, 5, 6, 8)
        a.Nombra("A") : a.PonAtributo(7)
        b.Nombra("B") : b.PonAtributo(3)
        Dim path = IO.Path.GetTempFileName()
        WritePolygons(path, {a, b})
        Dim one As New Poligono(0)
        ' Reading polygon 2 returns its vertex count, 3; an index past the count returns 0.
        Assert.Equal(3, one.LeeUnPoligono2D(path, 2))
        Assert.Equal("B", one.NombrePol.Trim())
        Assert.Equal(3, one.Atributo)
        Assert.Equal(8, one(3).y)
        Assert.Equal(0, one.LeeUnPoligono2D(path, 3))
        Dim polys = Poligono.LeeVariosPoligonos2D(path)
        ' The array is used from index 1, so two polygons make length 3.
        Assert.Equal(2, polys.Length - 1)
        Assert.Equal(1, one.InsideArchivoPoligonos(path, New PointType(1, 1)))
        ' (6, 6) lies in triangle B, whose attribute is 3; a point in no polygon gives 0.
        Assert.Equal(3, Poligono.InsideArrayOfPolygons(New PointType(6, 6), polys, True))
        Assert.Equal(0, Poligono.InsideArrayOfPolygons(New PointType(20, 6), polys))
        ' Ascending attribute order puts B (3) before A (7).
        Poligono.OrdenaPorAtributo(polys)
        Assert.Equal("B", polys(1).NombrePol.Trim())
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub ClippingOfTwoSquares()
        Dim a = Poly(0, 0, 2, 0, 2, 2, 0, 2), b = Poly(1, 1, 3, 1, 3, 3, 1, 3)
        Dim msg As String = Nothing
        ' The squares overlap in the unit square [1, 2]²; msg is empty when clipping succeeds.
        Dim inter = Poligono.Intersection(a, b, msg)
        Assert.Equal("", msg)
        Assert.Single(inter)
        Assert.Equal(1, TotalArea(inter), 6)
        Dim uni = Poligono.Union(a, b, msg)
        ' The union is 4 + 4 - 1 = 7.
        Assert.Equal(7, TotalArea(uni), 6)
        ' The null box intersects nothing, and joining it with b's bounds gives exactly those
        ' bounds, 1..3 with width and height 2.
        Dim box = BoundingBox.Null
        Assert.False(box.Intersects(a.Bounds))
        box.JoinWith(b.Bounds)
        Assert.Equal({1.0, 3.0, 2.0, 2.0}, {box.Xmin, box.Xmax, box.Ancho, box.Alto})
        ' Two-point outlines on y = 0 have no area, so clipping returns none and explains why in
        ' msg.
        Dim flat = Poly(0, 0, 2, 0), flat2 = Poly(1, 0, 3, 0)
        Assert.Empty(Poligono.Intersection(flat, flat2, msg))
        Assert.Contains("colinear in Y", msg)
    End Sub

    <Fact>
    Public Sub Triangulation()
        Dim errs As New ArrayList
        ' Concave pentagon notched at (2, 1), with area 10 by the shoelace sum (0 + 16 - 4 + 8 +
        ' 0)/2; five vertices make 3 triangles.
        Dim concave = Poly(0, 0, 4, 0, 4, 4, 2, 1, 0, 4)
        Dim tris = concave.Triangulate(errs)
        Assert.Empty(errs)
        Assert.Equal(3, tris.Length - 1)
        Dim sum = 0.0
        For k = 1 To 3
            ' Each triangle is rebuilt from its three vertices so that the areas can sum to the
            ' outline's 10.
            sum += Math.Abs(Poly(tris(k).Vertice(1).x, tris(k).Vertice(1).y, tris(k).Vertice(2).x, tris(k).Vertice(2).y, tris(k).Vertice(3).x, tris(k).Vertice(3).y).Area)
        Next
        Assert.Equal(Math.Abs(concave.Area), sum, 9)
        Assert.Equal(2, Poly(0, 0, 1, 0, 1, 1, 0, 1).Triangulate(errs).Length - 1)

        ' A triangle standing in the vertical plane y = 5; triangulation keeps its z values.
        Dim vertical As New Poligono(0)
        vertical.AddVertex(New PointType(0, 5, 0))
        vertical.AddVertex(New PointType(2, 5, 0))
        vertical.AddVertex(New PointType(2, 5, 3))
        tris = vertical.Triangulate(errs)
        Assert.Equal(1, tris.Length - 1)
        Assert.Equal(5, tris(1).Vertice(3).y)
        Assert.Equal(3, tris(1).Vertice(3).z)

        ' Two vertices give Nothing and one message; errs is shared, but the earlier calls left it
        ' empty, so the message is at index 0.
        Assert.Null(Poly(0, 0, 1, 1).Triangulate(errs))
        Assert.Equal("Polygon has too few vertex", errs(0))
    End Sub

    <Fact>
    Public Sub ComplexOutlines()
        Dim msg As String = Nothing
        Assert.False(Poly(0, 0, 2, 0, 2, 2, 0, 2).IsComplex(msg))
        Assert.True(Poly(0, 0, 2, 2, 2, 0, 0, 2).IsComplex(msg))
        Assert.Contains("cross", msg)
    End Sub

    ''' <summary>
    ''' The segment runs from (0, 0, 2) to (4, 0, 6), so z along it is 2 + x.
    ''' </summary>
    <Fact>
    Public Sub SegmentNearestPoint()
        Dim s As New Segmento(New PointType(0, 0, 2), New PointType(4, 0, 6))
        Dim nearest As PointType = Nothing
        ' (1, 3) projects onto x = 1 at a distance of 3, where z is 3; (8, 3) lies past the end,
        ' so the distance is to (4, 0): √(16 + 9) = 5.
        Assert.Equal(3, s.MinDistToSite(New PointType(1, 3), nearest), 9)
        Assert.Equal(1, nearest.x, 9)
        Assert.Equal(3, nearest.z, 9)
        Assert.Equal(5, s.MinDistToSite(New PointType(8, 3), nearest), 9)
    End Sub
End Class

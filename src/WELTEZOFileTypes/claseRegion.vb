Imports NetTopologySuite.Geometries

''' <summary>
''' A set of regions (polygons) that each carry the value of one attribute.
''' </summary>
Public Class claseRegion
    Private mvarPoligonos As New List(Of Poligono)
    Private mvarHuecos As New List(Of Poligono())
    Private mvarAtributos As New List(Of Object)

    ''' <summary>
    ''' The polygons of sh (each part's outer ring with its holes) with the value of field as
    ''' attribute. At most maxRegiones regions are taken; the rest are reported in errores.
    ''' </summary>
    Public Shared Function CreaDeShape(ByVal sh As Shape, ByVal maxRegiones As Integer, ByVal field As String, ByRef errores As ArrayList) As claseRegion
        Dim r As New claseRegion
        For Each f In sh.Features
            Dim valor As Object = f.Attributes(field)
            For k = 0 To f.Geometry.NumGeometries - 1
                Dim pg = TryCast(f.Geometry.GetGeometryN(k), Polygon)
                If pg Is Nothing Then Continue For
                If r.mvarPoligonos.Count >= maxRegiones Then
                    errores.Add("More than " & maxRegiones & " regions in the shape; the rest are left out")
                    Return r
                End If
                r.mvarPoligonos.Add(Anillo(pg.ExteriorRing))
                r.mvarHuecos.Add(pg.InteriorRings.Select(AddressOf Anillo).ToArray())
                r.mvarAtributos.Add(valor)
            Next
        Next
        Return r
    End Function

    Private Shared Function Anillo(ByVal ring As LineString) As Poligono
        Dim p As New Poligono(0)
        Dim c = ring.Coordinates
        For m = 0 To c.Length - 2
            p.AddVertex(New PointType(c(m).X, c(m).Y, 0))
        Next
        Return p
    End Function

    ''' <summary>
    ''' The attribute of the first region (in file order) that holds p outside its holes;
    ''' Nothing outside all.
    ''' </summary>
    Public Function SacaAtributoPreferido(ByVal p As PointType) As Object
        For k = 0 To mvarPoligonos.Count - 1
            If mvarPoligonos(k).InsidePol(p) AndAlso Not mvarHuecos(k).Any(Function(h) h.InsidePol(p)) Then Return mvarAtributos(k)
        Next
        Return Nothing
    End Function
End Class

Partial Public Class Poligono

    ''' <summary>
    ''' Copies name, attribute and vertices of other into this polygon.
    ''' </summary>
    Public Sub IgualaCon(ByVal other As Poligono)
        mvarNombrePol = other.mvarNombrePol
        mvarAtributo = other.mvarAtributo
        ' The array is sized to Nver, so indices run 1..Nver. Each vertex is copied into a new
        ' PointType, so the two polygons share no points.
        ReDim mvarVertice(other.Nver)
        For k = 1 To other.Nver
            mvarVertice(k) = New PointType(other.mvarVertice(k))
        Next
    End Sub

    ''' <summary>
    ''' Signed area of the outline in XY, positive counter-clockwise.
    ''' </summary>
    Public Function Area() As Double
        Dim a As Double = 0
        For k = 1 To Nver
            ' The last vertex pairs with the first to close the outline. For the unit square
            ' (0,0),(1,0),(1,1),(0,1) the terms are 0, 1, 1 and 0, which gives an area of 2/2 = 1.
            Dim m As Integer = If(k = Nver, 1, k + 1)
            a += mvarVertice(k).x * mvarVertice(m).y - mvarVertice(m).x * mvarVertice(k).y
        Next
        Return a / 2
    End Function

    ''' <summary>
    ''' True when two non-adjacent edges of the outline cross; msg says which.
    ''' </summary>
    Public Function IsComplex(ByRef msg As String) As Boolean
        Dim n As Integer = Nver
        msg = ""
        For i = 1 To n
            ' Starting at i + 2 skips the edge that shares vertex i + 1. The pair (1, n) is also
            ' skipped because those two edges meet at vertex 1. For n = 4, only the pairs (1,3)
            ' and (2,4) are tested.
            For j = i + 2 To n
                If i = 1 And j = n Then Continue For
                Dim a = mvarVertice(i), b = mvarVertice(If(i = n, 1, i + 1))
                Dim c = mvarVertice(j), d = mvarVertice(If(j = n, 1, j + 1))
                If SeTocan(a, b, c, d) Then
                    msg = "Edges " & i & " and " & j & " cross"
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' True when segments ab and cd cross or touch.
    ''' </summary>
    Private Shared Function SeTocan(ByVal a As PointType, ByVal b As PointType, ByVal c As PointType, ByVal d As PointType) As Boolean
        Dim d1 = Lado(c, d, a), d2 = Lado(c, d, b), d3 = Lado(a, b, c), d4 = Lado(a, b, d)
        ' When both sign products are negative, each segment strictly separates the other's ends.
        ' Otherwise an endpoint that is collinear with the other segment and inside its box counts
        ' as touching.
        If d1 * d2 < 0 And d3 * d4 < 0 Then Return True
        Return (d1 = 0 AndAlso EnCaja(c, d, a)) Or (d2 = 0 AndAlso EnCaja(c, d, b)) Or
               (d3 = 0 AndAlso EnCaja(a, b, c)) Or (d4 = 0 AndAlso EnCaja(a, b, d))
    End Function

    ''' <summary>
    ''' True when p lies in the box spanned by segment ab.
    ''' </summary>
    Private Shared Function EnCaja(ByVal a As PointType, ByVal b As PointType, ByVal p As PointType) As Boolean
        ' This is only a containment test when p is already collinear with ab, which SeTocan
        ' ensures by checking Lado = 0 first.
        Return System.Math.Min(a.x, b.x) <= p.x And p.x <= System.Math.Max(a.x, b.x) And
               System.Math.Min(a.y, b.y) <= p.y And p.y <= System.Math.Max(a.y, b.y)
    End Function

    Private Shared Function Lado(ByVal a As PointType, ByVal b As PointType, ByVal c As PointType) As Integer
        ' The result is +1 when c is left of a→b, -1 when it is right and 0 when the three points
        ' are collinear.
        Return System.Math.Sign((b.x - a.x) * (c.y - a.y) - (b.y - a.y) * (c.x - a.x))
    End Function

    ''' <summary>
    ''' The outline on Clipper's integer grid: box is stretched to ClipperScale units on each axis.
    ''' </summary>
    Public Function ToCLipperPolygon(ByVal box As BoundingBox) As List(Of ClipperLib.IntPoint)
        Dim result As New List(Of ClipperLib.IntPoint)
        For k = 1 To Nver
            ' box.Xmin maps to 0 and box.Xmax to ClipperScale, and the same holds for y. The box
            ' needs a nonzero width and height, and CLng rounds to the nearest integer.
            result.Add(New ClipperLib.IntPoint(CLng((mvarVertice(k).x - box.Xmin) * ClipperScale / box.Ancho),
                                               CLng((mvarVertice(k).y - box.Ymin) * ClipperScale / box.Alto)))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Ear-clipping triangulation of the outline projected on plane Plan (1 XY, 2 XZ, 3 YZ).
    ''' Returns Nothing, with msg set, when the projection is degenerate or no ear is found.
    ''' </summary>
    Private Function TriangulateInPlane(ByVal Plan As Short, ByRef msg As String) As Triangulo()
        Dim n As Integer = Nver
        Dim xy(3, n) As Double
        Dim ixy3(3, n - 2) As Short
        For k = 1 To n
            Dim p = mvarVertice(k)
            ' The first two coordinates form the projection plane. The dropped coordinate is kept
            ' in row 3.
            Dim c() As Double = If(Plan = 1, {p.x, p.y, p.z}, If(Plan = 2, {p.x, p.z, p.y}, {p.y, p.z, p.x}))
            xy(1, k) = c(0) : xy(2, k) = c(1) : xy(3, k) = c(2)
        Next
        Dim area As Double = 0
        For k = 1 To n
            Dim m As Integer = If(k = n, 1, k + 1)
            area += xy(1, k) * xy(2, m) - xy(1, m) * xy(2, k)
        Next
        ' The shoelace sum here is twice the signed area. Its sign gives the winding of the
        ' projection.
        If System.Math.Abs(area) < 0.000000001 Then
            msg = "Projection has no area"
            Return Nothing
        End If
        ' Multiplying by sentido lets the same convexity and containment tests work for either
        ' winding.
        Dim sentido As Double = System.Math.Sign(area)
        Dim quedan As New List(Of Integer)
        For k = 1 To n
            quedan.Add(k)
        Next
        Dim nt As Integer = 0
        While quedan.Count > 3
            Dim hallada As Boolean = False
            For i = 0 To quedan.Count - 1
                Dim a = quedan((i + quedan.Count - 1) Mod quedan.Count), b = quedan(i), c = quedan((i + 1) Mod quedan.Count)
                ' A reflex or collinear vertex cannot be the tip of an ear.
                If Cruz(xy, a, b, c) * sentido <= 0 Then Continue For
                Dim vacia As Boolean = True
                For Each q In quedan
                    ' The >= comparisons also treat a vertex lying on the ear's border as inside,
                    ' which rejects the ear.
                    If q <> a And q <> b And q <> c AndAlso
                       Cruz(xy, a, b, q) * sentido >= 0 And Cruz(xy, b, c, q) * sentido >= 0 And Cruz(xy, c, a, q) * sentido >= 0 Then
                        vacia = False : Exit For
                    End If
                Next
                If Not vacia Then Continue For
                nt += 1
                ' The triangles store original vertex numbers. n - 3 ears plus the final triangle
                ' make n - 2 in all, which is the size of ixy3, so a pentagon gives 3.
                ixy3(1, nt) = CShort(a) : ixy3(2, nt) = CShort(b) : ixy3(3, nt) = CShort(c)
                quedan.RemoveAt(i)
                hallada = True
                Exit For
            Next
            ' If a full pass finds no ear, the method stops instead of looping forever.
            If Not hallada Then
                msg = "No ear found"
                Return Nothing
            End If
        End While
        nt += 1
        ixy3(1, nt) = CShort(quedan(0)) : ixy3(2, nt) = CShort(quedan(1)) : ixy3(3, nt) = CShort(quedan(2))
        Return AcomodaTriangulos(Plan, xy, ixy3)
    End Function

    Private Shared Function Cruz(ByVal xy(,) As Double, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Double
        ' This is twice the signed area of triangle abc in the projected plane.
        Return (xy(1, b) - xy(1, a)) * (xy(2, c) - xy(2, a)) - (xy(2, b) - xy(2, a)) * (xy(1, c) - xy(1, a))
    End Function
End Class

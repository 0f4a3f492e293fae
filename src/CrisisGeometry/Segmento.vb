''' <summary>
''' A straight segment between two points, Vertice(1) and Vertice(2).
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class Segmento
    Private mvarVertice(2) As PointType

    Public Sub New(ByVal a As PointType, ByVal b As PointType)
        mvarVertice(1) = New PointType(a)
        mvarVertice(2) = New PointType(b)
    End Sub

    Public ReadOnly Property Vertice(ByVal index As Integer) As PointType
        Get
            Return mvarVertice(index)
        End Get
    End Property

    ''' <summary>
    ''' The least XY distance from site to the segment; nearest returns the point of the segment
    ''' where it is reached, with z interpolated along the segment.
    ''' </summary>
    Public Function MinDistToSite(ByVal site As PointType, ByRef nearest As PointType) As Double
        Dim d As PointType = mvarVertice(2) - mvarVertice(1)
        Dim len2 As Double = d.x * d.x + d.y * d.y
        Dim t As Double = 0
        If len2 > 0 Then t = System.Math.Max(0, System.Math.Min(1, ((site.x - mvarVertice(1).x) * d.x + (site.y - mvarVertice(1).y) * d.y) / len2))
        nearest = New PointType(mvarVertice(1).x + t * d.x, mvarVertice(1).y + t * d.y, mvarVertice(1).z + t * d.z)
        Return (site - nearest).DistanceXY
    End Function
End Class

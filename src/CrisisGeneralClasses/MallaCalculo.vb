Namespace Clases
    ''' <summary>
    ''' A computation grid of Nlo × Nla nodes in longitude and latitude, from (Loi, Lai) to
    ''' (Lof, Laf), both ends included.
    ''' </summary>
    Public Class MallaCalculo
        Public Nlo As Integer
        Public Nla As Integer
        Public Loi As Double
        Public Lof As Double
        Public Lai As Double
        Public Laf As Double

        ''' <summary>
        ''' Longitude (x) and latitude (y) of node i, j (both 1-based).
        ''' </summary>
        Public Function LongLat(ByVal i As Integer, ByVal j As Integer) As Crisis.Geometry.PointType
            Return New Crisis.Geometry.PointType(Loi + (i - 1) * (Lof - Loi) / Math.Max(Nlo - 1, 1),
                                                 Lai + (j - 1) * (Laf - Lai) / Math.Max(Nla - 1, 1), 0)
        End Function
    End Class
End Namespace

''' <summary>
''' A triangle that keeps its own copies of its three vertices, Vertice(1) to Vertice(3).
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class Triangulo
    Private mvarVertice(3) As PointType

    Public Shared Function LlenaConVertices(ByVal a As PointType, ByVal b As PointType, ByVal c As PointType) As Triangulo
        Dim t As New Triangulo
        t.mvarVertice(1) = New PointType(a)
        t.mvarVertice(2) = New PointType(b)
        t.mvarVertice(3) = New PointType(c)
        Return t
    End Function

    Public ReadOnly Property Vertice(ByVal index As Integer) As PointType
        Get
            Return mvarVertice(index)
        End Get
    End Property
End Class

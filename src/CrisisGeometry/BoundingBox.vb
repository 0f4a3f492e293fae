''' <summary>
''' An axis-aligned box in the XY plane. Null is the empty box, which JoinWith replaces.
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class BoundingBox
    Public Xmin As Double
    Public Xmax As Double
    Public Ymin As Double
    Public Ymax As Double

    Public Sub New()
    End Sub
    Public Sub New(ByVal xmin As Double, ByVal xmax As Double, ByVal ymin As Double, ByVal ymax As Double)
        Me.Xmin = xmin : Me.Xmax = xmax : Me.Ymin = ymin : Me.Ymax = ymax
    End Sub

    Public Shared ReadOnly Property Null() As BoundingBox
        Get
            Return New BoundingBox(Double.PositiveInfinity, Double.NegativeInfinity, Double.PositiveInfinity, Double.NegativeInfinity)
        End Get
    End Property

    ''' <summary>
    ''' Grows this box in place to hold other too.
    ''' </summary>
    Public Sub JoinWith(ByVal other As BoundingBox)
        Xmin = System.Math.Min(Xmin, other.Xmin)
        Xmax = System.Math.Max(Xmax, other.Xmax)
        Ymin = System.Math.Min(Ymin, other.Ymin)
        Ymax = System.Math.Max(Ymax, other.Ymax)
    End Sub

    Public ReadOnly Property Ancho() As Double
        Get
            Return Xmax - Xmin
        End Get
    End Property
    Public ReadOnly Property Alto() As Double
        Get
            Return Ymax - Ymin
        End Get
    End Property

    Public Function Intersects(ByVal other As BoundingBox) As Boolean
        Return Xmin <= other.Xmax And other.Xmin <= Xmax And Ymin <= other.Ymax And other.Ymin <= Ymax
    End Function
End Class

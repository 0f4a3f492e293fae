''' <summary>
''' A point or vector in space. It is a class: arrays of it start as Nothing.
''' </summary>
<Serializable(), CLSCompliant(True)> Public Class PointType
    Public x As Double
    Public y As Double
    Public z As Double

    Public Sub New()
    End Sub
    Public Sub New(ByVal x As Double, ByVal y As Double, Optional ByVal z As Double = 0)
        Me.x = x : Me.y = y : Me.z = z
    End Sub
    Public Sub New(ByVal other As PointType)
        IgualaCon(other)
    End Sub

    ''' <summary>
    ''' Copies the values of other into this point.
    ''' </summary>
    Public Sub IgualaCon(ByVal other As PointType)
        x = other.x : y = other.y : z = other.z
    End Sub

    Public Shared Operator -(ByVal a As PointType, ByVal b As PointType) As PointType
        Return New PointType(a.x - b.x, a.y - b.y, a.z - b.z)
    End Operator
    Public Shared Operator =(ByVal a As PointType, ByVal b As PointType) As Boolean
        Return a.x = b.x And a.y = b.y And a.z = b.z
    End Operator
    Public Shared Operator <>(ByVal a As PointType, ByVal b As PointType) As Boolean
        Return Not a = b
    End Operator
    ''' <summary>
    ''' Cross product a × b.
    ''' </summary>
    Public Shared Operator &(ByVal a As PointType, ByVal b As PointType) As PointType
        Return New PointType(a.y * b.z - a.z * b.y, a.z * b.x - a.x * b.z, a.x * b.y - a.y * b.x)
    End Operator

    Public Function Dot(ByVal other As PointType) As Double
        Return x * other.x + y * other.y + z * other.z
    End Function
    Public Function Magnitud() As Double
        Return System.Math.Sqrt(Dot(Me))
    End Function
    ''' <summary>
    ''' The unit vector in this direction.
    ''' </summary>
    Public Function Normaliza() As PointType
        Dim m As Double = Magnitud()
        Return New PointType(x / m, y / m, z / m)
    End Function
    ''' <summary>
    ''' Length of the XY part of this vector.
    ''' </summary>
    Public Function DistanceXY() As Double
        Return System.Math.Sqrt(x * x + y * y)
    End Function
End Class

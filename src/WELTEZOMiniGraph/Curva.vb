Imports System.Drawing

''' <summary>
''' A curve of MiniGRAPH: its points (1..NumPuntos), pen width and colour.
''' </summary>
Public Class Curva
    Public Ancho As Integer = 1
    Public Color As Color = Color.Black
    Private mvarX() As Double = {0.0}
    Private mvarY() As Double = {0.0}

    ''' <summary>
    ''' Takes the points x(first..), y(first..) as points 1..NumPuntos.
    ''' </summary>
    Public Sub SetValues(ByVal x() As Double, ByVal y() As Double, ByVal first As Integer)
        Dim n As Integer = UBound(x) - first + 1
        ReDim mvarX(n)
        ReDim mvarY(n)
        Array.Copy(x, first, mvarX, 1, n)
        Array.Copy(y, first, mvarY, 1, n)
    End Sub

    Public ReadOnly Property NumPuntos() As Integer
        Get
            Return UBound(mvarX)
        End Get
    End Property

    Default Public ReadOnly Property X(ByVal i As Integer) As Double
        Get
            Return mvarX(i)
        End Get
    End Property

    Public ReadOnly Property Y(ByVal i As Integer) As Double
        Get
            Return mvarY(i)
        End Get
    End Property
End Class

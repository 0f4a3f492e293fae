''' <summary>
''' Header of a regular grid: Nx × Ny nodes at Xlo + (i-1)·Dx, Ylo + (j-1)·Dy, i = 1..Nx,
''' j = 1..Ny (row 1 is Ylo), and the range Zlo..Zhi of its values.
''' </summary>
<Serializable()> Public Class GridHeader
    Protected mvarNx As Integer
    Protected mvarNy As Integer
    ''' <summary>
    ''' Zlo and Zhi are stored values, not derived from data. They change only through
    ''' FillGridHeader, SetZlo and SetZhi.
    ''' </summary>
    Protected mvarXlo, mvarXhi, mvarYlo, mvarYhi, mvarZlo, mvarZhi As Double

    ''' <summary>
    ''' Identifier that starts a grid header in a file.
    ''' </summary>
    Protected Const IdGrid As String = "DSBB"

    Public Sub New()
    End Sub
    Public Sub New(ByVal nx As Integer, ByVal ny As Integer, ByVal box As BoundingBox)
        ' A header built from a box gets a value range of 0..0.
        FillGridHeader(nx, ny, box.Xmin, box.Xmax, box.Ymin, box.Ymax, 0, 0)
    End Sub
    Public Sub New(ByVal nx As Integer, ByVal ny As Integer, ByVal xlo As Double, ByVal xhi As Double, ByVal ylo As Double, ByVal yhi As Double, ByVal zlo As Double, ByVal zhi As Double)
        FillGridHeader(nx, ny, xlo, xhi, ylo, yhi, zlo, zhi)
    End Sub

    Public Sub FillGridHeader(ByVal nx As Integer, ByVal ny As Integer, ByVal xlo As Double, ByVal xhi As Double, ByVal ylo As Double, ByVal yhi As Double, ByVal zlo As Double, ByVal zhi As Double)
        mvarNx = nx : mvarNy = ny
        mvarXlo = xlo : mvarXhi = xhi : mvarYlo = ylo : mvarYhi = yhi
        mvarZlo = zlo : mvarZhi = zhi
    End Sub

    Public Sub IgualaGridHeaderCon(ByVal other As GridHeader)
        FillGridHeader(other.Nx, other.Ny, other.Xlo, other.Xhi, other.Ylo, other.Yhi, other.Zlo, other.Zhi)
    End Sub

    Public ReadOnly Property Nx() As Integer
        Get
            Return mvarNx
        End Get
    End Property
    Public ReadOnly Property Ny() As Integer
        Get
            Return mvarNy
        End Get
    End Property
    Public ReadOnly Property Xlo() As Double
        Get
            Return mvarXlo
        End Get
    End Property
    Public ReadOnly Property Xhi() As Double
        Get
            Return mvarXhi
        End Get
    End Property
    Public ReadOnly Property Ylo() As Double
        Get
            Return mvarYlo
        End Get
    End Property
    Public ReadOnly Property Yhi() As Double
        Get
            Return mvarYhi
        End Get
    End Property
    Public ReadOnly Property Zlo() As Double
        Get
            Return mvarZlo
        End Get
    End Property
    Public ReadOnly Property Zhi() As Double
        Get
            Return mvarZhi
        End Get
    End Property
    Public ReadOnly Property Dx() As Double
        Get
            ' The spacing is the span divided by Nx - 1 intervals. For example, 21 nodes over
            ' -99.1..-98.9 gives 0.01.
            Return (mvarXhi - mvarXlo) / (mvarNx - 1)
        End Get
    End Property
    Public ReadOnly Property Dy() As Double
        Get
            Return (mvarYhi - mvarYlo) / (mvarNy - 1)
        End Get
    End Property

    Public Sub SetZlo(ByVal z As Double)
        mvarZlo = z
    End Sub
    Public Sub SetZhi(ByVal z As Double)
        mvarZhi = z
    End Sub

    Public Function InsideGrid(ByVal p As PointType) As Boolean
        ' The bounds are inclusive, so points on the outer edges count as inside.
        Return p.x >= mvarXlo And p.x <= mvarXhi And p.y >= mvarYlo And p.y <= mvarYhi
    End Function

    Public Function GetCoordinates(ByVal i As Integer, ByVal j As Integer) As PointType
        ' Indices are 1-based, so i = 1 gives Xlo and i = Nx gives Xhi.
        Return New PointType(mvarXlo + (i - 1) * Dx, mvarYlo + (j - 1) * Dy, 0)
    End Function

    Public Function ToBoundingBox() As BoundingBox
        Return New BoundingBox(mvarXlo, mvarXhi, mvarYlo, mvarYhi)
    End Function

    ''' <summary>
    ''' Reads a header as ModGRN writes it: the 4-byte id "DSBB" (read and checked only when
    ''' conId), Int16 Nx and Ny, then Xlo, Xhi, Ylo, Yhi, Zlo, Zhi as doubles.
    ''' </summary>
    Public Sub ReadGridHeader(ByVal br As BinaryReader, ByVal conId As Boolean)
        If conId Then
            Dim id As New String(br.ReadChars(4))
            ' The id is checked before anything else is read, so a wrong id stops the read with
            ' the stream just past those 4 bytes.
            If id <> IdGrid Then Throw New InvalidDataException("Not a grid header: " & id)
        End If
        ' The counts are stored as Int16 and widened here, so a file holds at most 32767 nodes per
        ' axis.
        Dim nx As Integer = br.ReadInt16(), ny As Integer = br.ReadInt16()
        ' Visual Basic evaluates arguments left to right, so the six doubles fill xlo, xhi, ylo,
        ' yhi, zlo and zhi in file order.
        FillGridHeader(nx, ny, br.ReadDouble(), br.ReadDouble(), br.ReadDouble(), br.ReadDouble(), br.ReadDouble(), br.ReadDouble())
    End Sub
End Class

''' <summary>
''' A grid of values with its header. Its file form is the Surfer 6 binary grid: the header
''' (see ReadGridHeader) followed by Ny rows of Nx values from Ylo upward, each value
''' TamañoEnBytes(tipo) bytes wide.
''' </summary>
<Serializable()> Public Class ModGRN
    Inherits GridHeader

    ''' <summary>
    ''' Bytes of the header in a file: id, two Int16 and six doubles.
    ''' </summary>
    Public Shared ReadOnly HeaderLength As Integer = 4 + 2 * 2 + 6 * 8

    Private mvarTipo As TipoVariable
    Private mvarZ(,) As Double

    Public Sub New(ByVal tv As TipoVariable)
        mvarTipo = tv
        Clear()
    End Sub
    Public Sub New(ByVal tv As TipoVariable, ByVal gh As GridHeader)
        mvarTipo = tv
        IgualaGridHeaderCon(gh)
        ReDim mvarZ(Nx, Ny)
    End Sub
    Public Sub New(ByVal tv As TipoVariable, ByVal nx As Integer, ByVal ny As Integer, ByVal xlo As Double, ByVal xhi As Double, ByVal ylo As Double, ByVal yhi As Double, ByVal zlo As Double, Optional ByVal zhi As Double = 0)
        Me.New(tv, New GridHeader(nx, ny, xlo, xhi, ylo, yhi, zlo, zhi))
    End Sub

    ''' <summary>
    ''' A copy of this grid's header.
    ''' </summary>
    Public ReadOnly Property MyGridHeader() As GridHeader
        Get
            Return New GridHeader(Nx, Ny, Xlo, Xhi, Ylo, Yhi, Zlo, Zhi)
        End Get
    End Property

    ''' <summary>
    ''' Takes the bounds of gh; the nodes and their values stay.
    ''' </summary>
    Public Sub SetGridHeader(ByVal gh As GridHeader)
        FillGridHeader(Nx, Ny, gh.Xlo, gh.Xhi, gh.Ylo, gh.Yhi, gh.Zlo, gh.Zhi)
    End Sub

    Public Sub Clear()
        FillGridHeader(0, 0, 0, 0, 0, 0, 0, 0)
        ReDim mvarZ(0, 0)
    End Sub

    Public Function GetZ(ByVal i As Integer, ByVal j As Integer) As Double
        Return mvarZ(i, j)
    End Function

    ''' <summary>
    ''' Stores z at node (i, j) and widens Zlo..Zhi to hold it.
    ''' </summary>
    Public Sub SetZValue(ByVal i As Integer, ByVal j As Integer, ByVal z As Double)
        mvarZ(i, j) = z
        If z < Zlo Then SetZlo(z)
        If z > Zhi Then SetZhi(z)
    End Sub

    ''' <summary>
    ''' The lower-left node (X column, Y row) of the cell that holds p, kept within 1..Nx-1 and
    ''' 1..Ny-1.
    ''' </summary>
    Public Function SacaIndices(ByVal p As PointType, Optional ByVal how As TipoInterpolacion = TipoInterpolacion.BiLineal) As System.Drawing.Point
        Dim i As Integer = CInt(Math.Floor((p.x - Xlo) / Dx)) + 1
        Dim j As Integer = CInt(Math.Floor((p.y - Ylo) / Dy)) + 1
        Return New System.Drawing.Point(Math.Max(1, Math.Min(Nx - 1, i)), Math.Max(1, Math.Min(Ny - 1, j)))
    End Function

    ''' <summary>
    ''' The value at p: bilinear from the four nodes around it, or a cubic B-spline over the 4×4
    ''' nodes around it (indices clamped at the edges). NaN outside the grid.
    ''' </summary>
    Public Function GetZValue(ByVal p As PointType, Optional ByVal how As TipoInterpolacion = TipoInterpolacion.BiLineal) As Double
        If Not InsideGrid(p) Then Return Double.NaN
        Dim c As System.Drawing.Point = SacaIndices(p, how)
        Dim t As Double = (p.x - Xlo) / Dx - (c.X - 1)
        Dim u As Double = (p.y - Ylo) / Dy - (c.Y - 1)
        If how = TipoInterpolacion.BSpline Then
            Dim bx() As Double = BaseBSpline(t), by() As Double = BaseBSpline(u)
            Dim z As Double = 0
            For a = 0 To 3
                For b = 0 To 3
                    z += bx(a) * by(b) * mvarZ(Math.Max(1, Math.Min(Nx, c.X - 1 + a)), Math.Max(1, Math.Min(Ny, c.Y - 1 + b)))
                Next
            Next
            Return z
        End If
        Return (1 - t) * (1 - u) * mvarZ(c.X, c.Y) + t * (1 - u) * mvarZ(c.X + 1, c.Y) +
               (1 - t) * u * mvarZ(c.X, c.Y + 1) + t * u * mvarZ(c.X + 1, c.Y + 1)
    End Function

    ''' <summary>
    ''' Uniform cubic B-spline weights of the nodes before, at, after and two after the cell.
    ''' </summary>
    Private Shared Function BaseBSpline(ByVal t As Double) As Double()
        Return {(1 - t) ^ 3 / 6, (3 * t ^ 3 - 6 * t ^ 2 + 4) / 6, (-3 * t ^ 3 + 3 * t ^ 2 + 3 * t + 1) / 6, t ^ 3 / 6}
    End Function

    ''' <summary>
    ''' Writes this grid at the stream's position.
    ''' </summary>
    Public Sub WriteNextGRN(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        bw.Write(IdGrid.ToCharArray())
        bw.Write(CShort(Nx)) : bw.Write(CShort(Ny))
        For Each v In {Xlo, Xhi, Ylo, Yhi, Zlo, Zhi}
            bw.Write(v)
        Next
        For j = 1 To Ny
            For i = 1 To Nx
                bw.Write(CSng(mvarZ(i, j)))
            Next
        Next
        bw.Flush()
    End Sub

    ''' <summary>
    ''' Reads one grid at the stream's position.
    ''' </summary>
    Public Sub ReadGRNRandomByte(ByVal fs As FileStream)
        Dim br As New BinaryReader(fs)
        ReadGridHeader(br, True)
        ReDim mvarZ(Nx, Ny)
        For j = 1 To Ny
            For i = 1 To Nx
                mvarZ(i, j) = br.ReadSingle()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads a whole grid file.
    ''' </summary>
    Public Sub ReadGRNFromFile(ByVal path As String)
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read)
            ReadGRNRandomByte(fs)
        End Using
    End Sub
End Class

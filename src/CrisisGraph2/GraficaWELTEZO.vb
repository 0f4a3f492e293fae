Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports System.Drawing

''' <summary>
''' A map drawing: the region zoom (north up) drawn on a Width × Height bitmap. The font is
''' taken for labels; no drawing here writes any.
''' </summary>
Public Class GraficaWELTEZO
    Private mvarZoom As BoundingBox
    Private mvarBM As Bitmap

    Public Sub New(ByVal zoom As BoundingBox, ByVal width As Integer, ByVal height As Integer, ByVal background As Color, ByVal font As Font)
        mvarZoom = zoom
        mvarBM = New Bitmap(width, height)
        Using g = Graphics.FromImage(mvarBM)
            g.Clear(background)
        End Using
    End Sub

    Public ReadOnly Property BM() As Bitmap
        Get
            Return mvarBM
        End Get
    End Property

    ''' <summary>
    ''' Fills each cell of grid (from node i, j to node i+1, j+1, coloured by the value at node
    ''' i, j) that falls in the zoom region. margen is the blank border in pixels left around the
    ''' drawing on each side; 0 draws over the whole bitmap.
    ''' </summary>
    Public Sub DibujaGRN(ByVal grid As ModGRN, ByVal ce As ColorStructure, ByVal margen As Integer)
        Dim w As Double = mvarBM.Width - 2 * margen, h As Double = mvarBM.Height - 2 * margen
        Using g = Graphics.FromImage(mvarBM)
            g.SetClip(New Rectangle(margen, margen, CInt(w), CInt(h)))
            For i = 1 To grid.Nx - 1
                For j = 1 To grid.Ny - 1
                    Dim p = grid.GetCoordinates(i, j)
                    Dim celda As New BoundingBox(p.x, p.x + grid.Dx, p.y, p.y + grid.Dy)
                    If Not celda.Intersects(mvarZoom) Then Continue For
                    Dim x1 = margen + (celda.Xmin - mvarZoom.Xmin) / mvarZoom.Ancho * w
                    Dim x2 = margen + (celda.Xmax - mvarZoom.Xmin) / mvarZoom.Ancho * w
                    Dim y1 = margen + (mvarZoom.Ymax - celda.Ymax) / mvarZoom.Alto * h
                    Dim y2 = margen + (mvarZoom.Ymax - celda.Ymin) / mvarZoom.Alto * h
                    Using b As New SolidBrush(ce.GetColor(grid.GetZ(i, j), grid.Zhi, grid.Zlo))
                        g.FillRectangle(b, CSng(x1), CSng(y1), CSng(x2 - x1), CSng(y2 - y1))
                    End Using
                Next
            Next
        End Using
    End Sub
End Class

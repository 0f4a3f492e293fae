' Renders line plots and colored grid cells onto a bitmap with gridlines, numbered axes, titles
' and an optional centered remark. Curves and grids are collected through AddCurva and AddMalla
' into 1-based arrays. Scales are either fixed with SetScale or derived from the data. Grafica
' turns all of this into a Bitmap, which DibujaEnBM or DibujaENPictureBox stores in BM. Each axis
' can be linear, with rounded tick limits from LimGraf, or base-10 logarithmic, with whole decades
' from LimGrafLog, in which case logical coordinates are exponents. The pixel and logical
' rectangles of the last drawing are kept so LogToPix and PixToLog can convert points afterwards.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Crisis.Geometry

Public Class MiniGRAPH
    Private ColorFondo As Color
    Private ColorEje As Color
    Private AnchoEje As Integer
    Private FmtX As String
    Private FmtY As String
    ''' <summary>
    ''' Manual scale limits and tick counts. A drawing with autoscale overwrites the limits with the
    ''' computed ones, stored in data units even for log axes.
    ''' </summary>
    Private GXlo As Double
    Private GXhi As Double
    Private GNx As Integer
    Private GYlo As Double
    Private GYhi As Double
    Private GNy As Integer

    Private tituloX As String = ""
    Private tituloY As String = ""
    Private tituloGeneral As String = ""
    Private bTituloYvertical As Boolean

    ''' <summary>
    ''' Both arrays are filled from index 1 and slot 0 stays empty, so UBound equals the number of
    ''' items (see NumCurvas).
    ''' </summary>
    Private Curvas() As Curva
    Private Mallas() As Malla
    Private CenteredRemark As String = ""
    ''' <summary>
    ''' Holds the bitmap produced by the latest DibujaEnBM call.
    ''' </summary>
    Public BM As Bitmap
    Private brushLetras As Brush = Brushes.Black
    ''' <summary>
    ''' Pixel and logical rectangles of the last plot area. Grafica sets them and LogToPix and
    ''' PixToLog read them, so both conversions need a prior drawing.
    ''' </summary>
    Private mvarCoorPixel As Rectangle = New Rectangle
    Private mvarCooLogicas As RectangleF = New RectangleF

    ''' <summary>
    ''' Sets colors, label formats and axis titles. The scale starts at 0..1 on both axes, and the
    ''' tick counts stay zero until SetScale gives them.
    ''' </summary>
    Sub New(ByVal axisWidth As Integer, ByVal axisColor As Color, ByVal backcolor As Color, _
            ByVal fmtX As String, ByVal fmtY As String, ByVal titX As String, ByVal titY As String)
        AnchoEje = axisWidth
        ColorEje = axisColor
        ColorFondo = backcolor
        Me.FmtX = fmtX
        Me.FmtY = fmtY
        tituloX = titX
        tituloY = titY
        GXlo = 0.0
        GXhi = 1.0
        GYlo = 0.0
        GYhi = 1.0
        bTituloYvertical = True
    End Sub

    ''' <summary>
    ''' Same as the previous constructor but also takes the brush used for the tick numbers; the
    ''' titles are still drawn in brown.
    ''' </summary>
    Sub New(ByVal axisWidth As Integer, ByVal axisColor As Color, ByVal backcolor As Color, _
            ByVal fmtX As String, ByVal fmtY As String, ByVal titX As String, ByVal titY As String, _
            ByVal newBrushLetras As Brush)
        AnchoEje = axisWidth
        ColorEje = axisColor
        ColorFondo = backcolor
        Me.FmtX = fmtX
        Me.FmtY = fmtY
        tituloX = titX
        tituloY = titY
        GXlo = 0.0
        GXhi = 1.0
        GYlo = 0.0
        GYhi = 1.0
        bTituloYvertical = True
        brushLetras = newBrushLetras
    End Sub

    ''' <summary>
    ''' Defaults are a beige background, a black 1-pixel frame, the "#.#" number format and the
    ''' titles X and Y.
    ''' </summary>
    Sub New()
        ColorFondo = Color.Beige
        ColorEje = Color.Black
        AnchoEje = 1
        FmtX = "#.#"
        FmtY = "#.#"
        GXlo = 0.0
        GXhi = 1.0
        GYlo = 0.0
        GYhi = 1.0
        tituloX = "X"
        tituloY = "Y"
        bTituloYvertical = True
    End Sub
    'Curvas
    Public Sub AddCurva(ByVal newCurva As Curva)
        ' On an empty list n is 0, so the first curve goes to index 1; each call grows the array
        ' by one slot.
        Dim n As Integer
        n = NumCurvas
        ReDim Preserve Curvas(n + 1)
        Curvas(n + 1) = newCurva
    End Sub

    ''' <summary>
    ''' Wraps the width, color and paired X/Y arrays in a new Curva, then appends it like the other
    ''' overload.
    ''' </summary>
    Public Sub AddCurva(ByVal newAncho As Integer, ByVal newColor As Color, ByVal newX() As Double, ByVal newY() As Double)
        Dim c As Curva
        c = New Curva
        c.Ancho = newAncho
        c.Color = newColor
        c.SetValues(newX, newY, 0)
        Dim n As Integer
        n = NumCurvas
        ReDim Preserve Curvas(n + 1)
        Curvas(n + 1) = c
    End Sub
    'Mallas
    Public Sub AddMalla(ByVal grd As Malla)
        ' Appends the same way as AddCurva, so grids occupy indices 1..NumMallas.
        Dim m As Integer
        m = NumMallas
        ReDim Preserve Mallas(m + 1)
        Mallas(m + 1) = grd
    End Sub
    'Transformaciones logicas a pixel
    Public Function LogToPix(ByVal Punto As PointF) As Point
        ' Uses the rectangles stored by the last Grafica call. The logical top is the high Y
        ' value, so a larger Y maps to a smaller pixel Y. On a log axis the input must be a
        ' base-10 exponent.
        Dim PixelResultado As Point
        With EscalaPixel
            PixelResultado.X = CInt(.Left + (Punto.X - EscalaLogica.Left) * .Width / EscalaLogica.Width)
            PixelResultado.Y = CInt(.Top + (Punto.Y - EscalaLogica.Top) * .Height / EscalaLogica.Height)
        End With
        Return PixelResultado
    End Function

    Public Function PixToLog(ByVal Pixel As Point) As PointF
        ' Inverse of LogToPix using the same stored rectangles. On a log axis the result is an
        ' exponent, e.g. 2 for 100.
        Dim PuntoResultado As PointF
        With EscalaLogica
            PuntoResultado.X = .Left + (Pixel.X - EscalaPixel.Left) * .Width / EscalaPixel.Width
            PuntoResultado.Y = .Top + (Pixel.Y - EscalaPixel.Top) * .Height / EscalaPixel.Height
        End With
        Return PuntoResultado
    End Function
    'Datos de la grafica
    'Datos para la transformacion pix->log
    Public ReadOnly Property EscalaPixel() As Rectangle
        Get
            Return mvarCoorPixel
        End Get
    End Property

    Public ReadOnly Property EscalaLogica() As RectangleF
        Get
            Return mvarCooLogicas
        End Get
    End Property
    'numero de mallas
    Public ReadOnly Property NumMallas() As Integer
        Get
            ' Items start at index 1, so the upper bound is the count; Nothing means none were
            ' added.
            If Mallas Is Nothing Then
                Return 0
            Else
                Return UBound(Mallas)
            End If
        End Get
    End Property
    'numero de curvas
    Public ReadOnly Property NumCurvas() As Integer
        Get
            ' Same counting rule as NumMallas.
            If Curvas Is Nothing Then
                Return 0
            Else
                Return UBound(Curvas)
            End If
        End Get
    End Property
    'limites
    Public ReadOnly Property Xlo(Optional ByVal greaterThan0 As Boolean = False) As Double
        Get
            ' Scans the default indexed value of every curve point, which is the value X returns,
            ' for the minimum. With greaterThan0 only positive values count, as the log scale
            ' needs. If nothing qualifies or no curve exists, the sentinel 1.0E+20 comes back.
            Dim m As Double
            m = 1.0E+20
            For ic As Integer = 1 To Me.NumCurvas
                For ip As Integer = 1 To Curvas(ic).NumPuntos
                    If greaterThan0 = True Then
                        If Curvas(ic)(ip) > 0.0 Then
                            m = Math.Min(m, Curvas(ic)(ip))
                        End If
                    Else
                        m = Math.Min(m, Curvas(ic)(ip))
                    End If
                Next ip
            Next ic
            Return m
        End Get
    End Property

    Public ReadOnly Property Ylo(Optional ByVal greaterThan0 As Boolean = False) As Double
        Get
            ' Same scan as Xlo, over the Y values.
            Dim m As Double
            m = 1.0E+20
            For ic As Integer = 1 To Me.NumCurvas
                For ip As Integer = 1 To Curvas(ic).NumPuntos
                    If greaterThan0 = True Then
                        If Curvas(ic).Y(ip) > 0.0 Then
                            m = Math.Min(m, Curvas(ic).Y(ip))
                        End If
                    Else
                        m = Math.Min(m, Curvas(ic).Y(ip))
                    End If
                Next ip
            Next ic
            Ylo = m
        End Get
    End Property

    Public ReadOnly Property Xhi() As Double
        Get
            ' Largest X over all points, or -1.0E+20 when there are no curves.
            Dim m As Double
            m = -1.0E+20
            For ic As Integer = 1 To Me.NumCurvas
                For ip As Integer = 1 To Curvas(ic).NumPuntos
                    m = Math.Max(m, Curvas(ic)(ip))
                Next ip
            Next ic
            Xhi = m
        End Get
    End Property

    Public ReadOnly Property Yhi() As Double
        Get
            ' Largest Y over all points, with the same sentinel when there are no curves.
            Dim m As Double
            m = -1.0E+20
            For ic As Integer = 1 To Me.NumCurvas
                For ip As Integer = 1 To Curvas(ic).NumPuntos
                    m = Math.Max(m, Curvas(ic).Y(ip))
                Next ip
            Next ic
            Yhi = m
        End Get
    End Property
    'Valores de las curvas
    Public ReadOnly Property X(ByVal numcurva As Integer, ByVal index As Integer) As Double
        Get
            ' Curve and point indices are both 1-based; anything outside 1..count throws
            ' IndexOutOfRangeException.
            If numcurva < 1 Or numcurva > NumCurvas Then
                Throw New System.IndexOutOfRangeException("Se solicita valor para una curva que no existe")
            End If
            If index < 1 Or index > Curvas(numcurva).NumPuntos Then
                Throw New System.IndexOutOfRangeException("Se solicita valor para un punto que no existe")
            End If
            Return Curvas(numcurva)(index)
        End Get
    End Property
    Public ReadOnly Property Y(ByVal numcurva As Integer, ByVal index As Integer) As Double
        Get
            If numcurva < 1 Or numcurva > NumCurvas Then
                Throw New System.IndexOutOfRangeException("Se solicita valor para una curva que no existe")
            End If
            If index < 1 Or index > Curvas(numcurva).NumPuntos Then
                Throw New System.IndexOutOfRangeException("Se solicita valor para un punto que no existe")
            End If
            Return Curvas(numcurva).Y(index)
        End Get
    End Property
    Public ReadOnly Property NumPuntos(ByVal numcurva As Integer) As Integer
        Get
            If numcurva < 1 Or numcurva > NumCurvas Then
                Throw New System.IndexOutOfRangeException("Se solicita valor para una curva que no existe")
            End If
            Return Curvas(numcurva).NumPuntos
        End Get
    End Property
    'Titulos
    Public ReadOnly Property titX() As String
        Get
            Return tituloX
        End Get
    End Property

    Public ReadOnly Property titY() As String
        Get
            Return tituloY
        End Get
    End Property

    Public ReadOnly Property titGral() As String
        Get
            Return tituloGeneral
        End Get
    End Property
    'Descriptor de propiedades de la curva
    Public ReadOnly Property Curve(ByVal index As Integer) As Curva
        Get
            If index < 1 Or index > NumCurvas Then
                Throw New System.IndexOutOfRangeException("At attempt has been made to retrieve an inexistent curve")
            End If
            Return Curvas(index)
        End Get
    End Property
    'Metodos para acceso a las propiedades graficas
    '-titulo general
    Public ReadOnly Property Remark() As String
        Get
            Return CenteredRemark
        End Get
    End Property
    Public Sub setTituloGeneral(ByVal newTit As String)
        tituloGeneral = newTit
    End Sub
    '-propiedades graficas generales
    Public Sub setColorFondo(ByVal CFondo As Color)
        ColorFondo = CFondo
    End Sub
    Public Sub setColorEje(ByVal CEje As Color)
        ColorEje = CEje
    End Sub
    Public Sub setAnchoEje(ByVal ancho As Integer)
        AnchoEje = ancho
    End Sub
    Public Sub setFmtX(ByVal fmt As String)
        FmtX = fmt
    End Sub
    Public Sub setFmtY(ByVal fmt As String)
        FmtY = fmt
    End Sub
    ''' <summary>
    ''' Nx and Ny are tick counts that include both ends. A non-autoscaled linear axis uses the step
    ''' (max-min)/(N-1), so 0..10 with Nx 6 gives a tick every 2. On a log axis the counts are
    ''' ignored and the limits are rounded out to decades.
    ''' </summary>
    Public Sub SetScale(ByVal Xmin As Double, ByVal Xmax As Double, ByVal Nx As Integer, _
    ByVal Ymin As Double, ByVal Ymax As Double, ByVal Ny As Integer)
        GXlo = Xmin
        GXhi = Xmax
        GNx = Nx
        GYlo = Ymin
        GYhi = Ymax
        GNy = Ny
    End Sub
    Public Sub setTitutloX(ByVal tit As String)
        tituloX = tit
    End Sub
    Public Sub setTitutloY(ByVal tit As String)
        tituloY = tit
    End Sub
    Public Sub SetRemark(ByVal remark As String)
        CenteredRemark = remark
    End Sub

    ''' <summary>
    ''' Draws the whole plot onto a new width x height bitmap in this order: background, gridlines,
    ''' tick numbers, titles, frame, curves, grid cells, remark. Later items paint over earlier
    ''' ones. The method also stores the computed scales and rectangles in the object.
    ''' </summary>
    Private Function Grafica(ByVal width As Integer, ByVal height As Integer, ByVal newFont As Font, _
    ByVal autoscaleX As Boolean, ByVal autoscaleY As Boolean, ByVal banLogX As Boolean, _
    ByVal banLogY As Boolean) _
    As Bitmap
        'Resultado
        Dim NuevoBM As Bitmap
        NuevoBM = New Bitmap(width, height)
        'Definicion del contexto grafico
        Dim g As Graphics
        g = Graphics.FromImage(NuevoBM)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.Clear(ColorFondo)
        'Escalas logicas
        Dim dx As Double
        Dim dy As Double
        Dim Nx As Integer
        Dim Ny As Integer
        Dim Xlo As Double
        Dim Xhi As Double
        Dim Ylo As Double
        Dim Yhi As Double

        ' On a log axis Xlo and Xhi become decade exponents from LimGrafLog, and autoscale stores
        ' 10^exponent back so GXlo and GXhi stay in data units. E.g. data 0.5..200 gives exponents
        ' -1..3, five ticks one decade apart, GXlo 0.1 and GXhi 1000.
        If banLogX = True Then
            If autoscaleX = True Then
                ' Only positive values are considered, since log10 needs them.
                Xlo = Me.Xlo(True)
                Xhi = Me.Xhi
                ' con variable local
                LimGrafLog(Xlo, Xhi, Nx, dx)
                'almacenamos en el objeto
                GXlo = 10 ^ Xlo
                GXhi = 10 ^ Xhi
            Else
                ' utilizamos ls variables del objeto
                Xlo = GXlo
                Xhi = GXhi
                LimGrafLog(Xlo, Xhi, Nx, dx)
            End If
        Else
            If autoscaleX = True Then
                Xlo = Me.Xlo
                Xhi = Me.Xhi
                'con variable de pantalla
                LimGraf(Xlo, Xhi, Nx, dx)
                'almacenamos en el objeto
                GXlo = Xlo
                GXhi = Xhi
            Else
                ' A manual linear scale uses the SetScale limits and count as given.
                Xlo = GXlo
                Xhi = GXhi
                Nx = GNx
                dx = (Xhi - Xlo) / (Nx - 1)
            End If
        End If
        ' Y is handled the same way as X, with one extra guard in the manual linear case.
        If banLogY = True Then
            If autoscaleY = True Then
                Ylo = Me.Ylo(True)
                Yhi = Me.Yhi
                LimGrafLog(Ylo, Yhi, Ny, dy)
                GYlo = 10 ^ Ylo
                GYhi = 10 ^ Yhi
            Else
                Ylo = GYlo
                Yhi = GYhi
                LimGrafLog(Ylo, Yhi, Ny, dy)
            End If
        Else
            If autoscaleY = True Then
                Ylo = Me.Ylo
                Yhi = Me.Yhi
                LimGraf(Ylo, Yhi, Ny, dy)
                GYlo = Ylo
                GYhi = Yhi
            Else
                Ylo = GYlo
                Yhi = GYhi
                ' A zero-height manual range is widened by one on each side, e.g. 5..5 becomes
                ' 4..6. Both statements sit on the If line, so both run only when the limits are
                ' equal.
                If Ylo = Yhi Then Yhi = Ylo + 1.0 : Ylo = Ylo - 1
                Ny = GNy
                dy = (Yhi - Ylo) / (Ny - 1)
            End If
        End If
        'Informacion para poder pasar de pixeles a coordenadas logicas
        ' Dimension de letras
        Dim formatV As StringFormat
        formatV = New StringFormat()
        formatV.FormatFlags = StringFormatFlags.DirectionVertical
        ' Only the top value of each axis is measured to size the number bands, converted back to
        ' data units on log axes.
        Dim ytemp As Double
        ytemp = Yhi
        If banLogY = True Then ytemp = 10 ^ Yhi
        Dim xtemp As Double
        xtemp = Xhi
        If banLogX = True Then xtemp = 10 ^ Xhi

        Dim sizeNumY As SizeF = g.MeasureString(Format(ytemp, FmtY), newFont)
        Dim sizeNumX As SizeF = g.MeasureString(Format(xtemp, FmtX), newFont)
        Dim sizeTitX As SizeF = g.MeasureString(titX, newFont)
        ' The Y title is measured in vertical layout with a 400-pixel layout width, so its Width
        ' is the horizontal room the rotated title needs.
        Dim sizeTitY As SizeF = g.MeasureString(titY, newFont, 400, formatV)
        Dim sizeTitGral As SizeF = g.MeasureString(titGral, newFont)
        'Calculo de margenes alrededor del grafico
        '-fijados manualmente
        Dim margenIzq As Integer = 0 '(el izquierdo)
        '-borde derecho
        Dim margenDer As Integer = 20
        '-hay que considerar el ancho de la numeracion en el eje y
        Dim anchoEjeY As Integer = CInt(sizeTitY.Width) + 1
        Dim anchoNumbersY As Integer = CInt(sizeNumY.Width) + 1
        Dim anchoTitGral As Integer = margenDer
        '-ancho efectivo de trabajo
        Dim anchoEfectivo As Integer
        ' Horizontal layout from the left is: Y title band, Y number band, plot area, then a fixed
        ' 20-pixel right margin. E.g. width 400 with bands of 15 and 31 leaves 334 pixels of plot,
        ' starting at x 46.
        anchoEfectivo = width - margenIzq - anchoEjeY - anchoNumbersY - anchoTitGral
        '-arriba
        Dim margenArriba As Integer = 0
        '-hay que considerar el alto de la numeracion del eje x
        Dim anchoEjeX As Integer = CInt(sizeTitX.Height) + 1
        Dim anchoNumbersX As Integer = CInt(sizeNumX.Height) + 1
        ' The top band is at least 21 pixels and grows to fit the general title; the X number band
        ' and then the X title band sit below the plot.
        Dim altoTitGral As Integer = CInt(Math.Max(margenDer, sizeTitGral.Height) + 1)
        '-
        Dim altoEfectivo As Integer
        altoEfectivo = height - margenArriba - anchoEjeX - anchoNumbersX - altoTitGral

        'Rectangulo-grafico
        Dim RectGRAF As Rectangle
        ' RectGRAF is used for drawing; mvarCoorPixel on the next lines gets the same rectangle
        ' for later conversions.
        RectGRAF = Rectangle.FromLTRB(margenIzq + anchoEjeY + anchoNumbersY, altoTitGral, margenIzq + anchoEjeY + _
                                      anchoNumbersY + anchoEfectivo, altoTitGral + altoEfectivo)
        Dim RecLOG As RectangleF
        ' Top is Yhi and bottom is Ylo, so Height is negative and Escala flips Y. With a plot from
        ' pixel 21 to 221 and Y 0..10, y 10 maps to 21 and y 0 maps to 221.
        RecLOG = RectangleF.FromLTRB(Xlo, Yhi, Xhi, Ylo)
        mvarCoorPixel = Rectangle.FromLTRB(margenIzq + anchoEjeY + anchoNumbersY, altoTitGral, margenIzq + anchoEjeY + anchoNumbersY + anchoEfectivo, altoTitGral + altoEfectivo)
        mvarCooLogicas = RectangleF.FromLTRB(Xlo, Yhi, Xhi, Ylo)
        'Dibujo de las graduaciones
        Dim LapizEje As Pen
        LapizEje = New Pen(ColorEje)
        ' Gridlines are drawn one pixel wide; the frame later uses AnchoEje.
        LapizEje.Width = 1
        Dim i As Integer
        Dim y, x1, x2, y1, y2 As Double
        Dim puntoLOG1, puntoLOG2 As PointF
        Dim PuntoPIX1, PuntoPIX2 As Point
        'Lineas horizontales
        For i = 1 To Ny
            y = (i - 1) * dy + Ylo
            'linea horizontal
            x1 = Xlo
            x2 = Xhi
            y1 = y
            y2 = y
            puntoLOG1 = ToPointF(x1, y1)
            puntoLOG2 = ToPointF(x2, y2)
            PuntoPIX1 = Escala(puntoLOG1, RectGRAF, RecLOG)
            PuntoPIX2 = Escala(puntoLOG2, RectGRAF, RecLOG)
            g.DrawLine(LapizEje, PuntoPIX1, PuntoPIX2)
        Next i
        'lineas verticales
        For i = 1 To Nx
            Dim x As Double
            x = (i - 1) * dx + Xlo
            x1 = x
            y1 = Ylo
            x2 = x
            y2 = Yhi
            puntoLOG1 = ToPointF(x1, y1)
            puntoLOG2 = ToPointF(x2, y2)
            PuntoPIX1 = Escala(puntoLOG1, RectGRAF, RecLOG)
            PuntoPIX2 = Escala(puntoLOG2, RectGRAF, RecLOG)
            g.DrawLine(LapizEje, PuntoPIX1, PuntoPIX2)
        Next i
        'Numeracion del eje x
        For i = 1 To Nx
            Dim x, xLabel As Double
            Dim puntoLOG As PointF
            Dim PuntoPIX As Point
            Dim strX As String
            Dim sizeNumX1 As SizeF
            x = (i - 1) * dx + Xlo
            x1 = x
            y1 = Ylo
            puntoLOG = ToPointF(x1, y1)
            PuntoPIX = Escala(puntoLOG, RectGRAF, RecLOG)
            ' punto donde dibujar el titulo dsx = desplazamiento en x
            strX = ""
            If banLogX = True Then
                xLabel = 10.0 ^ x
                strX = Format(xLabel, FmtX)
            Else
                strX = Format(x, FmtX)
            End If
            sizeNumX1 = g.MeasureString(strX, newFont)
            Dim dsx As Single = PuntoPIX.X - sizeNumX1.Width / 2
            Dim dsy As Single = altoTitGral + altoEfectivo + anchoNumbersX / 2 - sizeNumX1.Height / 2
            ' Numeracion del eje x
            g.DrawString(strX, newFont, brushLetras, dsx, dsy)
        Next i
        'numeracion del eje y
        For i = 2 To Ny
            Dim sizeNumY1 As SizeF
            y = (i - 1) * dy + Ylo
            x1 = Xlo
            y1 = y
            ' ubicacion del punto - anexo para calcular
            Dim puntoLOG As PointF
            ' La misma ubicacion pero en pixeles
            Dim PuntoPIX As Point
            ' punto en logico
            puntoLOG = ToPointF(x1, y1)
            ' punto en pixel
            PuntoPIX = Escala(puntoLOG, RectGRAF, RecLOG)
            'escribimos la numeracion del eje
            Dim strY As String
            strY = ""
            If banLogY = True Then
                Dim nivel As Double
                nivel = 10 ^ y
                strY = Format(nivel, FmtY)
            Else
                strY = Format(y, FmtY)
            End If
            sizeNumY1 = g.MeasureString(strY, newFont)
            Dim dsx As Single = margenIzq + anchoEjeY + anchoNumbersY - CInt(sizeNumY1.Width)
            Dim dsy As Single = PuntoPIX.Y - sizeNumY1.Height / 2
            g.DrawString(strY, newFont, brushLetras, dsx, dsy)
        Next i
        Dim STRF As SizeF
        'titulo del eje x
        STRF = g.MeasureString(tituloX, newFont)
        ' The X title is centered under the plot, 3 pixels above the end of the number band.
        Dim dsx1 As Single = margenIzq + anchoEjeY + anchoNumbersY + anchoEfectivo / 2 - STRF.Width / 2
        Dim dsy1 As Single = altoTitGral + altoEfectivo + anchoNumbersX - 3
        g.DrawString(tituloX, newFont, Brushes.Brown, dsx1, dsy1)
        'titulo del eje y
        'planteamiento para una fuente vertical
        Dim formato As StringFormat
        STRF = g.MeasureString(tituloY, newFont)
        formato = New StringFormat()
        formato.FormatFlags = StringFormatFlags.DirectionVertical
        dsx1 = margenIzq
        ' For the vertical Y title, the unrotated width serves as its length when centering it
        ' along the plot height.
        dsy1 = altoTitGral + altoEfectivo / 2 - STRF.Width / 2
        g.DrawString(tituloY, newFont, Brushes.Brown, dsx1, dsy1, formato)
        'titulo general
        STRF = g.MeasureString(tituloGeneral, newFont)
        ' The general title is centered over the plot area, 2 pixels from the top.
        dsx1 = margenIzq + anchoEjeY + anchoNumbersY + anchoEfectivo / 2 - STRF.Width / 2
        dsy1 = 2
        g.DrawString(tituloGeneral, newFont, Brushes.Brown, dsx1, dsy1)
        'Dibujo de los ejes
        LapizEje.Width = AnchoEje
        ' The frame is drawn after the gridlines, so its width covers their ends.
        g.DrawRectangle(LapizEje, RectGRAF)
        LapizEje.Dispose()
        'Dibujo de las curvas
        Dim ic As Integer
        ' Each curve is a polyline of consecutive points. On log axes the values pass through
        ' ValorAGraficar so they match the exponent scale.
        For ic = 1 To NumCurvas
            'Crear lapiz con propiedades de la curva
            Dim CrvLapiz As Pen
            CrvLapiz = New Pen(Curvas(ic).Color)
            CrvLapiz.Width = Curvas(ic).Ancho
            'Dibujar curva
            x1 = Curvas(ic)(1)
            y1 = Curvas(ic).Y(1)
            If Curvas(ic).NumPuntos >= 2 Then
                Dim ip As Integer
                For ip = 2 To Curvas(ic).NumPuntos
                    x2 = Curvas(ic)(ip)
                    y2 = Curvas(ic).Y(ip)
                    ' A segment is skipped when either end is non-positive on a log axis. x1 and
                    ' y1 still advance, so drawing resumes at the next valid pair.
                    Dim banDibuja As Boolean = True
                    If banLogX = True Then
                        If x1 <= 0.0 Or x2 <= 0.0 Then banDibuja = False
                    End If
                    If banLogY = True Then
                        If y1 <= 0.0 Or y2 <= 0.0 Then banDibuja = False
                    End If
                    If banDibuja = True Then
                        '--ala cabeza
                        puntoLOG1 = ToPointF(ValorAGraficar(x1, banLogX), ValorAGraficar(y1, banLogY))
                        puntoLOG2 = ToPointF(ValorAGraficar(x2, banLogX), ValorAGraficar(y2, banLogY))
                        '--a la cola
                        PuntoPIX1 = Escala(puntoLOG1, RectGRAF, RecLOG)
                        PuntoPIX2 = Escala(puntoLOG2, RectGRAF, RecLOG)
                        g.DrawLine(CrvLapiz, PuntoPIX1, PuntoPIX2)
                    End If
                    x1 = x2
                    y1 = y2
                Next ip
            Else
                'curva con un solo punto
                Dim AnchoPunto As Integer
                Dim banDibuja As Boolean = True
                If banLogX = True Then
                    If x1 <= 0.0 Then banDibuja = False
                End If
                If banLogY = True Then
                    If y1 <= 0.0 Then banDibuja = False
                End If
                If banDibuja = True Then
                    Dim puntoLOG As PointF
                    Dim PuntoPIX As Point
                    AnchoPunto = 8
                    puntoLOG = ToPointF(ValorAGraficar(x1, banLogX), ValorAGraficar(y1, banLogY))
                    PuntoPIX = Escala(puntoLOG, RectGRAF, RecLOG)
                    g.DrawEllipse(CrvLapiz, PuntoPIX.X - AnchoPunto \ 2, PuntoPIX.Y - AnchoPunto \ 2, _
                    AnchoPunto, AnchoPunto)
                End If
            End If
            CrvLapiz.Dispose()
        Next ic
        'Dibujo de las mallas (en pixeles) ---------------------------------------------------
        Dim im As Integer
        ' Grid cells are filled after the curves, so they cover them. A grid of Nx by Ny nodes
        ' gives (Nx-1)*(Ny-1) cells, each spanning from node (i,j) up by Dx and Dy. The cell
        ' coordinates go to the logical rectangle without a log transform.
        For im = 1 To NumMallas
            For i = 1 To Mallas(im).grd.Nx - 1
                Dim j As Integer
                For j = 1 To Mallas(im).grd.Ny - 1
                    Dim pLL As PointType
                    Dim pUR As PointType
                    Dim co As Color
                    Dim eCelda As SolidBrush
                    Dim pLog1, pLog2 As PointF
                    Dim pPix1, pPix2 As Point
                    Dim Rect As Rectangle
                    '-coordenadas de la esquina inferior izquierda
                    pLL = Mallas(im).grd.GetCoordinates(i, j)
                    pUR = New PointType(pLL.x + Mallas(im).grd.Dx, pLL.y + Mallas(im).grd.Dy, 0.0)
                    '-valor para la celda
                    y = CDbl(Mallas(im).grd.GetZ(i, j))
                    ' The cell color depends on the node value and on the grid's Zhi and Zlo, as
                    ' passed to GetColor.
                    co = Mallas(im).Ce.GetColor(y, Mallas(im).grd.Zhi, Mallas(im).grd.Zlo)
                    eCelda = New SolidBrush(co)
                    '-calculo de los puntos
                    pLog1 = ToPointF(pLL.x, pLL.y)
                    pLog2 = ToPointF(pUR.x, pUR.y)
                    pPix1 = Escala(pLog1, RectGRAF, RecLOG)
                    pPix2 = Escala(pLog2, RectGRAF, RecLOG)
                    ' Because of the flipped axis, the upper-right corner has the smaller pixel Y,
                    ' so it supplies the top edge.
                    Rect = Rectangle.FromLTRB(pPix1.X, pPix2.Y, pPix2.X, pPix1.Y)
                    '-dibujo
                    g.FillRectangle(eCelda, Rect)
                    eCelda.Dispose()
                Next
            Next
        Next
        'remark
        If CenteredRemark <> "" Then
            Dim sizeRemark As SizeF = g.MeasureString(CenteredRemark, newFont)
            Dim numx As Single = (width - sizeRemark.Width) / 2
            Dim numy As Single = margenArriba + anchoEjeX + 10
            g.DrawString(CenteredRemark, newFont, Brushes.Red, numx, numy)
        End If
        g.Dispose()
        Return NuevoBM
    End Function

    Public Sub DibujaEnBM(ByVal width As Integer, ByVal height As Integer, ByVal newFont As Font, _
    ByVal autoscaleX As Boolean, ByVal autoscaleY As Boolean, Optional ByVal banlogX As Boolean = False, _
    Optional ByVal banlogY As Boolean = False)
        ' With no curves, no grids and no remark, BM becomes a blank bitmap of the requested size
        ' with no background, grid or titles.
        If NumCurvas > 0 Or NumMallas > 0 Or Remark <> "" Then
            BM = Grafica(width, height, newFont, autoscaleX, autoscaleY, banlogX, banlogY)
        Else
            BM = New Bitmap(width, height)
        End If
    End Sub

    Public Sub DibujaENPictureBox(ByVal P As PictureBox, ByVal autoScaleX As Boolean, ByVal autoScaleY As Boolean, _
    Optional ByVal banlogX As Boolean = False, Optional ByVal banlogY As Boolean = False)
        ' The picture box size and font drive the layout. The result is assigned as the box image
        ' and also painted once directly.
        DibujaEnBM(P.Width, P.Height, P.Font, autoScaleX, autoScaleY, banlogX, banlogY)
        Dim g As Graphics
        g = P.CreateGraphics
        P.Image = BM
        g.DrawImage(BM, 0, 0)
        g.Dispose()
    End Sub

#Region "Subrutinas de conveniencia"
    Private Function ValorAGraficar(ByVal u As Double, ByVal banlog As Boolean) As Double
        If banlog = True Then
            ' Log axes plot base-10 exponents, e.g. 1000 becomes 3; callers skip non-positive
            ' values first.
            Return Math.Log10(u)
        Else
            Return u
        End If
    End Function

    ''' <summary>
    ''' Turns data limits into whole decade exponents: Xmax becomes floor(log10)+1 and Xmin becomes
    ''' floor(log10), with Int flooring negatives. E.g. 0.5..200 gives -1..3 and Nx 5. When the two
    ''' end one decade apart, e.g. 20..50 giving 1..2, Xmin drops to 0 so three ticks result. Dx is
    ''' always one decade.
    ''' </summary>
    Private Sub LimGrafLog(ByRef Xmin As Double, ByRef Xmax As Double, ByRef Nx As Integer, ByRef Dx As Double)
        Xmax = CInt(Int(Math.Log10(Xmax)) + 1)
        Xmin = CInt(Int(Math.Log10(Xmin)))
        If Xmin = Xmax - 1 Then Xmin = Xmin - 1
        Nx = CInt(Xmax - Xmin + 1)
        Dx = 1.0
    End Sub

    ' x1,x2 lim.inf.,sup.
    ' n1 - de acuerdo al tic, Nx=5 o Ny=5, sera el numero de subintervalos en donde
    '      n1 es el numero total de marcadores o tics(incluyendo el inferior y el superior)
    ' Dx: tic
    Private Sub LimGraf(ByRef Xmin As Double, ByRef Xmax As Double, ByRef Na As Integer, ByRef Dx As Double)
        Dim m As Integer
        Dim n2 As Double
        Dim x1 As Double
        Dim x2 As Double
        x1 = Xmax : x2 = Xmin
        ' After this x1 holds the larger limit; the magnitude m below is taken from d, the larger
        ' absolute value.
        If x1 < x2 Then Swap(x1, x2)
        Dim d As Double
        d = Math.Max(Math.Abs(x2), Math.Abs(x1))
        ' When both limits are zero, the range becomes 0..1 with five ticks and a step of 0.25.
        If d = 0.0 Then
            Xmax = x2 + 1.0 : Xmin = x2 : Na = 5
            Dx = (Xmax - Xmin) / (Na - 1)
        ElseIf x2 = x1 Then
            n2 = Math.Max(Math.Abs(x1), 0.005)
            Xmin = x1 - n2 : Xmax = x1 + n2 : Na = 3
            Dx = (Xmax - Xmin) / (Na - 1)
        Else
            ' m is the power of ten of d lowered by 0.3, so leading digits below about 2 pick a
            ' tenfold smaller step: d 47 gives m 1, and d 15 gives m 0. The limits are then
            ' rounded out to multiples of 10^m.
            m = CInt(Int(Math.Log(d) / Math.Log(10) - 0.3))
            Xmax = (Int(Xmax / (10 ^ m)) + 1.0) * (10 ^ m)
            Xmin = Int(Xmin / (10 ^ m)) * (10 ^ m)
            Dx = CSng(10 ^ m)
            ' Adjusts the step until there are 5 to 11 ticks: fewer than 5 halves Dx, more than 11
            ' doubles it, and Xmax is snapped to the last tick on each pass. E.g. 3..47 gives
            ' 0..50, Dx 10 and Na 6. For 0..2 the range becomes 0..3; Dx 1 gives Na 4, then Dx 0.5
            ' gives Na 7.
            Do
                ' With a zero step the tick count cannot be computed, so the loop stops.
                If Dx = 0.0 Then
                    Exit Do
                End If
                ' The 1.001 absorbs rounding before CInt, so an exact quotient of 5 gives 6 ticks.
                Na = CInt(1.001 + (Xmax - Xmin) / Dx)
                Xmax = Xmin + (Na - 1) * Dx
                If Na >= 5 And Na <= 11 Then
                    Exit Do
                Else
                    If Na < 6 Then
                        Dx = Dx / 2
                    Else
                        Dx = Dx * 2
                    End If
                End If
            Loop
        End If
    End Sub
    ' Auxiliar que permuta dos numeros
    Public Shared Sub Swap(ByRef x As Double, ByRef y As Double)
        Dim r As Double
        r = x : x = y : y = r
    End Sub

    ''' <summary>
    ''' Same linear mapping as LogToPix, but with the rectangles passed in explicitly.
    ''' </summary>
    Private Function Escala(ByVal PL As PointF, ByVal Pix As Rectangle, ByVal Log As RectangleF) As Point
        Dim Pixel As Point
        Pixel.X = CInt(Pix.Left + (PL.X - Log.Left) * Pix.Width / Log.Width)
        Pixel.Y = CInt(Pix.Top + (PL.Y - Log.Top) * Pix.Height / Log.Height)
        Return Pixel
    End Function

    ''' <summary>
    ''' Narrows both values to Single, as PointF requires, so large values lose precision.
    ''' </summary>
    Private Function ToPointF(ByVal u As Double, ByVal v As Double) As PointF
        Dim p As PointF
        p.X = CSng(u)
        p.Y = CSng(v)
        Return p
    End Function
#End Region

End Class

Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports System.Drawing
Imports System.IO
Public Module Graficas
    ''' <summary>Posición de un PointF a partir de dos coordenadas reales</summary>
    Private Function PointFXY(ByVal u As Double, ByVal v As Double) As PointF
        PointFXY.X = u : PointFXY.Y = v
    End Function
    ''' <summary>
    ''' Both bounds must be greater than zero. They are widened to whole decades and returned as
    ''' base-10 exponents. For example, 3 and 450 give Xmin 0, Xmax 3, Nx 4 and Dx 1.
    ''' </summary>
    Friend Sub LimGrafLog(ByRef Xmin As Double, ByRef Xmax As Double, ByRef Nx As Integer, ByRef Dx As Double)
        Xmax = CInt(Int(Math.Log10(Xmax)) + 1)
        Xmin = CInt(Int(Math.Log10(Xmin)))
        ' A single-decade span is extended one decade down so the axis shows at least three
        ' labels. For example, 20 and 50 give 0 to 2.
        If Xmin = Xmax - 1 Then Xmin -= 1
        Nx = Xmax - Xmin + 1
        Dx = 1
    End Sub

    ''' <summary>Determina los parámetros de ploteo en X a partir de los valores máximo y mínimo</summary>
    Public Sub LimGraf(ByRef Xmin As Double, ByRef Xmax As Double, ByRef Na As Integer, ByRef Dx As Double)
        'deduce los valores máximo y mínimo, el número de particiones y el intervalo del sistema de ejes
        Dim Xmima As Double = Math.Abs(Xmax), Xmimi As Double = Math.Abs(Xmin)
        Dim e As Integer
        If Xmimi > Xmima Then SwapS(Xmima, Xmimi) 'intercambia para que valor absoluto del primero sea mayor
        ' When both bounds are zero, this keeps the logarithm finite.
        If Xmima = 0 Then Xmima = Xmimi + 1
        ' The 0.3 offset picks the next lower power of ten for magnitudes below about 2×10^e. For
        ' example, 1.5 gives e = -1 and 37 gives e = 1.
        e = CInt(Int(Math.Log(Xmima) / Math.Log(10.0#) - 0.3)) ' exponente entero del mayor valor aboluto
        ' Adding 0.9999 before Int rounds Xmax up to a multiple of 10^e. Int rounds Xmin down,
        ' including for negative values. For example, 0 and 37 become 0 and 40 with Dx 10.
        Xmax = Int(CSng(Xmax / (10 ^ e) + 0.9999)) * CSng(10 ^ e)  ' ajusta el valor máximo
        Xmin = Int(CSng(Xmin / (10 ^ e))) * CSng(10 ^ e)  'ajusta el valor mínimo
        Dx = CSng(10 ^ e)  'establece el intervalo en una potencia de 10
        ' Equal bounds are spread half a step each way so the range is never zero.
        If Xmax = Xmin Then 'ajusta valores iguales
            Xmax = Xmin + Dx / 2
            Xmin = Xmin - Dx / 2
        End If
        'ajustes arbitrarios para ajustar los números de intervalos y maximo adecuados
        While True
            ' The 1.001 absorbs single-precision error so an exact multiple still counts. Fewer
            ' than five ticks halves the step and more than eleven doubles it. Each pass re-snaps
            ' Xmax to a whole number of steps above Xmin.
            Na = CShort(1.001 + (Xmax - Xmin) / Dx)
            Xmax = Xmin + (Na - 1) * Dx
            If Na >= 5 And Na <= 11 Then Exit While
            If Na < 6 Then Dx /= 2.0# Else Dx *= 2.0#
        End While
    End Sub
    Private Sub SwapS(ByRef X As Double, ByRef Y As Double)
        'Intercambia dos valores single
        Dim valor As Double
        valor = X : X = Y : Y = valor
    End Sub
    ''' <summary>Evento a elevar durante la ejecución de las funciones de generación de gráficos</summary>
    Public Event Avance(ByVal msg As String, ByVal pctje As Double)
    ''' <summary>Generación de mosaico de puntos Bing Maps </summary>
    ''' <param name="DirectorioGeneral">Directorio de salida de los 'Bing Tiles' generados</param>
    ''' <param name="namePrefix">Primeros caracteres del nombre de cada archivo Png generado</param>
    ''' <param name="zoomMax">Máximo nivel de zoom a generar</param>
    Public Function GeneraMosaicoBing(ByVal malla As ModGRN, ByVal CE As ColorStructure, ByVal DirectorioGeneral As String, ByVal namePrefix As String, Optional ByVal zoomMax As Integer = 0) As String
        ' An empty string means success; other failures come back as message text.
        If DirectorioGeneral = "" Then Return "Directory cannot be empty"
        ' Zoom 0 or above 21 selects the first level whose ground resolution at the grid's lower
        ' latitude is at most a tenth of the mean cell size. If no level qualifies, 21 is kept.
        If zoomMax <= 0 Or zoomMax > 21 Then
            'caclulamos el máximo nivel de zoom automáticamente
            zoomMax = 21
            ' The same 111 km per degree factor is used on both axes. For example, 0.01° cells
            ' give 1110 m and a 111 m target.
            Dim deltaY As Double = malla.Dy * 111 * 1000
            Dim deltaX As Double = malla.Dx * 111 * 1000
            Dim desiredGroundResolution As Double = 0.5 * (deltaY + deltaX) / 10
            For i As Integer = 1 To 21
                Dim g As Double = Microsoft.MapPoint.TileSystem.GroundResolution(malla.Ylo, i)
                If g <= desiredGroundResolution Then
                    zoomMax = i
                    Exit For
                End If
            Next
        End If

        Dim numTiles As Long
        Try
            If Not Directory.Exists(DirectorioGeneral) Then
                Directory.CreateDirectory(DirectorioGeneral)
            End If
        Catch ex As Exception
            Return "Problems creating directory: " & ex.Message
        End Try


        ' Every tile of every level is counted here. This total is the progress denominator.
        Dim numTilesTotales As Long = 0
        For j = 1 To zoomMax
            numTiles = CInt(2 ^ j)
            numTilesTotales += numTiles * numTiles
        Next

        Dim numTilesRecorridos As Long = 0
        ' No separator is added between the prefix and the quadkey.
        Dim rutaPrefijo As String = DirectorioGeneral & Path.DirectorySeparatorChar & namePrefix.Trim
        For zoom = 1 To zoomMax

            'N será el numero de mosaicos en cada eje
            Dim N As Integer = CInt(2 ^ zoom - 1)

            For tileX = 0 To N 'mosaicos hacia la derecha
                For tileY = 0 To N  'mosaicos hacia abajo

                    Dim p As New Point, p2 As New Point
                    Microsoft.MapPoint.TileSystem.TileXYToPixelXY(tileX, tileY, p.X, p.Y)
                    ' Adding 255 reaches the last pixel of the 256-pixel tile, inclusive.
                    p2.X = p.X + 255
                    p2.Y = p.Y + 255

                    Dim tileBoundaries As New BoundingBox
                    ' Pixel Y grows southward, so bottom-left gives the minimum latitude and
                    ' longitude and top-right gives the maximum.
                    Microsoft.MapPoint.TileSystem.PixelXYToLatLong(p.X, p2.Y, zoom, tileBoundaries.Ymin, tileBoundaries.Xmin)
                    Microsoft.MapPoint.TileSystem.PixelXYToLatLong(p2.X, p.Y, zoom, tileBoundaries.Ymax, tileBoundaries.Xmax)

                    'check if bing tile has a section with data:
                    If tileBoundaries.Intersects(malla.MyGridHeader.ToBoundingBox) Then

                        Dim qK As String = Microsoft.MapPoint.TileSystem.TileXYToQuadKey(tileX, tileY, zoom)
                        Dim bmp As New Bitmap(256, 256)
                        For col As Integer = 0 To 255
                            For fila As Integer = 0 To 255

                                Dim x As Integer = p.X + col
                                Dim y As Integer = p.Y + fila

                                Dim pp As New PointType(0, 0, 0)
                                ' Latitude goes into pp.y and longitude into pp.x.
                                Microsoft.MapPoint.TileSystem.PixelXYToLatLong(x, y, zoom, pp.y, pp.x)

                                If malla.InsideGrid(pp) Then
                                    Dim zz As Double = malla.GetZValue(pp, TipoInterpolacion.BSpline)
                                    Dim c As System.Drawing.Color = CE.GetColor(zz, malla.Zhi, malla.Zlo)
                                    bmp.SetPixel(col, fila, c)
                                Else
                                    ' Pixels outside the grid stay transparent so the tile can
                                    ' overlay other layers.
                                    bmp.SetPixel(col, fila, Color.Transparent)
                                End If
                            Next
                        Next

                        Dim file As String = rutaPrefijo & qK & ".png"
                        bmp.Save(file, Imaging.ImageFormat.Png)
                        bmp.Dispose()

                    End If
                    ' Skipped tiles are counted too, so progress reaches 100 after the last level.
                    numTilesRecorridos += 1
                Next
            Next
            RaiseEvent Avance("Bing Tiles are being created", numTilesRecorridos / numTilesTotales * 100)
        Next
        Return ""
    End Function

End Module

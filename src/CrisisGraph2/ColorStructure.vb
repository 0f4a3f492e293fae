Option Explicit On
Imports System.Drawing
Imports System.Xml.Serialization

''' <summary> Estructura de niveles de color </summary>
<CLSCompliant(True)> Public Class ColorStructure
    ''' <summary>
    ''' Colors and levels are parallel arrays. The color at index i applies fully at relative
    ''' level i, and the setters keep both arrays the same length.
    ''' </summary>
    Private mvarMatrizColores() As Drawing.Color
    Private mvarZrel() As Double
    Private mvarOpacidad As Byte = 255
    ''' <summary>
    ''' GetColor returns this when the structure has no colors.
    ''' </summary>
    Private Shared DefColor As Color = Color.Black
    ''' <summary>Constructor sin parámetros de la estructura de color</summary>
    Public Sub New()
    End Sub
    ''' <summary>Constructor con parámetros de la estructura de color</summary>
    Public Sub New(ByVal newMat() As Color, ByVal newZrel() As Double)
        mvarMatrizColores = newMat : mvarZrel = newZrel
    End Sub
    ''' <summary>Número de colores en la estructura</summary>
    Public Property NumColores() As Integer
        Get
            If mvarZrel Is Nothing Then
                Return 0
            Else
                Return mvarZrel.Count
            End If
        End Get
        Set(ByVal Value As Integer)
            ' Preserve keeps existing entries, and new slots get Color.Empty and level 0. A
            ' value of zero or less leaves both arrays with zero length.
            If Value > 0 Then
                ReDim Preserve mvarMatrizColores(Value - 1)
                ReDim Preserve mvarZrel(Value - 1)
            Else
                ReDim mvarMatrizColores(-1)
                ReDim mvarZrel(-1)
            End If
        End Set
    End Property
    ''' <summary>Opacidad de los colores de la estructura</summary>
    Public Property Opacidad As Byte
        Get
            Return mvarOpacidad
        End Get
        Set(value As Byte)
            mvarOpacidad = value
            ' Only alpha is replaced and RGB is kept. Interpolated colors take their alpha
            ' from mvarOpacidad.
            For i As Integer = 0 To Me.NumColores - 1
                mvarMatrizColores(i) = Color.FromArgb(value, mvarMatrizColores(i))
            Next
        End Set
    End Property
    ''' <summary>Niveles, en [0,1], de la estructura</summary>
    Public Property Niveles() As Double()
        Get
            Return mvarZrel
        End Get
        Set(ByVal Value() As Double)
            ' Value must not be Nothing. The colors array is resized to match, and new slots
            ' get Color.Empty.
            mvarZrel = Value : ReDim Preserve mvarMatrizColores(Value.Count - 1)
        End Set
    End Property
    ''' <summary>Enumeración de los colores de la estructura</summary>
    <XmlIgnore()> Public Property Colores() As Color()
        Get
            Return mvarMatrizColores
        End Get
        Set(ByVal Value() As Color)
            mvarMatrizColores = Value
            Dim ncolors As Integer = Value.Count
            ' The levels array is resized to the color count.
            ReDim Preserve mvarZrel(ncolors - 1)
        End Set
    End Property
    ''' <summary> Colores codificados en enteros ( 4 bytes de A,R,G y B ) </summary>
    Public Property ColorCode() As Integer()
        Get
            ' Reading this requires the colors array to be set.
            Dim iva(mvarMatrizColores.Length - 1) As Integer
            For i As Integer = 0 To mvarMatrizColores.Length - 1
                iva(i) = mvarMatrizColores(i).ToArgb
            Next
            Return iva
        End Get
        Set(ByVal Value() As Integer)
            ' ToArgb and FromArgb keep alpha in the high byte, so opacity round-trips. For
            ' example, opaque red is &HFFFF0000.
            Dim n As Integer = Value.Length
            ReDim Preserve mvarMatrizColores(n - 1)
            ReDim Preserve mvarZrel(n - 1)
            For i As Integer = 0 To n - 1
                mvarMatrizColores(i) = Color.FromArgb(Value(i))
            Next
        End Set
    End Property
    ''' <summary>Color de una escala de colores dado un nivel, un máximo y un mínimo</summary>
    Public Function GetColor(z As Double, Zmax As Double, Zmin As Double) As Color
        If Me.NumColores = 0 Then Return DefColor
        If Me.NumColores = 1 Then Return mvarMatrizColores(0)
        ' Equal bounds would divide by zero, so the first color is returned instead.
        If Zmax = Zmin Then Return mvarMatrizColores(0)
        Dim nm As Integer = Me.NumColores - 1
        ' calcula la Zadim en [0,1]
        Dim Zadim As Double = (z - Zmin) / (Zmax - Zmin)
        ' Values outside the range clamp to the end colors, which keep their own alpha.
        If Zadim <= 0 Then Return mvarMatrizColores(0)
        If Zadim >= 1 Then Return mvarMatrizColores(Me.NumColores - 1)
        Dim i As Integer
        ' The loop stops at the first level at or above Zadim, so levels must ascend and reach
        ' 1.
        For i = 1 To nm
            If Zadim <= mvarZrel(i) Then Exit For
        Next i
        ' si mvarZrel(i-1)<Z<=mvarZrel(i) interpola entre mvarMatrizColores(i) y mvarMatrizColores(i-1)
        Dim fi As Double = (CDbl(mvarMatrizColores(i).R) - mvarMatrizColores(i - 1).R) / (mvarZrel(i) - mvarZrel(i - 1))
        Dim fj As Double = (CDbl(mvarMatrizColores(i).G) - mvarMatrizColores(i - 1).G) / (mvarZrel(i) - mvarZrel(i - 1))
        Dim fv As Double = (CDbl(mvarMatrizColores(i).B) - mvarMatrizColores(i - 1).B) / (mvarZrel(i) - mvarZrel(i - 1))
        Return Color.FromArgb(mvarOpacidad, CByte(mvarMatrizColores(i - 1).R + fi * (Zadim - mvarZrel(i - 1))),
                              CByte(mvarMatrizColores(i - 1).G + fj * (Zadim - mvarZrel(i - 1))),
                              CByte(mvarMatrizColores(i - 1).B + fv * (Zadim - mvarZrel(i - 1))))
    End Function
    ''' <summary>Extructura de colores predeterminada. Retorna un objeto tipo ColorStructure con opacidad 'Opacity' (255 por defecto)</summary>
    Public Shared Function DefaultStructure(Optional ByVal Opacity As Byte = 255) As ColorStructure
        Dim ValoresRl() As Double
        ReDim ValoresRl(5)
        ValoresRl(0) = 0 : ValoresRl(1) = 0.1 : ValoresRl(2) = 0.3 : ValoresRl(3) = 0.6 : ValoresRl(4) = 0.8 : ValoresRl(5) = 1
        Dim cols(5) As Color
        cols(0) = Color.FromArgb(Opacity, 255, 255, 255)
        cols(1) = Color.FromArgb(Opacity, 0, 200, 200)
        cols(2) = Color.FromArgb(Opacity, 0, 128, 64)
        cols(3) = Color.FromArgb(Opacity, 255, 255, 0)
        cols(4) = Color.FromArgb(Opacity, 255, 128, 0)
        cols(5) = Color.FromArgb(Opacity, 255, 0, 0)
        Dim cs = New ColorStructure(cols, ValoresRl)
        ' The colors already carry Opacity, so only the field used for interpolated colors is
        ' set.
        cs.mvarOpacidad = Opacity
        Return cs
    End Function
    ''' <summary>Estructura de grises de CapraTopo predeterminada para sombras (color de 50% de opacidad)</summary>
    Public Shared Function CapraTopoStructure(Optional ByVal Opacity As Byte = 128) As ColorStructure
        Dim ValoresRel() As Double
        ReDim ValoresRel(1)
        ValoresRel(0) = 0 : ValoresRel(1) = 1
        Dim cols(1) As Color
        cols(0) = System.Drawing.Color.FromArgb(Opacity, 0, 0, 0)
        cols(1) = System.Drawing.Color.FromArgb(Opacity, 255, 255, 255)
        Dim cs = New ColorStructure(cols, ValoresRel)
        cs.mvarOpacidad = Opacity
        Return cs
    End Function
    ''' <summary>Estructura generada para rojo-blanco-azul variando la opacidad ( de 0 a 255)</summary>
    Public Shared Function RedBlueStructure(ByVal Opacity As Byte) As ColorStructure
        Dim ValoresRel() As Double
        ReDim ValoresRel(2)
        ValoresRel(0) = 0 : ValoresRel(1) = 0.5 : ValoresRel(2) = 1
        Dim cols(2) As Color
        cols(0) = System.Drawing.Color.FromArgb(Opacity, 255, 0, 0)
        cols(1) = System.Drawing.Color.FromArgb(Opacity, 255, 255, 255)
        cols(2) = System.Drawing.Color.FromArgb(Opacity, 0, 0, 255)
        Dim cs = New ColorStructure(cols, ValoresRel)
        cs.mvarOpacidad = Opacity
        Return cs
    End Function
    ''' <summary>
    ''' Estructura generada para codificar intervalos de microzonación sísmica (de amarillo a rojo)
    ''' </summary>
    Public Shared Function MicrozoningStructure(Optional opacity As Byte = 255) As ColorStructure
        Dim ValoresRel(1) As Double, cols(1) As Color
        ValoresRel(0) = 0 : ValoresRel(1) = 1
        ' Only RGB is copied from the named colors so that opacity replaces their alpha.
        cols(0) = Color.FromArgb(opacity, Color.Yellow.R, Color.Yellow.G, Color.Yellow.B)
        cols(1) = Color.FromArgb(opacity, Color.Red.R, Color.Red.G, Color.Red.B)
        Dim cs = New ColorStructure(cols, ValoresRel)
        cs.mvarOpacidad = opacity
        Return cs
    End Function
    ''' <summary>
    ''' Estructura generada entre dos colores
    ''' </summary>
    ''' <param name="ColorLow">Color inferior</param>
    ''' <param name="ColorHigh">Color superior</param>
    ''' <param name="Opacity">Opacidad (255 por defecto)</param>
    Public Shared Function FromColor1ToColor2(ColorLow As Color, ColorHigh As Color, Optional Opacity As Byte = 255) As ColorStructure
        Dim ValoresRl(1) As Double, cols(1) As Color
        ValoresRl(0) = 0 : ValoresRl(1) = 1
        ' These colors keep their own alpha, and Opacity applies only to interpolated colors.
        cols(0) = ColorLow
        cols(1) = ColorHigh
        Dim cs = New ColorStructure(cols, ValoresRl)
        cs.mvarOpacidad = Opacity
        Return cs
    End Function
End Class

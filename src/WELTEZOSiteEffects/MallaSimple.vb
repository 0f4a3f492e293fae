Imports WELTEZO.FileTypes
Imports Crisis.Geometry
''' <summary>
''' Implementación simple de las mallas de efectos de sitio.
''' La malla está compuesta por un grn y un solo campo que es el de amplificación
''' en (roca), es decir, la tabla de amplificación no está normalizada
''' </summary>
''' <remarks>
''' Esta implementación no admite que se varíe el número de 
''' períodos en el espectro calculado
''' </remarks>
<CLSCompliant(True)> _
Public Class MallaSimple
    Implements IMallaEfectosSitio

    ''' <summary>
    ''' The .ft table holds one amplification curve for the whole grid, and the grid only
    ''' decides whether a point is inside it.
    ''' </summary>
    Private mvarTs As New ModGRN(TipoVariable.Float_4)
    Private mvarArchivoBase As String
    Private mvarPeriodos() As Double, mvarAmpli() As Double

    ''' <summary>
    ''' Número de períodos que tiene el archivo
    ''' </summary>
    Public ReadOnly Property NumPeriodos() As Integer
        Get
            If mvarPeriodos Is Nothing Then Return 0
            ' After Close the arrays are empty rather than Nothing, so this reports -1.
            Return UBound(mvarPeriodos)
        End Get
    End Property
    Public Sub Close() Implements IMallaEfectosSitio.Close
        mvarTs.Clear()
        ReDim mvarPeriodos(-1)
        ReDim mvarAmpli(-1)
        mvarArchivoBase = ""
    End Sub

    Public Function GetSiteEffectsFromGrid(ByVal punto As PointType, ByVal PeriodosDeseados() As Double) As IREfectosSitio Implements IMallaEfectosSitio.GetSiteEffectsFromGrid
        ' El procedimiento es simple. Utiliza el objeto GRN para saber si
        ' se sale de la malla; en su caso, devuelve la unidad.
        ' Si está dentro de la malla, saca el Ts y la tabla de amplificación
        ' por defecto en contra de lo indicado por la IRC que suavizaba
        ' las esquinas, que aquí no consideramos.
        Dim PeriodosEspectrales() As Double = {0.0, 10000.0}
        ' There is a single acceleration level, so GetAmplitude returns these values for any
        ' acceleration. Element 0 of PeriodosDeseados is ignored.
        Dim datos As New FTSitioSismo(1, PeriodosEspectrales, PeriodosDeseados)
        Dim A As Double
        ' Points outside the grid get amplification 1 at every period.
        If Not mvarTs.InsideGrid(punto) Then
            datos.HazUnitaria()
            datos.TipoDeSuelo = 1
        Else
            datos.PeriodoDeSitio = Me.PeriodoDeSitio(punto)
            datos.TipoDeSuelo = 1 ' roca
            ' hacemos la interpolación por mínimos cuadrados logarítmicos
            For i = 1 To UBound(PeriodosDeseados)
                A = Interpola(PeriodosDeseados(i))
                datos.SetFTValue(1, 1, i, A)
            Next
        End If
        Return datos
    End Function

    ' Interpola para sacar la amplificación en el punto deseado
    Private Function Interpola(ByVal T As Double) As Double
        ' Periods outside the table take the end value. Periods and amplifications must be
        ' positive for the logarithms.
        If T <= mvarPeriodos(1) Then Return mvarAmpli(1)
        If T >= mvarPeriodos(NumPeriodos) Then Return mvarAmpli(NumPeriodos)
        Dim i As Integer
        Dim a As Double
        ' Any T below the last period meets the test by i = NumPeriodos, so the throw below is
        ' reached only when T is NaN.
        For i = 2 To NumPeriodos
            If T <= mvarPeriodos(i) Then
                Dim LX As Double, LXmin As Double, LXmax As Double, LY As Double
                Dim LYmin As Double, LYmax As Double
                ' Interpolation is linear in log-log space. For example, neighbours (0.1, 1)
                ' and (1.0, 10) at T = 0.316 give LX = -0.5, slope 1 and LY = 0.5, so the
                ' amplification is 3.16.
                LX = Math.Log10(T)
                LXmin = Math.Log10(mvarPeriodos(i - 1))
                LXmax = Math.Log10(mvarPeriodos(i))
                LYmin = Math.Log10(mvarAmpli(i - 1))
                LYmax = Math.Log10(mvarAmpli(i))
                a = (LYmax - LYmin) / (LXmax - LXmin)
                LY = LYmin + a * (LX - LXmin)
                Return 10 ^ LY
            End If
        Next i
        ' Si llegamos aquí, no se ha podido interpolar
        Throw New Exception("Error interpolando FT simple")
    End Function

    Public ReadOnly Property MyGridHeader() As GridHeader Implements IMallaEfectosSitio.MyGridHeader
        Get
            Return mvarTs.MyGridHeader()
        End Get
    End Property

    Public Function OpenRead(ByVal archivoBase As String) As ArrayList Implements IMallaEfectosSitio.OpenRead
        Dim reply As New ArrayList

        ' --------- Comprobamos que no se produce algún error
        If Not System.IO.File.Exists(archivoBase & ".grd") Then
            reply.Add("No existe el archivo " & archivoBase & ".grd")
        End If
        If Not System.IO.File.Exists(archivoBase & ".ft") Then
            reply.Add("No existe el archivo " & archivoBase & ".ft")
        End If
        ' Both files are checked before either one is read. An empty list means success.
        If reply.Count > 0 Then Return reply
        mvarTs.ReadGRNFromFile(archivoBase & ".grd")

        ' The grid and base name are set before the .ft file is read, so a failure reading it
        ' still leaves them set.
        mvarArchivoBase = archivoBase

        ' Abrimos el archivo de regiones y cogemos los datos
        Dim arFile As Integer = FreeFile()
        Try
            FileOpen(arFile, archivoBase & ".ft", OpenMode.Input)
            Dim LastPeriodo As Integer = 0
            ' The format is a count followed by that many period and amplification pairs, with
            ' periods in ascending order.
            Input(arFile, LastPeriodo)
            ReDim mvarPeriodos(LastPeriodo)
            ReDim mvarAmpli(LastPeriodo)
            Dim i As Integer
            For i = 1 To LastPeriodo
                Input(arFile, mvarPeriodos(i))
                Input(arFile, mvarAmpli(i))
            Next
            OpenRead = reply
        Catch ex As Exception
            reply.Add(ex.Message)
            OpenRead = reply
        Finally
            FileClose(arFile)
        End Try
    End Function

    Public ReadOnly Property PeriodoDeSitio(ByVal posicion As Crisis.Geometry.PointType) As Double Implements IMallaEfectosSitio.PeriodoDeSitio
        Get
            ' Returns the same value for every position.
            Return 0.5

        End Get
    End Property
End Class

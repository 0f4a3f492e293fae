''' <summary>
''' A class which implements a linearly interpolated AME
''' </summary>
''' <remarks>Aquí se almacena en un archivo de hazard binario una situación de amenaza.
''' Versión 04/2011 de lectura - escritura del archivo asociado a la malla de amenaza.
''' Optimización de algoritmo de lectura de todas las intensidades de un punto.
''' Se utiliza el método directo de interpolación Delauney en lugar de la interpolación spline en 2D.</remarks>
Public Class AMELineal
    Implements IAME
#Region "Implementación de la interfaz IAMPEspecifico"
    Private mvarMetadatos As New MetadatosCAPRA.MetaDatosCAPRA
    Private mvarHazardType As TipoAmenaza
    Private mvarRandomType As RandomFunctions.TipoDistribucion
    Private mvarNumIntensities As Integer
    Private mvarNumMoments As Integer
    Private mvarCurrentScenario As Integer
    ''' <summary>
    ''' Opened by OpenWrite or OpenRead and shared by every later read, write and seek, so one
    ''' AMELineal works on only one file at a time; Close writes the head back if the stream is
    ''' writable and then closes it.
    ''' </summary>
    Private mvarFs As IO.FileStream
    ''' <summary>
    ''' The only scenario held in memory. ReadScenario overwrites it from the file, and the drawing,
    ''' interpolation and current-scenario properties all read from it, so what they return depends
    ''' on which scenario was read last.
    ''' </summary>
    Private mvarEscLin As EscenarioLineal
    Private mvarActive As Boolean
    Private mvarFilename As String
    Private mvarNumScenarios As Integer
    ''' <summary>
    ''' File offsets of each scenario, stored plus one and 1-based. Index NumScenarios+1 marks the
    ''' end of the last scenario. Readers subtract one before seeking.
    ''' </summary>
    Private mvarPointers() As Long
    Private mvarNombreEscenarios() As String
    Private mvarFrecuencias() As Double
    Public Event TerminoEscenarioAmenaza(ByVal porcentaje As Double) Implements IAMEEspecifico.TerminoEscenarioAmenaza


    ''' <summary>
    ''' Sets up a writable grid with counts, hazard type and distribution; the metadata is copied
    ''' through IgualaCon rather than shared. The scenario count starts at zero and AddScenario
    ''' raises it.
    ''' </summary>
    Public Sub New(ByVal numInt As Integer, ByVal numMom As Integer, ByVal newHazard As TipoAmenaza, ByVal newRandomType As RandomFunctions.TipoDistribucion, ByVal newMetadata As MetadatosCAPRA.MetaDatosCAPRA)

        mvarNumIntensities = numInt
        mvarNumMoments = numMom
        mvarHazardType = newHazard
        mvarRandomType = newRandomType
        mvarMetadatos.IgualaCon(newMetadata)
        mvarCurrentScenario = 0
        mvarEscLin = New EscenarioLineal(numInt, numMom)
        mvarActive = True
        mvarNumScenarios = 0
    End Sub
    ''' <summary>
    ''' Used before OpenRead, which fills every header field from the file; the empty
    ''' EscenarioLineal gives Close and the current-scenario properties an object to work on.
    ''' </summary>
    Public Sub New()
        mvarEscLin = New EscenarioLineal(0, 0)
    End Sub

    Public ReadOnly Property MyClassName() As String Implements WELTEZO.HazardGrid.IAME.MyClassName
        Get
            MyClassName = "WELTEZO.HazardGrid.AMELineal"
        End Get
    End Property

    ''' <summary>
    ''' FileMode.Create truncates any existing file. The head written here holds a scenario count of
    ''' zero; Close later rewrites it with the real count and bounds.
    ''' </summary>
    Public Sub OpenWrite(ByVal Archivo As String) Implements IAMEEspecifico.OpenWrite
        Dim bw As IO.BinaryWriter
        mvarFilename = Archivo
        mvarCurrentScenario = 0
        mvarFs = New IO.FileStream(Archivo, IO.FileMode.Create, IO.FileAccess.Write)
        bw = New IO.BinaryWriter(mvarFs)
        WriteHead(bw)
    End Sub
    ''' <summary>
    ''' The field order here must match ReadHead exactly: class name string, metadata, hazard as
    ''' Int16, distribution as Int32, then intensity, scenario and moment counts as Int32.
    ''' </summary>
    Public Sub WriteHead(ByVal bw As IO.BinaryWriter) Implements IAME.WriteHead
        bw.Write(MyClassName)
        mvarMetadatos.escribirBinario(bw)

        bw.Write(CShort(mvarHazardType))
        bw.Write(CInt(mvarRandomType))
        bw.Write(mvarNumIntensities)
        bw.Write(mvarNumScenarios)
        bw.Write(mvarNumMoments)
    End Sub
    ''' <summary>
    ''' A class name that differs from MyClassName, or metadata that fail to read, raise
    ''' InvalidCastException before any counts are taken, so a file of another AME class is rejected
    ''' at its first string.
    ''' </summary>
    Public Sub ReadHead(ByVal br As IO.BinaryReader) Implements IAME.ReadHead
        Dim Cadena As String
        Cadena = br.ReadString
        If Cadena <> MyClassName Then Throw New System.InvalidCastException("Reading AME of the wrong class: " & Cadena)
        If Not mvarMetadatos.leerBinario(br) Then Throw New System.InvalidCastException("Errors reading metadata " & Cadena)

        Dim mvarAmenaza As Short
        mvarAmenaza = br.ReadInt16
        mvarHazardType = CType(mvarAmenaza, TipoAmenaza)
        Dim mvarAlea As Integer
        mvarAlea = br.ReadInt32
        Me.mvarRandomType = CType(mvarAlea, RandomFunctions.TipoDistribucion)
        mvarNumIntensities = br.ReadInt32
        mvarNumScenarios = br.ReadInt32
        mvarNumMoments = br.ReadInt32
    End Sub
    ''' <summary>
    ''' Each scenario is appended at the stream's current position, right after the head or the
    ''' previous scenario, so scenarios must be added in order between OpenWrite and Close. Any
    ''' failure is rethrown as InvalidCastException.
    ''' </summary>
    Public Sub AddScenario(newEsc As EscenarioLineal) Implements IAMEEspecifico.AddScenario
        Try
            newEsc.Write(mvarFs)
            mvarNumScenarios += 1
            Dim Malla As New FileTypes.GridHeader
            ' Only the header of intensity 1, moment 1 widens the metadata bounds, so BoundsXY
            ' reflects that field of every added scenario.
            Malla.IgualaGridHeaderCon(newEsc.CurrentScenarioHeader(1, 1))
            mvarMetadatos.WestBound = Math.Min(mvarMetadatos.WestBound, Malla.Xlo)
            mvarMetadatos.EastBound = Math.Max(mvarMetadatos.EastBound, Malla.Xhi)
            mvarMetadatos.NorthBound = Math.Max(mvarMetadatos.NorthBound, Malla.Yhi)
            mvarMetadatos.SouthBound = Math.Min(mvarMetadatos.SouthBound, Malla.Ylo)
        Catch ex As Exception
            Throw New System.InvalidCastException("Trying to add a wrong escenario in Lineal AME v2")
        End Try
    End Sub
    ''' <summary>
    ''' Works for both modes. A write stream gets the final head; a read stream is only closed. The
    ''' name arrays are shrunk to one element, so ScenarioName and Frequency should not be used
    ''' after Close.
    ''' </summary>
    Public Sub Close() Implements IAMEEspecifico.Close
        If mvarFs IsNot Nothing Then
            If mvarFs.CanWrite Then
                ' Must ensure that the head is the first thing written to this file
                mvarFs.Position = 0
                ' The writer wraps the same stream, and overwriting in place keeps the scenario
                ' data only if the new head is as long as the one OpenWrite wrote; here only the
                ' counts and bounds change.
                Dim bw As New IO.BinaryWriter(mvarFs)
                WriteHead(bw)
            End If
            mvarFs.Close()
        End If
        mvarFilename = ""
        ReDim mvarNombreEscenarios(0)
        ReDim mvarFrecuencias(0)
        ReDim mvarPointers(0)
        mvarEscLin.Close()
    End Sub
    Public ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As FileTypes.GridHeader Implements IAMEEspecifico.CurrentScenarioGridHeader
        Get
            ' Reads from the scenario in memory, so callers needing another scenario must call
            ' ReadScenario first, as the drawing and intensity methods do.
            CurrentScenarioGridHeader = mvarEscLin.CurrentScenarioHeader(NumIntensity, NumMoment)
        End Get
    End Property
    Public Sub DrawBitMap(ByRef grafWELTEZO As Crisis.Graph2.GraficaWELTEZO, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As Crisis.Graph2.ColorStructure)
        ' ReadScenario does nothing when the number is already loaded, so repeated draws of one
        ' scenario seek the file only once.
        If numEscenario <> mvarCurrentScenario Then
            ReadScenario(numEscenario)
        End If

        mvarEscLin.DrawBitMap(grafWELTEZO, numIntensity, numMoment, ce)
    End Sub
    Function DrawPureBitMap(ByVal width As Integer, ByVal height As Integer, ByVal zoom As Crisis.Geometry.BoundingBox, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As Crisis.Graph2.ColorStructure) As Bitmap Implements IAME.DrawPureBitMap
        If numEscenario <> mvarCurrentScenario Then
            ReadScenario(numEscenario)
        End If
        ' Draws onto a new white canvas with an 8-point sans-serif font for the given zoom box and
        ' size, and returns its bitmap.
        Dim grafWELTEZO As New Crisis.Graph2.GraficaWELTEZO(zoom, width, height, Drawing.Color.White, New Drawing.Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Point))
        mvarEscLin.DrawBitMap(grafWELTEZO, numIntensity, numMoment, ce)
        Return grafWELTEZO.BM
    End Function

    ''' <summary>
    ''' Loads every scenario in turn, so its cost grows with the file. It raises
    ''' TerminoEscenarioAmenaza with the percentage done, for example 50 after scenario 2 of 4.
    ''' </summary>
    Public Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As FileTypes.GridHeader Implements IAMEEspecifico.GetBoundsXYZ
        Dim OldScenario As Integer = mvarCurrentScenario
        Dim MiCoord As New FileTypes.GridHeader
        Dim mvarNx As Short
        Dim mvarNy As Short
        Dim minX As Double = 1.0E+20
        Dim maxX As Double = -1.0E+20
        Dim minY As Double = 1.0E+20
        Dim maxY As Double = -1.0E+20
        Dim minZ As Double = 1.0E+20
        Dim maxZ As Double = -1.0E+20
        mvarNy = 0
        mvarNx = 0
        ' The start values of plus and minus 1e20 are replaced by the first scenario's bounds.
        ' With zero scenarios the loop is skipped and those sentinels end up in the header.
        For i As Integer = 1 To NumScenarios
            Call ReadScenario(i)
            MiCoord = CurrentScenarioGridHeader(NumIntensity, NumMoment)
            minX = Math.Min(minX, MiCoord.Xlo)
            minY = Math.Min(minY, MiCoord.Ylo)
            maxX = Math.Max(maxX, MiCoord.Xhi)
            maxY = Math.Max(maxY, MiCoord.Yhi)
            minZ = Math.Min(minZ, MiCoord.Zlo)
            maxZ = Math.Max(maxZ, MiCoord.Zhi)
            mvarNx = Math.Max(mvarNx, MiCoord.Nx)
            mvarNy = Math.Max(mvarNy, MiCoord.Ny)
            RaiseEvent TerminoEscenarioAmenaza(CDbl(i) / CDbl(NumScenarios) * 100)
        Next
        ' Reloads the scenario held before the scan. If none had been loaded (number 0),
        ' ReadScenario ignores it and the last scenario read stays in memory.
        Call ReadScenario(OldScenario)
        GetBoundsXYZ = New FileTypes.GridHeader
        GetBoundsXYZ.FillGridHeader(mvarNx, mvarNy, minX, maxX, minY, maxY, minZ, maxZ)
    End Function
    ReadOnly Property BoundsXY() As Crisis.Geometry.BoundingBox Implements IAME.BoundsXY
        Get
            BoundsXY = New Crisis.Geometry.BoundingBox(mvarMetadatos.WestBound, mvarMetadatos.EastBound, mvarMetadatos.SouthBound, mvarMetadatos.NorthBound)
        End Get
    End Property
    Public Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As Crisis.Geometry.PointType, ByVal Argumentos() As Double) As Double Implements IAME.GetIntensidad
        If (NumScenario <= 0) Or (NumScenario > NumScenarios) Then Return -10000.0
        If (NumInt <= 0) Or (NumInt > NumIntensities) Then Return -10000.0
        If (NumMoment <= 0) Or (NumMoment > NumMoments) Then Return -10000.0

        If NumScenario <> mvarCurrentScenario Then
            ReadScenario(NumScenario)
        End If

        ' The grid of the requested intensity and moment decides whether the point is inside. Only
        ' inside points reach the triangular interpolation.
        If Not CurrentScenarioGridHeader(NumInt, NumMoment).InsideGrid(Posicion) Then
            Return Double.NaN
        End If

        ' The value comes from the scenario's triangulated points by linear interpolation, not
        ' from a regular raster.
        GetIntensidad = mvarEscLin.GetZValueTriangular(Posicion, NumInt, NumMoment)
    End Function


    ''' <summary>
    ''' Returns a grid of intensities for a given scenario, intensity, and moment, which has to be conditioned.
    ''' </summary>
    ''' <param name="Grid">Returns the intensity values on the area grid</param>
    ''' <param name="numScenario">The current scenario number</param>
    ''' <param name="numIntensity">The intensity field</param>
    ''' <param name="numMoment">The moment to be renturned</param>
    ''' <remarks>uses the linear interpolation algorithm as implemented por GetZValueTriangular of EscenarioLineal</remarks>
    Public Sub GetIntensityGrid(ByRef Grid As Double(,), ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer)
        Dim mallaSalida As FileTypes.GridHeader
        Dim loc As Crisis.Geometry.PointType

        If numScenario <> Me.mvarCurrentScenario Then
            Me.ReadScenario(numScenario)
        End If

        mallaSalida = Me.CurrentScenarioGridHeader(numIntensity, numMoment)

        ' The array runs from 0, but only indices 1 to Nx and 1 to Ny are filled, so row 0 and
        ' column 0 stay at zero.
        ReDim Grid(0 To mallaSalida.Nx, 0 To mallaSalida.Ny)
        For x As Integer = 1 To mallaSalida.Nx
            For y As Integer = 1 To mallaSalida.Ny
                loc = mallaSalida.GetCoordinates(x, y)

                Grid(x, y) = Me.GetIntensidad(numScenario, numIntensity, numMoment, loc, Nothing)
            Next
        Next
    End Sub
    Private Function GetLenghtNextScenario() As Long
        Call mvarEscLin.GetLengthNextScenario(Me.mvarFs)
    End Function
    ''' <summary>
    ''' Returns False only when the file does not exist. A bad head closes the stream and rethrows.
    ''' After success scenario 1 is loaded.
    ''' </summary>
    Function OpenRead(ByVal Archivo As String) As Boolean Implements IAMEEspecifico.OpenRead
        Dim bw As IO.BinaryReader
        Dim i As Integer, loPos As Long
        If Not IO.File.Exists(Archivo) Then Return False

        mvarFilename = Archivo
        mvarFs = New IO.FileStream(Archivo, IO.FileMode.Open, IO.FileAccess.Read)
        bw = New IO.BinaryReader(mvarFs)
        Try
            ReadHead(bw)
        Catch
            mvarFs.Close()
            Throw
        End Try
        ' One extra slot holds the end offset of the last scenario, computed by the final pass of
        ' the loop.
        ReDim mvarPointers(0 To mvarNumScenarios + 1)
        ReDim mvarNombreEscenarios(0 To mvarNumScenarios)
        ReDim mvarFrecuencias(0 To mvarNumScenarios)
        mvarPointers(1) = mvarFs.Position + 1
        For i = 1 To mvarNumScenarios
            mvarFs.Position = mvarPointers(i) - 1
            ' Each pass uses a fresh EscenarioLineal to measure the scenario's byte length and
            ' read its name and frequency; adding the length to the current offset gives the next
            ' one.
            mvarEscLin = New EscenarioLineal(NumIntensities, NumMoments)
            loPos = mvarEscLin.GetLengthNextScenario(mvarFs)
            mvarPointers(i + 1) = mvarPointers(i) + loPos
            mvarNombreEscenarios(i) = mvarEscLin.Name
            mvarFrecuencias(i) = mvarEscLin.Frecuencia
        Next

        ' Leaves scenario 1 in memory so CurrentScenario and GetIntensidad can be used right after
        ' opening.
        Call ReadScenario(1)
        Return True
    End Function
    Sub ReadScenario(ByVal NumScenario As Integer) Implements IAMEEspecifico.ReadScenario
        ' Zero in mvarCurrentScenario means no scenario is loaded, so the first real request
        ' always reads.
        If NumScenario = mvarCurrentScenario Then Exit Sub

        If (NumScenario <= 0) Or (NumScenario > NumScenarios) Then
            ' Could raise an exception in this case.
            Exit Sub
        End If
        ' Seeks by the stored offset minus one, then reads all intensities and moments of that
        ' scenario into the shared buffer.
        mvarFs.Position = mvarPointers(NumScenario) - 1
        mvarEscLin.Read(mvarFs, NumIntensities, NumMoments)
        mvarCurrentScenario = NumScenario
    End Sub
    Public Property Active() As Boolean Implements IAMEEspecifico.Active
        Get
            Active = mvarActive
        End Get
        Set(ByVal Value As Boolean)
            mvarActive = Value
        End Set
    End Property
    Public ReadOnly Property CurrentScenarioNumber() As Integer Implements IAMEEspecifico.CurrentScenarioNumber
        Get
            CurrentScenarioNumber = mvarCurrentScenario
        End Get
    End Property
    Public Sub DisplayMetadata(Optional ByVal allowEdit As Boolean = False) Implements IAMEEspecifico.DisplayMetadata
        mvarMetadatos.Display(allowEdit)
    End Sub
    ReadOnly Property FileName() As String Implements IAMEEspecifico.FileName

        Get
            FileName = mvarFilename
        End Get
    End Property
    ReadOnly Property currentScenarioFrequency() As Double Implements IAMEEspecifico.currentScenarioFrequency
        Get
            Return mvarEscLin.Frecuencia
        End Get
    End Property
    ReadOnly Property HazardType() As TipoAmenaza Implements IAMEEspecifico.HazardType
        Get
            HazardType = mvarHazardType
        End Get
    End Property
    ReadOnly Property Metadata() As MetadatosCAPRA.MetaDatosCAPRA Implements IAMEEspecifico.Metadata
        Get
            Metadata = mvarMetadatos
        End Get
    End Property
    ReadOnly Property NumIntensities() As Integer Implements IAMEEspecifico.NumIntensities
        Get
            NumIntensities = mvarNumIntensities
        End Get
    End Property
    ReadOnly Property NumMoments() As Integer Implements IAMEEspecifico.NumMoments
        Get
            NumMoments = mvarNumMoments
        End Get
    End Property
    ReadOnly Property NumScenarios() As Integer Implements IAMEEspecifico.NumScenarios
        Get
            NumScenarios = mvarNumScenarios
        End Get
    End Property
    ReadOnly Property RandomVariableType() As RandomFunctions.TipoDistribucion Implements IAMEEspecifico.RandomVariableType
        Get
            RandomVariableType = mvarRandomType
        End Get
    End Property
    ReadOnly Property currentScenarioName() As String Implements IAMEEspecifico.currentScenarioName
        Get
            Return mvarEscLin.Name
        End Get
    End Property

    ReadOnly Property CurrentScenario() As Object Implements IAMEEspecifico.CurrentScenario
        Get
            Return mvarEscLin
        End Get

    End Property
#End Region

    ''' <summary>
    ''' Obtains the mean annual rate of exceedance for each point in the grid for NumIntensity, for all the scenarios
    ''' </summary>
    ''' <param name="ReturnPeriod">A list of return period to be computed</param>
    ''' <remarks>The Rate of exceedance for a given intensity level Zi and for the ym periods given (ReturnPeriod) results from interpolating all value of Zi among the
    ''' Asuming the intensity levels are given in ascending order, we locate the intensity level ZX(1) lower that Zi and ZX(2) greater or equal to Zi. The exceedance rate of Zi is then interpolated from
    ''' the corresponding exceedance rates of ZX(1) and ZX(2), Vc(1) and Vc(2) as follows:
    ''' Vc(i) = exp (Ln(Vc(1)) + Ln(Vc(2)/Vc(1))*(ln(Zi)-ln(ZX(1)))/(ln(ZX(2))-ln(ZX(1))
    ''' </remarks>
    Public Function ComputeHazardMaps(ByVal ComputationGrid As Crisis.GeneralClasses.Clases.MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double, ByVal SiteEffects() As SiteEffects.MallaEfectosSitioSismo) As FileTypes.ModGRN() Implements IAME.ComputeHazardMaps
        ' ReturnPeriod is read 1-based and element 0 is ignored; an array with only element 0
        ' gives Nothing.
        Dim NumPr As Integer = UBound(ReturnPeriod)
        If NumPr <= 0 Then Return Nothing
        Dim HazardGrid As AMELineal
        Dim Vc() As Double
        Dim loArregloVc(,,) As Double
        Dim loVrDiscreta() As FileTypes.ModGRN
        Dim miRndVar As RandomFunctions.VariableAleatoria
        Dim NumPoints As Integer, NumPointsPerSection As Integer
        Dim ArrVc(,) As Double
        Dim Zi() As Double
        Dim ymS() As Double
        Dim ymI() As Double
        Dim ulFrec As Double
        Dim uZmin As Double, uZmax As Double
        Dim ui As Integer
        Dim iPos As Integer
        Dim Punto As Crisis.Geometry.PointType
        Dim iX As Integer, iy As Integer, iPr As Integer

        Dim miAtenuacion As New Crisis.Attenuation.Attenuation.Ordenadas
        Dim lomax As Double = 3 * Zfin
        Dim lomin As Double = Zini
        If lomin <= 0 Then
            lomin = lomax / 1000
        Else
            lomin = Zini / 3
        End If
        Call miAtenuacion.Llena(lomin, lomax, 1)

        ' SetNA is called through the type name after Llena and sets the number of intensity
        ' levels used by IntensityLevel.
        Crisis.Attenuation.Attenuation.Ordenadas.SetNA(NumIntensityPoints)

        Call Me.ReadScenario(1)

        Dim Xc() As Double, Yc() As Double
        Xc = mvarEscLin.ArregloX
        Yc = mvarEscLin.ArregloY
        ' Point count and coordinates come from scenario 1 and are reused for all scenarios, so
        ' every scenario must share that point layout.
        NumPoints = mvarEscLin.NumPuntos
        NumPointsPerSection = mvarEscLin.NumPuntosPorSeccion
        ReDim ArrVc(NumPoints, NumIntensityPoints)
        miRndVar = New RandomFunctions.VariableAleatoria(Me.RandomVariableType)

        ' ArrVc starts at zero and sums exceedance rates over all scenarios. With frequencies 0.01
        ' and 0.02 and exceedance probabilities 0.5 and 0.25 at a level, the point's rate is 0.005
        ' + 0.005 = 0.01.
        For Ne As Integer = 1 To Me.NumScenarios
            Call ReadScenario(Ne)
            For k As Integer = 1 To NumPoints
                ' Moment 1 sets the distribution's central value and moment 2 its dispersion, so
                ' the file needs at least two moments for the intensity used.
                miRndVar.Central = mvarEscLin(k, NumIntensity, 1)
                miRndVar.Dispersion = mvarEscLin(k, NumIntensity, 2)
                For ZX As Integer = 1 To NumIntensityPoints
                    Dim loe As Double
                    loe = miAtenuacion.IntensityLevel(ZX)
                    ArrVc(k, ZX) = ArrVc(k, ZX) + miRndVar.ProbEx(loe) * Me.currentScenarioFrequency
                Next
            Next
            RaiseEvent TerminoEscenarioAmenaza(CDbl(Ne) / CDbl(Me.NumScenarios) * 100)
        Next

        ' The layout is point, return period, moment. Each return period becomes an intensity
        ' field of the new grid, with a single moment.
        ReDim loArregloVc(NumPoints, NumPr, 1)
        ReDim Zi(NumIntensityPoints)
        ReDim Vc(NumIntensityPoints)
        ReDim ymI(NumPr)
        ReDim ymS(NumPr)

        For iPr = 1 To NumPr
            ymI(iPr) = -1.0E+20
            ymS(iPr) = 1.0E+20
            ' A return period of zero or less skips the interpolation, leaving its column at zero,
            ' and later yields Nothing in the result.
            If ReturnPeriod(iPr) > 0 Then
                For k As Integer = 1 To NumPoints
                    For ui = 1 To NumIntensityPoints
                        Zi(ui) = ArrVc(k, ui)
                        Vc(ui) = Math.Log(miAtenuacion.IntensityLevel(ui))
                    Next
                    ' For each point, the interpolation runs between the log intensity levels and
                    ' the accumulated rates at the target rate 1/T; a 475-year period targets
                    ' about 0.0021 per year.
                    loArregloVc(k, iPr, 1) = Crisis.GeneralFunctions.Interpolation.AInterpola(Vc, Zi, NumIntensityPoints, 1 / ReturnPeriod(iPr), iPos)
                Next
            End If
        Next

        ' The results are written as a one-scenario grid to temporal.ame in the application
        ' folder, replacing any file there, so the triangular interpolation of GetIntensidad can
        ' be reused for the output grid.
        Dim ini As String = My.Application.Info.DirectoryPath & "\temporal.ame"
        Dim loEscenarioLineal As EscenarioLineal
        ' NumPr intensities and one moment match the layout of loArregloVc, and the scenario gets
        ' frequency 1.0.
        HazardGrid = New AMELineal(NumPr, 1, Me.mvarHazardType, Me.mvarRandomType, New MetadatosCAPRA.MetaDatosCAPRA)
        Call HazardGrid.OpenWrite(ini)
        loEscenarioLineal = New EscenarioLineal(Xc, Yc, loArregloVc, NumPointsPerSection, 1.0, "Name")
        Call HazardGrid.AddScenario(loEscenarioLineal)
        Call HazardGrid.Close()

        ' Reopened for reading so GetIntensidad can sample scenario 1 at each node of the
        ' computation grid.
        HazardGrid = New AMELineal()
        Call HazardGrid.OpenRead(ini)
        ReDim loVrDiscreta(NumPr)
        For iPr = 1 To NumPr
            If ReturnPeriod(iPr) > 0 Then
                ' One output grid per valid return period, with the computation grid's node counts
                ' and longitude and latitude limits.
                loVrDiscreta(iPr) = New FileTypes.ModGRN(4, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)
                uZmin = 1.0E+20 : uZmax = -1.0E+20
                For iX = 1 To ComputationGrid.Nlo
                    For iy = 1 To ComputationGrid.Nla
                        Punto = ComputationGrid.LongLat(iX, iy)
                        ulFrec = HazardGrid.GetIntensidad(1, iPr, 1, Punto, Nothing)
                        loVrDiscreta(iPr).SetZValue(iX, iy, ulFrec)
                        ' Points outside the hazard grid give NaN, and Math.Min/Math.Max return
                        ' NaN when either argument is NaN, so such points are left out of Zlo
                        ' and Zhi.
                        If Not Double.IsNaN(ulFrec) Then uZmin = Math.Min(uZmin, ulFrec) : uZmax = Math.Max(uZmax, ulFrec)
                    Next
                Next
                ' Zlo and Zhi are set from the finite values only. If every node was outside, they
                ' keep the sentinels of plus and minus 1e20.
                Call CType(loVrDiscreta(iPr), FileTypes.GridHeader).SetZlo(uZmin)
                Call CType(loVrDiscreta(iPr), FileTypes.GridHeader).SetZhi(uZmax)
            Else
                ' A return period of zero or less leaves Nothing at its index, and index 0 of the
                ' result is always Nothing.
                loVrDiscreta(iPr) = Nothing
            End If
        Next
        Call HazardGrid.Close()

        Return loVrDiscreta
    End Function
    Default ReadOnly Property ScenarioName(ByVal index As Integer) As String Implements IAMEEspecifico.ScenarioName
        Get
            ' Names are 1-based, as filled by OpenRead; index 0 and indices past the count throw
            ' rather than returning the unused slot 0.
            If index > 0 And index <= mvarNumScenarios Then
                Return mvarNombreEscenarios(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
            End If
        End Get
    End Property

    ReadOnly Property Frequency(ByVal index As Integer) As Double Implements IAMEEspecifico.Frequency
        Get
            If index > 0 And index <= mvarNumScenarios Then
                Return mvarFrecuencias(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
            End If
        End Get
    End Property

End Class

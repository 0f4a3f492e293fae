' Stores parametric hazard scenarios in one binary file, reads them back one at a time, and turns
' them into hazard maps. When writing, OpenWrite lays down the header and attenuation data,
' AddScenario appends scenarios in call order and widens the metadata bounds, and Close rewinds to
' rewrite the header with the final counts. When reading, OpenRead checks the header, loads the
' attenuation data and walks the file once to cache each scenario's offset, name and frequency,
' then loads scenario 1. ReadScenario seeks by cached offset and replaces the single in-memory
' scenario that every query, drawing and map method works on.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.IO
Imports Crisis.Attenuation.Attenuation
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports Crisis.GeneralClasses.Clases
Imports Crisis.GeneralFunctions.Interpolation
Imports WELTEZO.FileTypes
Imports WELTEZO.RandomFunctions
Imports WELTEZO.SiteEffects
Imports WELTEZO.MetadatosCAPRA

Public Class AMEParametrico
	Implements IAME

	''' <summary>
	''' Number of intensities, 1-based: taken from UBound(Periodos), so periods 1..n with slot 0
	''' unused give n; otherwise read from the file header.
	''' </summary>
	Private mvarNumIntensities As Integer
	Private mvarNumScenarios As Integer
	''' <summary>
	''' Attenuation models and periods shared by every EscenarioParametrico built here; OpenRead
	''' fills it from the file.
	''' </summary>
	Private Atenua As New DatosExtraParametrico()
	''' <summary>
	''' The only scenario held in memory; ReadScenario replaces it.
	''' </summary>
	Private mvarEscPar As EscenarioParametrico

	Private mvarFile As String
	Private mvarActive As Boolean
	''' <summary>
	''' Write-only after OpenWrite, read-only after OpenRead; Close tells the two apart through
	''' CanWrite.
	''' </summary>
	Private mvarFs As FileStream

	''' <summary>
	''' 1-based number of the scenario in mvarEscPar; 0 means none loaded yet.
	''' </summary>
	Private mvarCurrentScenario As Integer
	Private mvarMetaDatos As New MetaDatosCAPRA()
	''' <summary>
	''' Scenario start offsets stored plus one, 1-based; entry i+1 is where scenario i ends, hence
	''' one extra slot.
	''' </summary>
	Private mvarPointers() As Long
	''' <summary>
	''' Names and frequencies are cached by OpenRead so ScenarioName and Frequency need no file
	''' access.
	''' </summary>
	Private mvarNombreEscenarios() As String
	Private mvarFrecuencias() As Double

#Region "Constructores"

	''' <summary>
	''' Builds a writer-side instance: copies the metadata, and fills Atenua's 1-based model and
	''' period arrays, leaving index 0 unused.
	''' </summary>
	Public Sub New(newMetadatos As MetaDatosCAPRA, Atmod As ModeloAtenuacion(), Periodos() As Double)
		MyBase.New()
		mvarMetaDatos.IgualaCon(newMetadatos)
		mvarNumIntensities = UBound(Periodos)
		mvarCurrentScenario = 0
		'Asigna memoria para los modelos de atenuacion
		Dim nm As Integer = UBound(Atmod)
		ReDim Atenua.mvarAtMod(nm)
		' Each slot ends holding Atmod(i); the freshly created and initialized instance is
		' replaced straight away.
		For i = 1 To nm
			Atenua.mvarAtMod(i) = New ModeloAtenuacion
			Atenua.mvarAtMod(i).Initialize(0, 0, 0)
			Atenua.mvarAtMod(i) = Atmod(i)
		Next
		'Lo mismo para los periodos
		ReDim Atenua.mvarPeriodo(UBound(Periodos))
		For i = 1 To UBound(Periodos)
			Atenua.mvarPeriodo(i) = Periodos(i)
		Next
		' Created only after Atenua is filled, so the scenario sees the models and periods.
		mvarEscPar = New EscenarioParametrico(Atenua)
	End Sub

	''' <summary>
	''' Atenua stays empty until OpenRead reads it from a file.
	''' </summary>
	Public Sub New()
		MyBase.New()
		mvarEscPar = New EscenarioParametrico(Atenua)
	End Sub

#End Region

	''' Posibles problemas
	''' 1. Que el escenario que se añada no sea de tipo paramétrico. En este caso
	''' se utiliza la conversión explícita, que lanza una excepción
	'''
	''' 2. Que las intensidades que guarda el escenario sean diferentes de las 
	''' que se están gestionando en la psha. Esto se pasa por alto en esta versión
	Public Sub AddScenario(Esc As EscenarioParametrico)
		' Any exception inside this block, including one from Write, surfaces as the
		' InvalidCastException below.
		Try
			Dim escenario As EscenarioParametrico
			escenario = CType(Esc, EscenarioParametrico)
			' Writes at the stream's current position, so OpenWrite must come first and scenarios
			' follow the header in call order.
			escenario.Write(mvarFs)
			mvarNumScenarios += 1

			'Modificar encabezado
			Dim gh As New GridHeader
			' The bounds come from the header of intensity 1, moment 1 only.
			gh.IgualaGridHeaderCon(escenario.CurrentScenarioHeader(1, 1))
			' The metadata box grows to enclose every added scenario; e.g. WestBound -75 and a
			' scenario Xlo of -76 give -76.
			mvarMetaDatos.WestBound = Math.Min(mvarMetaDatos.WestBound, gh.Xlo)
			mvarMetaDatos.EastBound = Math.Max(mvarMetaDatos.EastBound, gh.Xhi)
			mvarMetaDatos.NorthBound = Math.Max(mvarMetaDatos.NorthBound, gh.Yhi)
			mvarMetaDatos.SouthBound = Math.Min(mvarMetaDatos.SouthBound, gh.Ylo)

		Catch ex As Exception
			Throw New InvalidCastException("Trying to add a parametric scenario of the wrong type")
		End Try
	End Sub

	Public Sub Close() Implements IAME.Close
		If Not mvarFs Is Nothing Then
			' Only a stream opened by OpenWrite gets its header rewritten; a read stream is just
			' closed.
			If mvarFs.CanWrite Then
				' Rewinding overwrites the header written by OpenWrite, which held the scenario
				' count and bounds as they were before any AddScenario.
				mvarFs.Position = 0	'Se situa al principio para escribir las cabeceras
				Dim bw As New BinaryWriter(mvarFs)
				WriteHead(bw)
			End If
			mvarFs.Close()
		End If

		mvarFile = ""

		' Clears all per-file state so the object can be reopened.
		mvarEscPar.Close()
		ReDim mvarPointers(-1)
		mvarNumScenarios = 0
		mvarNumIntensities = 0
		ReDim mvarNombreEscenarios(0)
		ReDim mvarFrecuencias(0)
	End Sub

	''' <summary>
	''' Sums, for each grid node, the annual exceedance frequency of NumIntensityPoints levels over
	''' all scenarios, then for each return period interpolates the intensity whose frequency is
	''' 1/period. Returns a 1-based array with Nothing for non-positive periods, or Nothing if
	''' ReturnPeriod has nothing beyond index 0.
	''' </summary>
	Public Function ComputeHazardMaps(ComputationGrid As MallaCalculo, NumIntensity As Integer, ReturnPeriod() As Double, NumIntensityPoints As Integer,
							   Zini As Double, Zfin As Double, SiteEffects() As MallaEfectosSitioSismo) As ModGRN() Implements IAME.ComputeHazardMaps

		Dim ConSitios As Boolean = True

		' Site effects apply only when SiteEffects has an element at index 1 or above, as index 0
		' is unused.
		If SiteEffects Is Nothing Then
			ConSitios = False
		ElseIf UBound(SiteEffects) <= 0 Then
			ConSitios = False
		Else
			ConSitios = True
		End If

		Dim marginalProb(NumIntensityPoints) As Double
		Dim SortedReturnPeriod(NumIntensityPoints) As Double
		Dim j As PointType
		Dim localHazard As RandomFunctions.VariableAleatoria
		Dim niveles As Ordenadas
		niveles = New Ordenadas
		Dim NumReturnPeriods As Integer
		Dim HazardProbability(,,) As Double
		Dim DesiredProbability As Double
		' Dimensions follow the 1-based indexing of the loops below; index 0 is never filled.
		ReDim HazardProbability(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints)
		Array.Clear(HazardProbability, 0, HazardProbability.Length)

		NumReturnPeriods = UBound(ReturnPeriod)

		If NumReturnPeriods <= 0 Then Return Nothing

		Dim scenarioHeader As New BoundingBox(ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf)

		'File limits
		Dim MinLogInt As Double
		Dim MaxLogInt As Double
		' Upper level is a power of ten above Zfin: Zfin 150 gives Log10 2.18, CInt 2, plus 1, so
		' 1000.
		MaxLogInt = Math.Pow(10, CInt(Math.Log10(Zfin)) + 1)
		MinLogInt = Zini
		' Log10(0) cannot be used, so a zero Zini puts the lower level four decades below the
		' upper, e.g. 1000/10000 = 0.1; Zini 5 gives CInt(0.70) - 1 = 0, so 1.
		If MinLogInt = 0 Then
			MinLogInt = MaxLogInt / 10000
		Else
			MinLogInt = Math.Pow(10, CInt(Math.Log10(Zini)) - 1)
		End If
		Call niveles.Llena(MinLogInt, MaxLogInt, 1, "Nothing")
		' SetNA is called on the type, so the level count is set as shared state before niveles is
		' read.
		Call Ordenadas.SetNA(NumIntensityPoints)
		j = New PointType
		Dim Ix, Jx As Integer
		localHazard = New RandomFunctions.VariableAleatoria
		localHazard.Tipo = RandomVariableType
		For escenario = 1 To NumScenarios

			' Loads each scenario in turn; mvarEscPar.Frequency below refers to the scenario just
			' loaded.
			ReadScenario(escenario)
			'Check if the scenario actually affects the grid
			If scenarioHeader.Intersects(CurrentScenarioGridHeader(NumIntensity, 1).ToBoundingBox) And CurrentScenarioGridHeader(1, 1).Zhi > 20 Then
				Dim IzoneNode As Long
				IzoneNode = 0
				For Ix = 1 To ComputationGrid.Nlo
					For Jx = 1 To ComputationGrid.Nla
						j = ComputationGrid.LongLat(Ix, Jx)

						'Take intensity and make possible adjustments for site effects
						localHazard.Central = GetIntensidad(escenario, NumIntensity, 1, j, Nothing)
						If localHazard.Central > 0 Then
							localHazard.Dispersion = GetIntensidad(escenario, NumIntensity, 2, j, Nothing)

							' HazardType is always Sismo here, so only ConSitios decides.
							If Me.HazardType = TipoAmenaza.Sismo And ConSitios Then
								Dim amp As Double = 1.0
								For i = 1 To UBound(SiteEffects)
									If SiteEffects(i).ContainsSite(j) Then
										Dim adHoc As New RandomFunctions.VariableAleatoria()
										' Amplification uses the scenario's intensity 1 at the
										' site and the period of the chosen intensity; only the
										' first grid containing the site applies.
										adHoc.Central = GetIntensidad(escenario, 1, 1, j, Nothing)
										amp = SiteEffects(i).GetAmplification(j, 0, adHoc.Central, Periodos(NumIntensity))
										localHazard.Central = localHazard.Central * amp
										Exit For
									End If
								Next i
							End If

							For Ilevel = 1 To NumIntensityPoints
								DesiredProbability = niveles.IntensityLevel(Ilevel)
								' Adds exceedance probability times scenario frequency: ProbEx 0.3
								' with frequency 0.01 adds 0.003 to that level.
								HazardProbability(Ix, Jx, Ilevel) = HazardProbability(Ix, Jx, Ilevel) + (localHazard.ProbEx(DesiredProbability) * mvarEscPar.Frequency)
							Next
						End If
					Next Jx
				Next Ix
			End If

			'Raise event
			RaiseEvent TerminoEscenarioAmenaza((CDbl(escenario) / CDbl(NumScenarios)) * 100.0#)
		Next escenario

		'At this point HazardProbability contains for each site and each intensity level the annual frequency of exceedance
		'Now calculates for each return period the IL in each site i.e. returns a grid for each period.

		Dim IReturnPeriod As Integer
		Dim Kx As Integer
		Dim Iy As Integer
		Dim Intensity As Double
		Dim Ierr As Integer
		Dim results() As ModGRN
		Dim MinIntensity As Double
		Dim MaxIntensity As Double

		'Start a grid for each return period
		ReDim results(NumReturnPeriods)

		For IReturnPeriod = 1 To NumReturnPeriods
			If ReturnPeriod(IReturnPeriod) > 0 Then
				' One grid per positive return period, covering the whole computation grid.
				results(IReturnPeriod) = New ModGRN(TipoVariable.Intensidad, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)

				MinIntensity = 1.0E+20
				MaxIntensity = -1.0E+20

				For Kx = 1 To ComputationGrid.Nlo
					For Iy = 1 To ComputationGrid.Nla
						For Ilevel = 1 To NumIntensityPoints
							SortedReturnPeriod(Ilevel) = HazardProbability(Kx, Iy, Ilevel)
							' Interpolates in the log of the intensity level against exceedance
							' frequency; the target is 1/T, e.g. T = 475 gives about 0.0021. Ierr
							' is not checked.
							marginalProb(Ilevel) = Math.Log(niveles.IntensityLevel(Ilevel))
						Next
						Intensity = AInterpola(marginalProb, SortedReturnPeriod, NumIntensityPoints, 1 / ReturnPeriod(IReturnPeriod), Ierr)
						Call results(IReturnPeriod).SetZValue(Kx, Iy, Intensity)
						MinIntensity = Math.Min(MinIntensity, Intensity)
						MaxIntensity = Math.Max(MaxIntensity, Intensity)
					Next
				Next
				' The Z range of the result grid is the min and max interpolated value.
				Call CType(results(IReturnPeriod), GridHeader).SetZlo(MinIntensity)
				Call CType(results(IReturnPeriod), GridHeader).SetZhi(MaxIntensity)
			Else
				results(IReturnPeriod) = Nothing
			End If

		Next
		Return results

	End Function

	Public ReadOnly Property CurrentScenarioGridHeader(NumIntensity As Integer, NumMoment As Integer) As GridHeader Implements IAME.CurrentScenarioGridHeader
		Get
			CurrentScenarioGridHeader = mvarEscPar.CurrentScenarioHeader(NumIntensity, NumMoment)
		End Get
	End Property

	Public Sub DrawBitMap(ByRef grafWELTEZO As GraficaWELTEZO, numEscenario As Integer, numIntensity As Integer, numMoment As Integer, ce As ColorStructure) Implements IAME.DrawBitMap
		' Reads from the file only when another scenario is requested.
		If Not (numEscenario = mvarCurrentScenario) Then
			ReadScenario(numEscenario)
		End If
		mvarEscPar.DrawBitMap(grafWELTEZO, numIntensity, numMoment, ce)
	End Sub
	Public Function DrawPureBitMap(width As Integer, height As Integer, zoom As BoundingBox, numEscenario As Integer, numIntensity As Integer, numMoment As Integer, ce As ColorStructure) As Bitmap Implements IAME.DrawPureBitMap
		Dim resu As Bitmap
		Dim grafWeltezo As GraficaWELTEZO

		If Not (numEscenario = mvarCurrentScenario) Then
			ReadScenario(numEscenario)
		End If
		' The font is disposed once the graphic has been built.
		Using fuente As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Point)
			grafWeltezo = New GraficaWELTEZO(zoom, width, height, Color.White, fuente)
		End Using
		mvarEscPar.DrawBitMap(grafWeltezo, numIntensity, numMoment, ce)
		resu = grafWeltezo.BM
		Return resu
	End Function

	''' <summary>
	''' Loads every scenario to union its extents and Z range and to take the largest cell counts,
	''' firing progress events, then restores the scenario that was loaded before.
	''' </summary>
	Public Function GetBoundsXYZ(NumIntensity As Integer, NumMoment As Integer) As GridHeader Implements IAME.GetBoundsXYZ
		Dim cur As Integer
		cur = Me.mvarCurrentScenario
		Dim gh As New GridHeader
		Dim result As GridHeader
		Dim ix As Short
		Dim iy As Short
		Dim xmin As Double = Double.MaxValue
		Dim xmax As Double = Double.MinValue
		Dim ymin As Double = Double.MaxValue
		Dim ymax As Double = Double.MinValue
		Dim zmin As Double = Double.MaxValue
		Dim zmax As Double = Double.MinValue
		iy = 0
		ix = 0
		For i = 1 To mvarNumScenarios
			Me.ReadScenario(i)
			gh = Me.CurrentScenarioGridHeader(NumIntensity, NumMoment)
			xmin = Math.Min(xmin, gh.Xlo)
			ymin = Math.Min(ymin, gh.Ylo)
			xmax = Math.Max(xmax, gh.Xhi)
			ymax = Math.Max(ymax, gh.Yhi)
			zmin = Math.Min(zmin, gh.Zlo)
			zmax = Math.Max(zmax, gh.Zhi)

			' Compares as Integer and stores back as Short.
			ix = CShort(Math.Max(CInt(ix), CInt(gh.Nx)))
			iy = CShort(Math.Max(CInt(iy), CInt(gh.Ny)))


			RaiseEvent TerminoEscenarioAmenaza((CDbl(i) / CDbl(mvarNumScenarios)) * 100.0#)
		Next

		' If no scenario was loaded before (cur 0), ReadScenario returns at once and the last
		' scenario stays loaded.
		Me.ReadScenario(cur)
		result = New GridHeader
		result.FillGridHeader(ix, iy, xmin, xmax, ymin, ymax, zmin, zmax)
		Return result

	End Function

	Public ReadOnly Property BoundsXY As BoundingBox Implements IAME.BoundsXY
		Get
			' Box from the metadata, which AddScenario widened while writing.
			BoundsXY = New BoundingBox(mvarMetaDatos.WestBound, mvarMetaDatos.EastBound, mvarMetaDatos.SouthBound, mvarMetaDatos.NorthBound)
		End Get
	End Property

	Public Function GetIntensidad(NumScenario As Integer, NumInt As Integer, NumMoment As Integer, Posicion As PointType, Argumentos() As Double) As Double Implements IAME.GetIntensidad
		' Out-of-range scenario, intensity or moment yields the sentinel -10000; a point outside
		' the grid yields NaN.
		If NumScenario <= 0 Or NumScenario > Me.NumScenarios Then Return -10000.0
		If NumInt <= 0 Or NumInt > Me.NumIntensities Then Return -10000.0
		If NumMoment <= 0 Or NumMoment > Me.NumMoments Then Return -10000.0

		If Not (NumScenario = mvarCurrentScenario) Then
			ReadScenario(NumScenario)
		End If
		If Not Me.CurrentScenarioGridHeader(NumInt, NumMoment).InsideGrid(Posicion) Then
			Return Double.NaN
		End If

		GetIntensidad = mvarEscPar.GetIntensity(Posicion, NumInt, NumMoment)
	End Function

	Public Sub GetIntensityGrid(ByRef Grid As Double(,), numScenario As Integer, numIntensity As Integer, numMoment As Integer) Implements IAME.GetIntensityGrid
		Dim j As PointType
		Dim i, jx As Integer
		Dim gh As GridHeader

		If numScenario <> mvarCurrentScenario Then
			ReadScenario(numScenario)
		End If

		gh = Me.CurrentScenarioGridHeader(numIntensity, numMoment)
		' Grid is resized to the scenario's cell counts and filled 1-based; index 0 stays 0.
		ReDim Grid(gh.Nx, gh.Ny)

		For i = 1 To gh.Nx
			For jx = 1 To gh.Ny
				j = gh.GetCoordinates(i, jx)
				Grid(i, jx) = GetIntensidad(numScenario, numIntensity, numMoment, j, Nothing)
			Next

		Next

	End Sub

#Region "Read Write operations"

	''' <summary>
	''' Reads a grid header and then an Int32 length from the current stream position, leaving the
	''' stream past both.
	''' </summary>
	Private Function GetLenghtNextScenario() As Long

		Dim br As New BinaryReader(mvarFs)
		Dim gh As New GridHeader
		gh.ReadGridHeader(br, True)
		Dim Length As Integer
		Length = br.ReadInt32
		GetLenghtNextScenario = Length

	End Function

	''' <summary>
	''' Header layout: class name, metadata, intensity count, scenario count; ReadHead reads the
	''' same order.
	''' </summary>
	Public Sub WriteHead(bw As BinaryWriter)
		bw.Write(MyClassName)
		mvarMetaDatos.escribirBinario(bw)
		bw.Write(mvarNumIntensities)
		bw.Write(mvarNumScenarios)
	End Sub

	Public Sub ReadHead(br As BinaryReader)
		Dim txt As String
		txt = br.ReadString
		' Rejects files whose leading string is not MyClassName.
		If txt <> Me.MyClassName Then
			Throw New InvalidCastException("Trying to read an AME of the wrong type: " & txt)
		End If

		If Not mvarMetaDatos.leerBinario(br) Then
			Throw New InvalidCastException("Errors reading metadata: " & txt)
		End If

		mvarNumIntensities = br.ReadInt32

		mvarNumScenarios = br.ReadInt32

	End Sub

#End Region

	Public Function OpenRead(Archivo As String) As Boolean Implements IAME.OpenRead
		If Not File.Exists(Archivo) Then Return False

		mvarFile = Archivo
		'For Security OPEN ONLY FOR READ BUT WHEN CLOSING IT SHOULD NOT BE ALLOWED TO WRITE
		mvarFs = New FileStream(Archivo, FileMode.Open, FileAccess.Read)
		Dim br As BinaryReader
		br = New BinaryReader(mvarFs)

		Try
			ReadHead(br)
		Catch
			' Closes the stream and rethrows the original exception unchanged.
			mvarFs.Close()
			Throw
		End Try

		'Ensure that the models of atenuación exist when reading the file
		For i = 1 To Crisis.Attenuation.Attenuation.ModeloAtenuacion.NUM_MODBI
			Crisis.Attenuation.Attenuation.ModeloAtenuacion.MODBI(i).Initialize(i)
		Next

		Atenua.Read(br, mvarNumIntensities)
		mvarEscPar = New EscenarioParametrico(Atenua)
		ReDim mvarPointers(mvarNumScenarios + 1)
		ReDim mvarFrecuencias(mvarNumScenarios)
		ReDim mvarNombreEscenarios(mvarNumScenarios)
		' Offsets are kept plus one and reduced by one when seeking: data at byte 2000 is stored
		' as 2001.
		mvarPointers(1) = mvarFs.Position + 1

		'Precomputes all scenarios pointers and a few data
		Dim PResults As Long 'Lenghts of the current scenario
		For i = 1 To mvarNumScenarios
			mvarFs.Position = mvarPointers(i) - 1
			'Get lenght of next scenarios
			PResults = mvarEscPar.GetLengthNextScenario(mvarFs)
			' Each start is the previous start plus its length: 2001 with length 500 gives 2501.
			mvarPointers(i + 1) = mvarPointers(i) + PResults
			mvarNombreEscenarios(i) = mvarEscPar.Name
			mvarFrecuencias(i) = mvarEscPar.Frequency
		Next i

		' Loads scenario 1 so queries work without an explicit ReadScenario.
		Call ReadScenario(1)
		Return True

	End Function

	Public Sub OpenWrite(Archivo As String) Implements IAME.OpenWrite
		Dim bw As BinaryWriter
		mvarFile = Archivo
		mvarCurrentScenario = 0
		' FileMode.Create truncates an existing file; the header written now is rewritten by
		' Close.
		mvarFs = New FileStream(Archivo, FileMode.Create, FileAccess.Write)
		bw = New BinaryWriter(mvarFs)

		WriteHead(bw)

		Atenua.Write(bw)

	End Sub

	Public Sub ReadScenario(NumScenario As Integer) Implements IAME.ReadScenario
		' Requests for the loaded scenario or out-of-range numbers leave the current scenario in
		' place.
		If NumScenario = mvarCurrentScenario Then Return
		If NumScenario <= 0 Or NumScenario > Me.NumScenarios Then Return


		' A new object for each read, so nothing from the previous scenario carries over.
		mvarEscPar = New EscenarioParametrico(Atenua)
		mvarFs.Position = mvarPointers(NumScenario) - 1
		mvarEscPar.Read(mvarFs, Me.NumIntensities)
		mvarCurrentScenario = NumScenario

	End Sub

#Region "Manejo de Eventos"

	Public Event TerminoEscenarioAmenaza As IAMEEspecifico.TerminoEscenarioAmenazaEventHandler Implements IAME.TerminoEscenarioAmenaza

#End Region

	Public Property Active() As Boolean Implements IAME.Active
		Get
			Active = mvarActive
		End Get
		Set(value As Boolean)
			mvarActive = value
		End Set
	End Property

	Public ReadOnly Property CurrentScenario() As Object Implements IAME.CurrentScenario
		Get
			Return mvarEscPar
		End Get
	End Property

	Public ReadOnly Property CurrentScenarioNumber As Integer Implements IAME.CurrentScenarioNumber
		Get
			CurrentScenarioNumber = mvarCurrentScenario
		End Get
	End Property

	Public ReadOnly Property currentScenarioFrequency As Double Implements IAME.currentScenarioFrequency
		Get
			' Both values belong to the scenario loaded now, not to a numbered one.
			Return mvarEscPar.Frequency
		End Get
	End Property

	Public ReadOnly Property currentScenarioName As String Implements IAME.currentScenarioName
		Get
			Return mvarEscPar.Name
		End Get
	End Property

	Public Sub DisplayMetadata(Optional allowEdit As Boolean = False)
		Call mvarMetaDatos.Display(allowEdit)
	End Sub

	Public ReadOnly Property FileName() As String Implements IAME.FileName
		Get
			FileName = mvarFile
		End Get
	End Property

	Public ReadOnly Property Frequency(index As Integer) As Double Implements IAME.Frequency
		Get
			If index > 0 And index <= mvarNumScenarios Then
				' Comes from the cache filled by OpenRead, so it is empty for a writer-side
				' instance.
				Return mvarFrecuencias(index)
			Else
				Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
			End If
		End Get
	End Property

	Public ReadOnly Property HazardType() As TipoAmenaza Implements IAME.HazardType
		Get
			Return TipoAmenaza.Sismo
		End Get
	End Property

	Public ReadOnly Property Metadata() As MetaDatosCAPRA Implements IAME.Metadata
		Get
			Metadata = mvarMetaDatos
		End Get
	End Property

	Public ReadOnly Property NumIntensities() As Integer Implements IAME.NumIntensities
		Get
			NumIntensities = mvarNumIntensities
		End Get
	End Property

	Public ReadOnly Property NumMoments() As Integer Implements IAME.NumMoments
		Get
			' Two moments: central value (1) and dispersion (2), as ComputeHazardMaps reads them.
			NumMoments = 2
		End Get
	End Property

	Public ReadOnly Property NumScenarios() As Integer Implements IAME.NumScenarios
		Get
			Return mvarNumScenarios
		End Get
	End Property

	Public ReadOnly Property RandomVariableType As TipoDistribucion Implements IAME.RandomVariableType
		Get
			Return TipoDistribucion.n
		End Get
	End Property

	Public ReadOnly Property ScenarioName(index As Integer) As String Implements IAME.ScenarioName
		Get
			If index > 0 And index <= mvarNumScenarios Then
				Return mvarNombreEscenarios(index)
			Else
				Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
			End If
		End Get
	End Property

	Public ReadOnly Property Periodos() As Double() Implements IAME.Periodos
		Get
			Return Atenua.mvarPeriodo
		End Get
	End Property

	Public ReadOnly Property ModelosAtenuacion() As ModeloAtenuacion() Implements IAME.ModelosAtenuacion
		Get
			Return Atenua.mvarAtMod
		End Get
	End Property

	Public ReadOnly Property MyClassName As String Implements IAME.MyClassName
		Get
			' Written first by WriteHead and matched by ReadHead.
			Return "WELTEZO.HazardGrid.AMEParametrico"
		End Get
	End Property
End Class

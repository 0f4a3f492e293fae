Option Strict On
Option Explicit On 

Imports Crisis.GeneralClasses.Clases
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports System.IO
Imports System.Drawing
Imports Crisis
Imports Crisis.Attenuation.Attenuation
Imports Crisis.GeneralFunctions
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Enumeraciones
Imports WELTEZO.RandomFunctions
Imports WELTEZO.SiteEffects
Imports WELTEZO.MetadatosCAPRA

''' <summary>
''' This class implements the structure of the vector hazard grid file.
''' This class serves as input for Equilibrio program.
''' </summary>
''' <remarks>
''' \ingroup AME
''' </remarks>
Public Class AMENormal
    Implements IAME
    ''' <summary>
    ''' Type of hazard
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarHazardType As TipoAmenaza
    ''' <summary>
    ''' Number of intensities
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarNumIntensities As Integer = 0
    ''' <summary>
    ''' Number of statistical moments (for example, mean or standard deviation)
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarNumMoments As Integer = 0
    ''' <summary>
    ''' Number of scenarios
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarNumScenarios As Integer = 0
    ''' <summary>
    ''' Type of the random variable in the grids: Normal, lognormal, ...
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarRandomType As TipoDistribucion
    ''' <summary>
    ''' Variable type in the intensity maps: float, double
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarVariableType As WELTEZO.FileTypes.Enumeraciones.TipoVariable
    ''' <summary>
    ''' Metadata for this AME
    ''' </summary>
    ''' <remarks></remarks>

    Private mvarMetaDatos As New MetaDatosCAPRA
    ''' <summary>
    ''' Indicates if this AME class must be used in subsequent calculations (ARM and CRV)
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarActive As Boolean = True
    ''' <summary>
    ''' Number of the current scenario that was read in the buffer
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarCurrentScenario As Integer = 0
    ''' <summary>
    ''' File name of the hazard grid file
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarFileName As String = ""
    ''' <summary>
    ''' File stream of the hazard grid.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarFS As FileStream

    ''' <summary>
    ''' Current scenario that is in the buffer at one time
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarScenario As EscenarioNormal

    ''' <summary>
    ''' Array that holds the hazard file pointers to access randomly the next scenario in the file.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarPointers() As Long
    ''' <summary>
    ''' Array that holds the names of the scenarios.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarNombreEscenarios() As String
    ''' <summary>
    ''' Array that holds the frecuency of the scenarios.
    ''' </summary>
    ''' <remarks></remarks>
    Private mvarFrecuencias() As Double

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
        mvarHazardType = TipoAmenaza.Vacia
        ' Empty array, with an upper bound of -1.
        ReDim mvarPointers(-1)
        mvarScenario = New EscenarioNormal
    End Sub
    ''' <summary>
    ''' Creates an instance of class AME with the specified data
    ''' </summary>
    ''' <param name="newHazardType">Type of hazard that is stored in this file type</param>
    ''' <param name="numInt">Number of intensities</param>
    ''' <param name="numMom">Number of moments</param>
    ''' <param name="newRandomType">An index identifying the type of random variable that is stored.
    ''' \sa RandomFunctions.RandomFunctions</param>
    ''' <param name="newVariableType">An index with the type of the stored hazard value; for example,
    ''' a byte or a single-precision float.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal newHazardType As TipoAmenaza, ByVal numInt As Integer, ByVal numMom As Integer, ByVal newRandomType As TipoDistribucion, ByVal newVariableType As TipoVariable, ByVal newMetadatos As MetaDatosCAPRA)
        MyBase.New()
        mvarHazardType = newHazardType
        mvarNumIntensities = numInt
        mvarNumMoments = numMom
        mvarNumScenarios = 0
        mvarRandomType = newRandomType
        mvarVariableType = newVariableType
        mvarMetaDatos.IgualaCon(newMetadatos)
        mvarActive = True
        mvarCurrentScenario = 0
        mvarScenario = New EscenarioNormal
        ' NumScenarios is 0 here, so this sizes the array 0 to 1.
        ReDim mvarPointers(NumScenarios + 1)
    End Sub

    ReadOnly Property MyClassName() As String Implements IAME.MyClassName
        Get
            ' This string is the file signature written by WriteHead and checked by ReadHead.
            ' Changing it makes existing files fail to open.
            Return "WELTEZO.HazardGrid.AMENormal"
        End Get
    End Property


    Public Property Active() As Boolean Implements IAME.Active
        Get
            Return mvarActive
        End Get
        Set(ByVal Value As Boolean)
            mvarActive = Value
        End Set
    End Property

    ReadOnly Property CurrentScenarioNumber() As Integer Implements IAME.CurrentScenarioNumber
        Get
            Return mvarCurrentScenario
        End Get
    End Property

    Public Sub DisplayMetadata(Optional ByVal allowEdit As Boolean = False) Implements IAME.DisplayMetadata
        mvarMetaDatos.Display(allowEdit)
    End Sub


    ReadOnly Property FileName() As String Implements IAME.FileName
        Get
            Return mvarFileName
        End Get
    End Property

    ReadOnly Property currentScenarioFrequency() As Double Implements IAME.currentScenarioFrequency
        Get
            Return mvarScenario.mvarFrequency
        End Get
    End Property

    ''' <summary>
    ''' Type of hazard that is stored in this file type
    ''' </summary>
    ReadOnly Property HazardType() As TipoAmenaza Implements IAME.HazardType
        Get
            HazardType = mvarHazardType
        End Get
    End Property

    ReadOnly Property Metadata() As MetaDatosCAPRA
        Get
            Return mvarMetaDatos
        End Get
    End Property

    ReadOnly Property NumIntensities() As Integer Implements IAME.NumIntensities
        Get
            Return mvarNumIntensities
        End Get
    End Property

    ReadOnly Property NumMoments() As Integer Implements IAME.NumMoments
        Get
            Return mvarNumMoments
        End Get
    End Property

    ReadOnly Property NumScenarios() As Integer Implements IAME.NumScenarios
        Get
            Return mvarNumScenarios
        End Get
    End Property


    ''' <summary>
    ''' An index identifying the type of random variable that is stored.
    ''' </summary>
    ReadOnly Property RandomVariableType() As TipoDistribucion Implements IAME.RandomVariableType
        Get
            Return mvarRandomType
        End Get
    End Property


    ''' <summary>
    ''' An index with the type of the stored hazard value; for example,
    ''' a byte or a single-precision float.
    ''' </summary>
    ReadOnly Property VariableType() As WELTEZO.FileTypes.Enumeraciones.TipoVariable Implements IAME.VariableType
        Get
            Return mvarVariableType
        End Get
    End Property

    ReadOnly Property currentScenarioName() As String Implements IAME.currentScenarioName
        Get
            Return mvarScenario.mvarName
        End Get
    End Property

    ''' <summary>
    ''' Writes the AME  header to the file.
    ''' </summary>
    ''' <param name="bw">Binary writer to the file where the header will be written.</param>
    ''' <remarks></remarks>
    Public Sub WriteHead(ByVal bw As BinaryWriter) Implements IAME.WriteHead
        ' Field order and widths must match ReadHead. The scenario count comes before the moment
        ' count. Close rewrites this header in place at position 0, so it must keep the byte
        ' length it had when OpenWrite first wrote it, or it overlaps or misaligns the first
        ' scenario.
        bw.Write(MyClassName)
        mvarMetaDatos.escribirBinario(bw)
        bw.Write(CInt(mvarVariableType))
        ' Hazard type takes 2 bytes, while the other enumerations take 4. ReadHead reads it with
        ' ReadInt16.
        bw.Write(CType(mvarHazardType, Short))
        bw.Write(CInt(mvarRandomType))
        bw.Write(mvarNumIntensities)
        bw.Write(mvarNumScenarios)
        bw.Write(mvarNumMoments)
    End Sub

    ''' <summary>
    ''' Reads the hazard grid file header and stores the information in the
    ''' specified variables. If the file is a WELTEZO.FileTypes.ModGRN hazard grid file,
    ''' an exception is thrown.
    ''' </summary>
    ''' <param name="br">Binary reader to read from</param>
    ''' <remarks></remarks>
    Public Sub ReadHead(ByVal br As BinaryReader) Implements IAME.ReadHead
        Dim mc As String = br.ReadString()
        ' OpenRead catches this and any later read failure, closes the file, and returns False.
        If mc <> MyClassName Then
            Throw New InvalidCastException("Reading AME of the wrong class: " & mc)
        End If

        If Not mvarMetaDatos.leerBinario(br) Then
            Throw New InvalidCastException("Errors reading metadata " & mc)
        End If

        Dim mv As Integer = br.ReadInt32()
        mvarVariableType = CType(mv, WELTEZO.FileTypes.Enumeraciones.TipoVariable)
        
        Dim mv2 As Short = br.ReadInt16()
        mvarHazardType = CType(mv2, TipoAmenaza)

        Dim mv3 As Integer = br.ReadInt32()
        mvarRandomType = CType(mv3, WELTEZO.RandomFunctions.TipoDistribucion)
        
        ' These counts are not checked here. OpenRead checks them with HeaderFitsIn before sizing
        ' arrays from them.
        mvarNumIntensities = br.ReadInt32()
        mvarNumScenarios = br.ReadInt32()
        mvarNumMoments = br.ReadInt32()
    End Sub

    ''' <summary>
    ''' Adds a new scenario to the file and updates the scenario number and
    ''' write pointers.
    ''' </summary>
    ''' <param name="Esc">Scenario that will be included in the file</param>
    ''' <remarks></remarks>
    Public Sub AddScenario(ByVal Esc As EscenarioNormal)
        Dim i, j As Integer

        ' Writes at the current stream position, so OpenWrite must have been called and the header
        ' already written.
        Esc.Write(mvarFS)
        mvarNumScenarios += 1
        Dim gh As New GridHeader
        For i = 1 To Esc.NumIntensities
            For j = 1 To Esc.NumMoments
                gh.IgualaGridHeaderCon(Esc.mvarGrids(i, j).MyGridHeader)
                ' The metadata bounds only grow, starting from whatever the metadata held. Close
                ' writes them out in the header.
                mvarMetaDatos.WestBound = Math.Min(mvarMetaDatos.WestBound, gh.Xlo)
                mvarMetaDatos.EastBound = Math.Max(mvarMetaDatos.EastBound, gh.Xhi)
                mvarMetaDatos.NorthBound = Math.Max(mvarMetaDatos.NorthBound, gh.Yhi)
                mvarMetaDatos.SouthBound = Math.Min(mvarMetaDatos.SouthBound, gh.Ylo)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Closes the file of the hazard grid
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Close() Implements IAME.Close
        ' A stream opened by OpenRead cannot write, so only files opened with OpenWrite get their
        ' header rewritten with the final scenario count and bounds.
        If mvarFS Is Nothing = False Then
            If mvarFS.CanWrite Then
                mvarFS.Position = 0
                Dim br As New BinaryWriter(mvarFS)
                WriteHead(br)
            End If
            mvarFS.Close()
        End If
        mvarFileName = ""
        mvarScenario.Close()
        ' The lookup arrays shrink to the unused index 0. ScenarioName and Frequency then throw
        ' for any index, because the scenario count check fails or the arrays are empty.
        ReDim mvarNombreEscenarios(0)
        ReDim mvarFrecuencias(0)
        ReDim mvarPointers(0)
    End Sub

    ''' <summary>
    ''' Creates an array of hazard maps  that correspond to the return periods specified.
    ''' </summary>
    ''' <param name="ComputationGrid">Calculation grid used to compute the hazard maps</param>
    ''' <param name="NumIntensity">Number of intensity used to compute the hazard maps, when
    '''     there is more than one spectral acceleration, for example.</param>
    ''' <param name="ReturnPeriod">Array with the different return periods for which the hazard
    '''     maps will be produced.</param>
    ''' <param name="NumIntensityPoints">Number of intensity points used in the calculation of
    '''     the hazard maps</param>
    ''' <param name="Zini">Minimum intensity considered in the calculations</param>
    ''' <param name="Zfin">Maximum intensity considered in the calculations</param>
    ''' <param name="SiteEffects">Effects of site modification of the hazard</param>
    ''' <returns>An array with the hazard maps produced</returns>
    Public Function ComputeHazardMaps(ByVal ComputationGrid As Crisis.GeneralClasses.Clases.MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double, ByVal SiteEffects() As MallaEfectosSitioSismo) As WELTEZO.FileTypes.ModGRN() Implements IAME.ComputeHazardMaps
        Dim Z() As Double = New Double(NumIntensityPoints) {}
        Dim LogZ() As Double = New Double(NumIntensityPoints) {}
        Dim ordinate As Double

        Dim errorCode As Integer

        Dim i As Integer
        Dim center As PointType
        Dim scenearray(,,) As Double
        Dim ris As Ordenadas = New Ordenadas
        ' Indices 0 are unused. Each cell accumulates the annual exceedance rate at every
        ' intensity level, summed over all scenarios.
        scenearray = New Double(ComputationGrid.Nlo, ComputationGrid.Nla, NumIntensityPoints) {}
        Array.Clear(scenearray, 0, scenearray.Length) ' Clears the annualized frequency array
        Dim randomVariable As VariableAleatoria

        ' Return periods are read from index 1, so an empty array or one holding only index 0
        ' gives Nothing.
        If UBound(ReturnPeriod) <= 0 Then Return Nothing

        ' One decade above the rounded log of Zfin, e.g. Zfin = 500 gives log10 2.70, rounded to
        ' 3, so 10^4 = 10000. Zfin must be positive, because Log10 of zero or a negative number
        ' cannot be converted by CInt.
        Dim lastIntensityLevel As Double = 10 ^ (CInt(Math.Log10(Zfin)) + 1)
        Dim firstIntensityLevel As Double = Zini
        ' With Zini = 0 the range spans four decades, e.g. 10000 / 10000 = 1. Otherwise it starts
        ' one decade below the rounded log, e.g. Zini = 5 gives 10^(1-1) = 1.
        If firstIntensityLevel = 0.0 Then
            firstIntensityLevel = lastIntensityLevel / 10000.0
        Else
            firstIntensityLevel = 10 ^ (CInt(Math.Log10(Zini)) - 1)
        End If
        ris.Llena(firstIntensityLevel, lastIntensityLevel, 1.0, "Nothing")
        ' Called on the type, so this setting is shared and not tied to ris.
        Ordenadas.SetNA(NumIntensityPoints) 'Number of not archieved exceedences

        center = New PointType
        randomVariable = New VariableAleatoria
        randomVariable.Tipo = RandomVariableType

        For scenario As Integer = 1 To NumScenarios
            ReadScenario(scenario)

            For i = 1 To ComputationGrid.Nlo
                For j As Integer = 1 To ComputationGrid.Nla

                    center = ComputationGrid.LongLat(i, j)

                    ' Moment 1 is the central value. Points outside the scenario grid give NaN,
                    ' and NaN > 0 is False, so those cells, like cells with a zero or negative
                    ' mean, add nothing.
                    randomVariable.Central = GetIntensidad(scenario, NumIntensity, 1, center)

                    If randomVariable.Central > 0.0 Then
                        ' Moment 2 is the dispersion. A file with fewer than two moments makes
                        ' GetIntensidad throw here.
                        randomVariable.Dispersion = GetIntensidad(scenario, NumIntensity, 2, center)

                        For irz As Integer = 1 To NumIntensityPoints
                            ordinate = ris.IntensityLevel(irz)
                            ' Rate = sum over scenarios of exceedance probability times frequency.
                            ' For example, probabilities 0.5 and 1 with frequencies 0.01 and 0.002
                            ' give 0.007 per year.
                            scenearray(i, j, irz) = scenearray(i, j, irz) + _
                                randomVariable.ProbEx(ordinate) * currentScenarioFrequency
                        Next

                    End If
                Next
            Next
            ' Progress from 0 to 100, raised once per scenario.
            RaiseEvent TerminoEscenarioAmenaza(scenario / NumScenarios * 100.0)

        Next scenario

        ' Map i matches ReturnPeriod(i). Index 0 stays Nothing.
        Dim modgrids(UBound(ReturnPeriod)) As ModGRN
        For i = 1 To UBound(ReturnPeriod)
            ' A return period that is zero or negative leaves Nothing in its place.
            If ReturnPeriod(i) > 0 Then
                modgrids(i) = New ModGRN(Enumeraciones.TipoVariable.Float, ComputationGrid.Nlo, ComputationGrid.Nla, ComputationGrid.Loi, ComputationGrid.Lof, ComputationGrid.Lai, ComputationGrid.Laf, 0, 0)
                Dim zMin As Double = 1.0E+20
                Dim zMax As Double = -1.0E+20
                For j As Integer = 1 To ComputationGrid.Nlo
                    For k As Integer = 1 To ComputationGrid.Nla
                        For j2 As Integer = 1 To NumIntensityPoints
                            Z(j2) = scenearray(j, k, j2)
                            LogZ(j2) = Math.Log(ris.IntensityLevel(j2))
                        Next

                        ' The target rate is 1/T, e.g. T = 475 years gives about 0.0021 per year.
                        ' The intensity levels are passed as natural logarithms.
                        ordinate = AInterpola(LogZ, Z, NumIntensityPoints, 1.0 / ReturnPeriod(i), errorCode)
                        modgrids(i).SetZValue(j, k, ordinate)
                        zMin = Math.Min(zMin, ordinate)
                        zMax = Math.Max(zMax, ordinate)
                    Next
                Next
                ' The map Z range comes from the values just written, not from the grid
                ' constructor.
                modgrids(i).SetZlo(zMin)
                modgrids(i).SetZhi(zMax)
            Else
                modgrids(i) = Nothing
            End If
        Next i

        Return modgrids
    End Function

    ''' <summary>
    ''' Returns the Grid Header of the current scenario buffer
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As WELTEZO.FileTypes.GridHeader Implements IAME.CurrentScenarioGridHeader
        Get
            ' Uses the buffered scenario only and never reads from the file. Indices are not
            ' checked here.
            Return mvarScenario.mvarGrids(NumIntensity, NumMoment).MyGridHeader
        End Get
    End Property

    ''' <summary>
    ''' Draws the current scenario in the buffer in the given graphic. If scenario
    ''' written in the graphic is different from the current, it is replaced
    ''' by the written in the parameters.
    ''' </summary>
    ''' <param name="g">Graphic class where the grid will be drawn</param>
    ''' <param name="numEscenario">Number of the scenario to be drawn</param>
    ''' <param name="numIntensity">Intensity index of the scenario to be drawn</param>
    ''' <param name="numMoment">Moment index of the scenario to be drawn,
    ''' for example, moment=1 corresponds to the mean hazard value,
    ''' and moment=2 corresponds to the standard deviation</param>
    ''' <param name="ce">Color scale that indicates the colors of the zones on the hazard grid</param>
    ''' <remarks></remarks>
    Public Sub DrawBitMap(ByRef g As GraficaWELTEZO, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure)
        ' The buffer starts at 0, so the first call always reads. ReadScenario throws for numbers
        ' outside 1 to NumScenarios.
        If numEscenario <> mvarCurrentScenario Then
            ReadScenario(numEscenario)
        End If
        g.DibujaGRN(mvarScenario.mvarGrids(numIntensity, numMoment), ce, 0)
    End Sub

    ''' <summary>
    ''' Draws the specified scenario and creates a new bitmap for the output.
    ''' This procedure is used in the GISCommand.
    ''' </summary>
    ''' <param name="width"></param>
    ''' <param name="height"></param>
    ''' <param name="zoom"></param>
    ''' <param name="numEscenario">Number of the scenario to be drawn in the bitmap</param>
    ''' <param name="numIntensity">Intensity index of the scenario to be drawn</param>
    ''' <param name="numMoment">Moment index of the scenario to be drawn,
    ''' for example, moment=1 corresponds to the mean hazard value,
    ''' and moment=2 corresponds to the standard deviation</param>
    ''' <param name="ce">Color scale that indicates the colors of the zones on the hazard grid</param>
    ''' <remarks></remarks>
    Public Function DrawPureBitMap(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal numEscenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer, ByVal ce As ColorStructure) As Bitmap
        Dim dibujo As GraficaWELTEZO
        If numEscenario <> mvarCurrentScenario Then
            ReadScenario(numEscenario)
        End If
        ' The bitmap has a white background and uses an 8-point sans-serif font.
        Using fuente As New Font(FontFamily.GenericSansSerif, 8, FontStyle.Regular, GraphicsUnit.Point)
            dibujo = New GraficaWELTEZO(zoom, width, height, Color.White, fuente)
        End Using
        dibujo.DibujaGRN(mvarScenario.mvarGrids(numIntensity, numMoment), ce, 0)
        Return dibujo.BM
    End Function

    ''' <summary>
    ''' Returns an approximate bounds of the whole hazard, for the intensity
    ''' and moment indicated.
    ''' </summary>
    ''' <param name="NumIntensity">Intensity for which the statistics will be computed</param>
    ''' <param name="NumMoment">Moment for which the statistics will be computed</param>
    ''' <returns>Approximate bounding box of all scenarios</returns>
    ''' <remarks>
    ''' This function has a number of drawbacks: On one hand, it only returns an approximate
    ''' value of the total bounds of all the scenarios, but not the exact values. To obtain
    ''' the exact values of the bounds, each grid of each scenario must be read, and this
    ''' can be very time consuming. On the other hand, since the whole hazard has many scenarios,
    ''' the grid sizes can be different for different scenarios, so the process can require
    ''' interpolation.
    ''' </remarks>
    Public Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As WELTEZO.FileTypes.GridHeader Implements IAME.GetBoundsXYZ
        ' Every scenario is read into the buffer below, so the buffered scenario is restored at
        ' the end. ReadScenario rejects 0, so this needs a scenario already in the buffer.
        Dim cs As Integer = mvarCurrentScenario
        Dim res As WELTEZO.FileTypes.GridHeader
        Dim gh As WELTEZO.FileTypes.GridHeader
        Dim xMin As Double = 1.0E+20
        Dim xMax As Double = -1.0E+20
        Dim yMin As Double = 1.0E+20
        Dim yMax As Double = -1.0E+20
        Dim zMin As Double = 1.0E+20
        Dim zMax As Double = -1.0E+20
        Dim Nx As Int16
        Dim Ny As Int16

        gh = New WELTEZO.FileTypes.GridHeader
        Ny = 0 : Nx = 0

        For i As Integer = 1 To NumScenarios
            ReadScenario(i)
            gh = CurrentScenarioGridHeader(NumIntensity, NumMoment)
            xMin = Math.Min(xMin, gh.Xlo)
            yMin = Math.Min(yMin, gh.Ylo)
            xMax = Math.Max(xMax, gh.Xhi)
            yMax = Math.Max(yMax, gh.Yhi)
            zMin = Math.Min(zMin, gh.Zlo)
            zMax = Math.Max(zMax, gh.Zhi)
            ' Nx and Ny are the largest column and row counts over all scenarios, not counts that
            ' fit the combined extent.
            Nx = CShort(Math.Max(Nx, gh.Nx))
            Ny = CShort(Math.Max(Ny, gh.Ny))
            RaiseEvent TerminoEscenarioAmenaza(i / NumScenarios * 100.0)
        Next
        ReadScenario(cs)

        res = New WELTEZO.FileTypes.GridHeader
        res.FillGridHeader(Nx, Ny, xMin, xMax, yMin, yMax, zMin, zMax)

        Return res
    End Function

    ReadOnly Property BoundsXY() As Crisis.Geometry.BoundingBox Implements IAME.BoundsXY
        Get
            ' While writing, AddScenario keeps these bounds current. After OpenRead they are the
            ' values stored in the header.
            BoundsXY = New BoundingBox(mvarMetaDatos.WestBound, mvarMetaDatos.EastBound, mvarMetaDatos.SouthBound, mvarMetaDatos.NorthBound)
        End Get
    End Property

    ''' <summary>
    ''' Returns the intensity value of the specified position, intensity and scenario.
    ''' Returns a NaN if the point is located outside the bounding box of the grid.
    ''' </summary>
    ''' <param name="NumScenario">Index to the scenario. A scenario corresponds to one
    ''' of the rows of the hazard file</param>
    ''' <param name="NumInt">Index to the intensity. An example of multiple intensities
    ''' is whe hazard file stores radiuses of destruction instead of MMI.</param>
    ''' <param name="NumMoment">Index to the moment. For example, the first moment is the mean,
    ''' and the second moment is the standard deviation.</param>
    ''' <param name="Posicion">Position in geographic coordinates of the specified point.</param>
    ''' <param name="Argumentos"></param>
    ''' <returns>A value that represents the intensity of the specified point.
    ''' The units of the intensity depend on the convention used to store the
    ''' hazard in the grid. If the grid was computed by Equilibrio, the
    ''' units are the units of the random variable specified in Equilibrio.
    ''' In case of a Modified Mercalli Intensity grid, the units are MMI values. 
    ''' If the grid stores radiuses of destruction, the units are meters, 
    ''' and so on.
    ''' If the point is located outside the grid, a NaN will be returned.</returns>
    Public Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, Optional ByVal Argumentos() As Double = Nothing) As Double Implements IAME.GetIntensidad
        If NumScenario <= 0 Or NumScenario > mvarNumScenarios Then Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant escenario, number=" & NumScenario)
        If NumInt <= 0 Or NumInt > NumIntensities Then Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant intensity, number=" & NumInt)
        If NumMoment <= 0 Or NumMoment > NumMoments Then Throw New IndexOutOfRangeException("At attempt has been made to compute for an unexistant moment, number=" & NumMoment)

        ' Reading a different scenario replaces the buffer seen by CurrentScenario and the drawing
        ' methods.
        If NumScenario <> mvarCurrentScenario Then ReadScenario(NumScenario)
        If CurrentScenarioGridHeader(NumInt, NumMoment).InsideGrid(Posicion) = False Then Return Double.NaN
        Return mvarScenario.mvarGrids(NumInt, NumMoment).GetZValue(Posicion)
    End Function


    ''' <summary>
    '''Gets the grid values of the scenario and moment specified.
    ''' </summary>
    ''' <param name="Grid">Array where the grid values will be returned</param>
    ''' <param name="numScenario">Index of the scenario to read the data from</param>
    ''' <param name="numIntensity">Index of the intensity to read the data from</param>
    ''' <param name="numMoment">Index of the moment to read the data from</param>
    ''' <remarks></remarks>
    Public Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer) Implements IAME.GetIntensityGrid
        If numScenario <> mvarCurrentScenario Then
            ReadScenario(numScenario)
        End If
        Dim gh As WELTEZO.FileTypes.GridHeader
        Dim i As Integer, j As Integer
        gh = mvarScenario.mvarGrids(numIntensity, numMoment).MyGridHeader
        ' Index 0 of each dimension is unused. Any contents the caller passed in are discarded.
        ReDim Grid(gh.Nx, gh.Ny)
        For i = 1 To gh.Nx
            For j = 1 To gh.Ny
                Grid(i, j) = mvarScenario.mvarGrids(numIntensity, numMoment).GetZ(i, j)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads the name and frequency of the scenario at the current position of the file
    ''' and returns the length in bytes of that scenario, computed from the header of its first grid.
    ''' </summary>
    ''' <param name="nombre"></param>
    ''' <param name="frecuencia"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetLenghtNextScenario(ByRef nombre As String, ByRef frecuencia As Double) As Long
        Dim br As New BinaryReader(mvarFS)
        Dim posFin, posIni As Long

        posIni = mvarFS.Position

        nombre = br.ReadString

        frecuencia = br.ReadDouble

        posFin = mvarFS.Position
        Dim longitud As Long = posFin - posIni

        Dim gh As New GridHeader
        ' Reading this header moves the stream past it. OpenRead sets the position explicitly
        ' before each call.
        gh.ReadGridHeader(br, True)

        ' Assumes every grid in the scenario has the dimensions of the first one. The Long
        ' conversion keeps Nx * Ny out of Integer range, e.g. 200 x 150 cells of a 4-byte type is
        ' 120000 bytes, plus the header.
        Dim longitudGrid As Long = ModGRN.HeaderLength + gh.Nx * CType(gh.Ny, Long) * Enumeraciones.TamañoEnBytes(mvarVariableType)
        Return longitud + NumIntensities * NumMoments * longitudGrid
    End Function


    ''' <summary>
    ''' Reads the file head and initialize the pointers of scenarios and the scenario names.
    ''' </summary>
    ''' <param name="Archivo">File name</param>
    ''' <returns>True if the file is a hazard file, false otherwise.</returns>
    ''' <remarks>
    ''' Consider in the future checking the advance of reading by the progress bar.
    ''' </remarks>
    Public Function OpenRead(ByVal Archivo As String) As Boolean Implements IAME.OpenRead
        Dim Pos As Integer
        Dim br As BinaryReader

        If File.Exists(Archivo) = False Then
            Return False
        Else
            mvarFileName = Archivo
        End If

        ' Opened read-only, so Close will not rewrite the header of this file.
        mvarFS = New FileStream(Archivo, FileMode.Open, FileAccess.Read)
        br = New System.IO.BinaryReader(mvarFS)
        Try
            ReadHead(br)
            ' Rejects header counts that cannot fit in the remaining bytes before any array is
            ' sized from them.
            If Not HeaderFitsIn(mvarFS.Length - mvarFS.Position) Then
                Throw New InvalidDataException("Inconsistent hazard file header: " & Archivo)
            End If

            ' Each pointer holds a byte offset plus one, and readers subtract one. Entry
            ' NumScenarios + 1 marks the end of the last scenario.
            ReDim mvarPointers(0 To mvarNumScenarios + 1)
            ReDim mvarFrecuencias(0 To mvarNumScenarios)
            ReDim mvarNombreEscenarios(0 To mvarNumScenarios)
            Dim longitudEscenario As Long

            mvarPointers(1) = mvarFS.Position + 1
            For Pos = 1 To mvarNumScenarios
                ' Only the name, frequency and first grid header of each scenario are read here.
                ' The grids are skipped by computed length.
                mvarFS.Position = mvarPointers(Pos) - 1
                longitudEscenario = GetLenghtNextScenario(mvarNombreEscenarios(Pos), mvarFrecuencias(Pos))
                mvarPointers(Pos + 1) = mvarPointers(Pos) + longitudEscenario
            Next

            'Read first scenario
            ReadScenario(1)
            ' A file with zero scenarios fails here, because ReadScenario(1) throws, and so it
            ' cannot be opened.
            OpenRead = True
        Catch
            ' Close clears the file name, so a failed open leaves no file name behind.
            Me.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks that the counts read from the header describe scenarios that can be stored
    ''' in the given number of bytes.
    ''' </summary>
    ''' <param name="available">Number of bytes that follow the header in the file</param>
    ''' <returns>True if the counts are consistent with the file length</returns>
    Private Function HeaderFitsIn(ByVal available As Long) As Boolean
        If mvarNumScenarios < 0 OrElse mvarNumIntensities < 0 OrElse mvarNumMoments < 0 Then Return False
        ' Zero scenarios need no bytes. OpenRead still rejects such a file when it reads scenario
        ' 1.
        If mvarNumScenarios = 0 Then Return True
        Dim perScenario As Long = available \ mvarNumScenarios
        ' Nine bytes is the smallest name and frequency: a 1-byte length prefix for an empty name
        ' plus an 8-byte double.
        If perScenario < 9 Then Return False
        ' Counts of zero are treated as one grid. For example, 10000 bytes for 10 scenarios gives
        ' 1000 per scenario, and (1000 - 9) \ 100 allows up to 9 grids when the header is 100
        ' bytes.
        Dim numGrids As Long = CLng(Math.Max(mvarNumIntensities, 1)) * CLng(Math.Max(mvarNumMoments, 1))
        Return numGrids <= (perScenario - 9) \ Math.Max(CLng(ModGRN.HeaderLength), 1L)
    End Function

    ''' <summary>
    ''' Reads the specified scenario in the class
    ''' </summary>
    ''' <param name="NumScenario">Number of the scenario</param>
    ''' <remarks></remarks>
    Public Sub ReadScenario(ByVal NumScenario As Integer) Implements IAME.ReadScenario
        If NumScenario < 1 Or NumScenario > mvarNumScenarios Then
            Throw New IndexOutOfRangeException("An attempt has been made to read an unexistent scenario, number " & NumScenario)
        End If
        ' The stored pointer is the offset plus one.
        mvarFS.Position = mvarPointers(NumScenario) - 1
        ' The counts come from the file header, so every scenario is read with the same shape.
        mvarScenario.Read(mvarFS, mvarVariableType, mvarNumIntensities, mvarNumMoments)
        mvarCurrentScenario = NumScenario
    End Sub

    ''' <summary>
    ''' Opens a file stream and writes the relevant information to describe an attenuated hazard.
    ''' </summary>
    ''' <param name="fileName">Full path with the file name.</param>
    ''' <remarks></remarks>
    Public Sub OpenWrite(ByVal fileName As String) Implements IAME.OpenWrite
        Dim bw As BinaryWriter

        mvarFileName = fileName
        ' FileMode.Create truncates an existing file. The header written here has a scenario count
        ' of 0, and Close rewrites it.
        mvarFS = New FileStream(fileName, FileMode.Create, FileAccess.Write)
        bw = New BinaryWriter(mvarFS)

        WriteHead(bw)
    End Sub


    ''' <summary>
    ''' Event that is raised when the computation of a scenario is finished. This event is
    ''' usually raised in the ComputeHazardMaps, and informs how it is progressing.
    ''' </summary>
    ''' <param name="PercentComplete">Actual percentage of completness of the computations
    ''' up to the current scenario computation, from 0 to 100.</param>
    ''' <remarks></remarks>
    Public Event TerminoEscenarioAmenaza(ByVal PercentComplete As Double) Implements IAME.TerminoEscenarioAmenaza

    ''' <summary>
    ''' Returns the name of the specified scenario.
    ''' </summary>
    ''' <param name="index">Index to the scenario that will be returned.</param>
    ''' <value>Scenario name.  A scenario name usually is the number of the scenario.
    ''' For files written by Equilibrio, each file has scenarios with names from
    ''' 0 to Ns, where Ns is the number of sources. The 0 scenario is background
    ''' seismicity all other scenarios correspond to a source. This means that the
    ''' i-th scenarios corresponds to the (i-1)-th source.</value>
    ReadOnly Property ScenarioName(ByVal index As Integer) As String Implements IAME.ScenarioName
        Get
            ' The names are filled only by OpenRead.
            If index > 0 And index <= mvarNumScenarios Then
                Return mvarNombreEscenarios(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the frequency of the specified scenario.
    ''' </summary>
    ''' <param name="index">Index of the event that the frequency will be returned.</param>
    ''' <value>Return the frequency of the scenario.  A scenario frequency
    ''' defines the probability of occurrence of the EQE.</value>
    ''' <remarks></remarks>
    ReadOnly Property Frequency(ByVal index As Integer) As Double Implements IAME.Frequency
        Get
            ' The frequencies are filled only by OpenRead.
            If index > 0 And index <= mvarNumScenarios Then
                Return mvarFrecuencias(index)
            Else
                Throw New IndexOutOfRangeException("An attempt has been made to retrieve an unexistent scenario name, number " & index)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the current scenario held in the class buffer.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property CurrentScenario() As Object Implements IAME.CurrentScenario
        Get
            ' This is the buffer object itself. Reading another scenario replaces its name,
            ' frequency and grids.
            Return mvarScenario
        End Get
    End Property
End Class

Imports System.IO
Imports Crisis.Geometry
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Enumeraciones
Imports WELTEZO.RandomFunctions

''' <summary>
''' A hazard grid file: scenarios of intensity grids, read and written scenario by scenario.
''' </summary>
Public Interface IAME
    ReadOnly Property MyClassName() As String
    Property Active() As Boolean
    ''' <summary>
    ''' CurrentScenarioNumber, currentScenarioFrequency, currentScenarioName,
    ''' CurrentScenarioGridHeader and CurrentScenario take no scenario index, unlike ScenarioName,
    ''' Frequency, GetIntensidad and GetIntensityGrid, which are each given one; ReadScenario takes
    ''' a scenario number but returns nothing.
    ''' </summary>
    ReadOnly Property CurrentScenarioNumber() As Integer
    Sub DisplayMetadata(Optional ByVal allowEdit As Boolean = False)
    ReadOnly Property FileName() As String
    ReadOnly Property currentScenarioFrequency() As Double
    ReadOnly Property HazardType() As TipoAmenaza
    ReadOnly Property NumIntensities() As Integer
    ReadOnly Property NumMoments() As Integer
    ReadOnly Property NumScenarios() As Integer
    ReadOnly Property RandomVariableType() As TipoDistribucion
    ReadOnly Property VariableType() As TipoVariable
    ReadOnly Property currentScenarioName() As String
    ''' <summary>
    ''' WriteHead and ReadHead work on a writer or reader that the caller passes in, whereas
    ''' OpenRead and OpenWrite take a file name.
    ''' </summary>
    Sub WriteHead(ByVal bw As BinaryWriter)
    Sub ReadHead(ByVal br As BinaryReader)
    Sub Close()
    Function ComputeHazardMaps(ByVal ComputationGrid As Crisis.GeneralClasses.Clases.MallaCalculo, ByVal NumIntensity As Integer, ByVal ReturnPeriod() As Double, ByVal NumIntensityPoints As Integer, ByVal Zini As Double, ByVal Zfin As Double, ByVal SiteEffects() As MallaEfectosSitioSismo) As ModGRN()
    ReadOnly Property CurrentScenarioGridHeader(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
    Function GetBoundsXYZ(ByVal NumIntensity As Integer, ByVal NumMoment As Integer) As GridHeader
    ReadOnly Property BoundsXY() As BoundingBox
    ''' <summary>
    ''' Argumentos is optional, so an implementation gets Nothing when a caller leaves it out.
    ''' </summary>
    Function GetIntensidad(ByVal NumScenario As Integer, ByVal NumInt As Integer, ByVal NumMoment As Integer, ByVal Posicion As PointType, Optional ByVal Argumentos() As Double = Nothing) As Double
    ''' <summary>
    ''' Grid is passed ByRef, so an implementation may hand back a different array from the one the
    ''' caller passed.
    ''' </summary>
    Sub GetIntensityGrid(ByRef Grid(,) As Double, ByVal numScenario As Integer, ByVal numIntensity As Integer, ByVal numMoment As Integer)
    Function OpenRead(ByVal Archivo As String) As Boolean
    Sub ReadScenario(ByVal NumScenario As Integer)
    Sub OpenWrite(ByVal fileName As String)
    Event TerminoEscenarioAmenaza(ByVal PercentComplete As Double)
    ReadOnly Property ScenarioName(ByVal index As Integer) As String
    ReadOnly Property Frequency(ByVal index As Integer) As Double
    ReadOnly Property CurrentScenario() As Object
End Interface

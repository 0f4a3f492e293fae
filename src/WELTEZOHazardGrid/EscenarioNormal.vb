Imports WELTEZO.FileTypes
Imports System.IO
Imports WELTEZO.FileTypes.Enumeraciones

''' <summary>
''' Class that holds the value of one hazard scenario.
''' This class holds the values of all the intensity hazard maps for one hazard scenario.
''' </summary>
''' <remarks></remarks>
Public Class EscenarioNormal
    ''' <summary>
    ''' Frequency of the scenario
    ''' </summary>
    ''' <remarks></remarks>
    Public mvarFrequency As Double = 0.0

    ''' <summary>
    ''' Name or id of the scenario
    ''' </summary>
    ''' <remarks></remarks>
    Public mvarName As String = ""

    ''' <summary>
    ''' Array that holds the different hazard maps for each intensity and different moments
    ''' </summary>
    ''' <remarks></remarks>
    Public mvarGrids(,) As ModGRN

    ''' <summary>
    ''' Zero-length array whose upper bound is -1 in both dimensions, so NumIntensities and
    ''' NumMoments return -1 and the 1-based loops in Write run zero times.
    ''' </summary>
    Public Sub New()
        mvarGrids = New ModGRN(-1, -1) {}
    End Sub

    ''' <summary>
    ''' Constructor that specifies name, frequency, and number of intensities vand moments
    ''' </summary>
    ''' <param name="numInt">Number of intensities</param>
    ''' <param name="numMom">Number of moments</param>
    ''' <param name="frequency">Frequency of the scenario</param>
    ''' <param name="name">Id number or name of the event</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal numInt As Integer, ByVal numMom As Integer, ByVal frequency As Double, ByVal name As String)
        mvarFrequency = frequency
        mvarName = name
        ' Index 0 of each dimension is left unused and every loop starts at 1. The grids stay
        ' Nothing here, so each must be assigned before Write is called.
        ReDim mvarGrids(numInt, numMom)
    End Sub

    ''' <summary>
    ''' This constructor initializes all grid cells to empty, and is usefull for creating the hazard map by maximum intensity,
    ''' that is, for each point in a scenario, it computes the maximum of the intensity of all sources contribuiting to that
    ''' scenario at that point.
    ''' </summary>
    ''' <param name="numInt">Number of intensities</param>
    ''' <param name="numMom">Number of moments</param>
    ''' <param name="frequency">Frequency of the scenario</param>
    ''' <param name="name">Id number or name of the event</param>
    ''' <param name="gh">Grid Header that corresponds to the grid</param>
    ''' <param name="tv">Variable type of the grid, Float, Double or Byte</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal numInt As Integer, ByVal numMom As Integer, ByVal frequency As Double, ByVal name As String, ByVal gh As WELTEZO.FileTypes.GridHeader, ByVal tv As WELTEZO.FileTypes.Enumeraciones.TipoVariable)
        Dim gh2 As WELTEZO.FileTypes.GridHeader
        Dim i, j As Integer

        mvarFrequency = frequency
        mvarName = name

        ' A separate header takes the Z bounds set below, so SetZhi and SetZlo change gh2 and
        ' never gh.
        gh2 = New WELTEZO.FileTypes.GridHeader
        gh2.IgualaGridHeaderCon(gh)
        ' Zhi is set below Zlo, an inverted range, so the first real maximum or minimum compared
        ' against it replaces it.
        gh2.SetZhi(-1.0E+20)
        gh2.SetZlo(1.0E+20)
        ReDim mvarGrids(numInt, numMom)
        For i = 1 To NumIntensities
            For j = 1 To NumMoments
                mvarGrids(i, j) = New ModGRN(tv, gh2)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Returns the number of intensities for each scenario
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NumIntensities() As Integer
        Get
            If mvarGrids Is Nothing Then
                Return 0
            Else
                ' With index 0 unused, the upper bound equals the count. After Close it is -1.
                Return UBound(mvarGrids)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the number of moments, ie, the mean or the standard deviation 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property NumMoments() As Integer
        Get
            If mvarGrids Is Nothing Then
                Return 0
            Else
                Return UBound(mvarGrids, 2)
            End If
        End Get
    End Property
    Public Sub Close()
        ' Drops the grid references. The bounds become -1, so both counts read as -1 and the loops
        ' over them are skipped.
        ReDim mvarGrids(-1, -1)
    End Sub
    ''' <summary>
    ''' Writes the scenario to the file stream
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <remarks></remarks>
    Public Sub Write(ByVal fs As FileStream)
        Dim bw As New BinaryWriter(fs)
        Dim i, j As Integer

        ' Field order must match Read and the length computed by AMENormal.GetLenghtNextScenario:
        ' a length-prefixed name, an 8-byte frequency, then the grids with intensity outer and
        ' moment inner.
        bw.Write(mvarName)
        bw.Write(mvarFrequency)
        For i = 1 To NumIntensities
            For j = 1 To NumMoments
                mvarGrids(i, j).WriteNextGRN(fs)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reads one scenario from the specified file stream
    ''' </summary>
    ''' <param name="fs"></param>
    ''' <param name="VariableType"></param>
    ''' <param name="NumInt"></param>
    ''' <param name="NumMom"></param>
    ''' <remarks></remarks>
    Public Sub Read(ByVal fs As FileStream, ByVal VariableType As WELTEZO.FileTypes.Enumeraciones.TipoVariable, ByVal NumInt As Integer, ByVal NumMom As Integer)
        Dim br As New BinaryReader(fs)
        Dim i, j As Integer

        mvarName = br.ReadString
        mvarFrequency = br.ReadDouble
        ' The counts come from the file header, not from the current array. Grids held from a
        ' previous read are dropped.
        ReDim mvarGrids(NumInt, NumMom)
        For i = 1 To NumInt
            For j = 1 To NumMom
                mvarGrids(i, j) = New ModGRN(VariableType)
                ' Reads at the current stream position, so grids must be read in exactly the order
                ' Write produced them.
                mvarGrids(i, j).ReadGRNRandomByte(fs)
            Next
        Next
    End Sub
End Class

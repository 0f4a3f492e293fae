Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Crisis.Geometry
Imports WELTEZO.HazardGrid
Imports WELTEZO.HECRAS

Public Class HecRasTests

    ''' <summary>
    ''' A copy of the sample project (one river, one reach, four cross sections in UTM zone 14,
    ''' two flow locations, two profiles) in a new folder.
    ''' </summary>
    Private Shared Function SampleProject() As String
        ' Each call makes a uniquely named folder under the temp path, so tests that rewrite the
        ' plan, flow or geometry files never see one another's edits.
        Dim dir = Path.Combine(Path.GetTempPath(), "hecras" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Copies every file from the data/hecras folder beside the test binaries, then returns the
        ' path of the project file inside the copy.
        For Each f In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "hecras"))
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        Return Path.Combine(dir, "sample.prj")
    End Function

    ''' <summary>
    ''' Uses a 21 by 31 grid, the WGS84 datum and UTM zone 14. Inicializa returns a list of
    ''' messages, and the other tests treat an empty list as success.
    ''' </summary>
    Private Shared Function Initialized(Optional hemisphere As String = "North") As CtrlHecRas
        Dim ctrl As New CtrlHecRas()
        Assert.Empty(ctrl.Inicializa(SampleProject(), 21, 31, "WGS84", hemisphere, 14))
        Return ctrl
    End Function

    <Fact>
    Public Sub Initialization()
        Dim ctrl = Initialized()
        Assert.True(ctrl.EstaInicializada)
        Assert.Equal(1, ctrl.NumeroDeRios)
        Assert.Equal(2, ctrl.PuntosEntrada)
        ' CuentaPuntosEntrada recounts the flow locations and must agree with the PuntosEntrada
        ' value set during initialization.
        Assert.Equal(ctrl.CuentaPuntosEntrada(), ctrl.PuntosEntrada)
        Assert.Equal("Sample river project", ctrl.ProjectTitle)
        Assert.EndsWith("sample.g01", ctrl.GeomFile)
        ' Limites without an argument gives the projected box of the cross sections in metres: 200
        ' m east-west by 300 m north-south.
        Dim b = ctrl.Limites
        Assert.Equal({499900.0, 500100.0, 2100000.0, 2100300.0}, {b.Xmin, b.Xmax, b.Ymin, b.Ymax})

        Dim r As New RecursosIdiomas
        Dim prj = SampleProject()
        ' Each case breaks one argument and expects exactly that message: an Nx of 0, a hemisphere
        ' that is neither North nor South, and zones 0 and 61, on either side of the 60 UTM zones.
        For Each c In {New With {.Nx = 0S, .Hem = "North", .Zone = 14, .Msg = r.ErrorNx},
                       New With {.Nx = 21S, .Hem = "East", .Zone = 14, .Msg = r.InvalidHemis},
                       New With {.Nx = 21S, .Hem = "North", .Zone = 0, .Msg = r.InvalidZoneUTM},
                       New With {.Nx = 21S, .Hem = "North", .Zone = 61, .Msg = r.InvalidZoneUTM}}
            ' A fresh controller is used per case, and after a failed Inicializa it must still
            ' report EstaInicializada as False.
            Dim bad As New CtrlHecRas()
            Assert.Equal({c.Msg}, bad.Inicializa(prj, c.Nx, 31, "WGS84", c.Hem, c.Zone).ToArray())
            Assert.False(bad.EstaInicializada)
        Next
        ' An Ny of -1 gets its own message, separate from the Nx one.
        Assert.Equal({r.ErrorNy}, New CtrlHecRas().Inicializa(prj, 21, -1, "WGS84", "North", 14).ToArray())

        ' The plan file shares the project's base name with extension p01. Dropping its Geom File
        ' line leaves no geometry to load, and this edit comes after the cases above so they read
        ' an intact plan.
        Dim plan = Path.ChangeExtension(prj, "p01")
        File.WriteAllLines(plan, File.ReadAllLines(plan).Where(Function(l) Not l.StartsWith("Geom File")))
        Dim noGeom As New CtrlHecRas()
        Assert.Equal({r.InexistentGeometry}, noGeom.Inicializa(prj, 21, 31, "WGS84", "North", 14).ToArray())
        Assert.False(noGeom.EstaInicializada)
    End Sub

    <Fact>
    Public Sub LimitsInDegrees()
        ' Limites(True) gives the same box in longitude and latitude degrees.
        Dim b = Initialized().Limites(True)
        ' Zone 14's central meridian is -99; 2,100,000 m north is about 19 degrees.
        Assert.InRange(b.Xmin, -99.002, -99.0)
        Assert.InRange(b.Xmax, -99.0, -98.998)
        ' Latitudes of (499900 E, 2100000 N) in zone 14 North and South, WGS84, from the standard
        ' inverse Transverse Mercator series (footpoint latitude, then the D^2, D^4, D^6 terms).
        Assert.Equal(18.99252174, b.Ymin, 0.000001)
        Assert.True(b.Ymax > b.Ymin)
        ' Read as southern hemisphere, the same northing counts from the 10,000,000 m false
        ' origin, so 7,900,000 m lie south of the equator and the latitude is far south.
        Dim south = Initialized("South").Limites(True)
        Assert.Equal(-71.20266322, south.Ymin, 0.000001)
        ' The header carries the Nx and Ny passed to Inicializa, with Xlo at the west edge and Yhi
        ' at the north edge of the projected box.
        Dim gh = Initialized().ScenarioGridHeader
        Assert.Equal({21.0, 31.0, 499900.0, 2100300.0}, {gh.Nx, gh.Ny, gh.Xlo, gh.Yhi})
    End Sub

    ''' <summary>
    ''' Entries 1 to 3 are filled and entry 0 stays Nothing, so consumers read from index 1. The
    ''' third profile has zero flow.
    ''' </summary>
    Private Shared Function Perfiles() As DatosEscenario()
        Dim d(3) As DatosEscenario
        d(1) = New DatosEscenario With {.Nombre = "T10", .Frec = 0.1, .Gasto = 100}
        d(2) = New DatosEscenario With {.Nombre = "T100", .Frec = 0.01, .Gasto = 500}
        d(3) = New DatosEscenario With {.Nombre = "T0", .Frec = 0.5, .Gasto = 0}
        Return d
    End Function

    <Fact>
    Public Sub FlowFileRewritten()
        Dim ctrl = Initialized()
        ' ArmaArchivoPerfiles rewrites the project's steady flow file with these three profiles in
        ' place of the sample's two.
        ctrl.ArmaArchivoPerfiles(Perfiles())
        Dim lines = File.ReadAllLines(ctrl.SteadyFlowFile)
        Assert.Contains("Number of Profiles= 3", lines)
        Assert.Contains("Profile Names=T10,T100,T0", lines)
        ' The row holds the three profile flows in fixed-width fields, with T0's zero flow
        ' appearing as 0.000001. It is written once for each of the two flow locations.
        Assert.Equal(2, lines.Count(Function(l) l = "     100     5000.000001"))
        Assert.Contains("Boundary for River Rch & Prof#=Rio Sample,Tramo 1         , 1", lines)
        Assert.Equal(2, ctrl.CuentaPuntosEntrada())
    End Sub

    ''' <summary>
    ''' Builds one intensity per description; the second run below shows that two descriptions give
    ''' NumIntensities 2, with velocity second.
    ''' </summary>
    Private Shared Function Metadata(ParamArray descriptions() As String) As WELTEZO.MetadatosCAPRA
        Return New WELTEZO.MetadatosCAPRA With {.mvarIntensidades = descriptions.Select(Function(d) New WELTEZO.IntensidadCAPRA With {.Descripcion = d}).ToArray()}
    End Function

    <Fact>
    Public Sub SteadyFlowToHazardFile()
        Dim ctrl = Initialized()
        Dim r As New RecursosIdiomas
        ' An uninitialized controller does not run and returns ProjectNotInitiated as its only
        ' message.
        Assert.Equal({r.ProjectNotInitiated}, New CtrlHecRas().EjecutarSteadyFlow(0.3, Metadata("Flood depth"), "x.ame").ToArray())
        ctrl.ArmaArchivoPerfiles(Perfiles())
        Dim last As Double = -1
        ' Avance reports a progress value and a message; the last value must reach 100 once the
        ' run ends.
        AddHandler ctrl.Avance, Sub(p, m) last = p
        Dim box = ctrl.Limites(True)
        Dim centre As New PointType((box.Xmin + box.Xmax) / 2, (box.Ymin + box.Ymax) / 2)
        ' A point 5% of the box width in from the west edge, on the centre's latitude, lies on the
        ' dry bank.
        Dim bank As New PointType(box.Xmin + 0.05 * box.Ancho, centre.y)

        Dim file1 = Path.Combine(Path.GetDirectoryName(ctrl.ProjectFile), "depth.ame")
        Assert.Empty(ctrl.EjecutarSteadyFlow(0.3, Metadata("Flood depth"), file1))
        Assert.Equal(100, last)
        Dim ame As New AMENormal()
        Assert.True(ame.OpenRead(file1))
        ' There is one scenario per profile written by ArmaArchivoPerfiles, in the same order,
        ' each with its Frec as frequency.
        Assert.Equal(3, ame.NumScenarios)
        Assert.Equal({"T10", "T100", "T0"}, {ame.ScenarioName(1), ame.ScenarioName(2), ame.ScenarioName(3)})
        Assert.Equal(0.01, ame.Frequency(2))
        Dim d1 = ame.GetIntensidad(1, 1, 1, centre), d2 = ame.GetIntensidad(2, 1, 1, centre)
        ' Every section is 200 m wide with its bed at 98 m, so for Q = 100 the depth at the centre is
        ' D = (100 / 200)^0.6 = 0.659754.
        Assert.Equal(0.659754, d1, 0.00001)
        Assert.True(d2 > d1)
        ' The third index selects a second stored value per point, which equals 0.3 times the
        ' depth, the factor given to EjecutarSteadyFlow.
        Assert.Equal(0.3 * d1, ame.GetIntensidad(1, 1, 2, centre), 4)
        Assert.Equal(0, ame.GetIntensidad(1, 1, 1, bank))
        ' Scenario 3 carries zero flow, so the centre stays dry.
        Assert.Equal(0, ame.GetIntensidad(3, 1, 1, centre))
        ' The grid stored for this scenario reports Nx 2, not the 21 given to Inicializa.
        Assert.Equal(2, ame.CurrentScenarioGridHeader(1, 1).Nx)
        ame.Close()

        Dim file2 = Path.Combine(Path.GetDirectoryName(ctrl.ProjectFile), "both.ame")
        Assert.Empty(ctrl.EjecutarSteadyFlow(0.3, Metadata("Flood depth", "Flow mean velocity"), file2))
        Assert.True(ame.OpenRead(file2))
        Assert.Equal(2, ame.NumIntensities)
        ' Adding the velocity intensity leaves the depth values unchanged.
        Assert.Equal(d1, ame.GetIntensidad(1, 1, 1, centre), 5)
        ' The banks rise 2 m over 50 m, so the wet area is two triangles of 50 × D² / (2 × 2):
        ' A = 25 D² = 10.8819 m² and V = Q / A = 100 / 10.8819 = 9.18958 m/s.
        Assert.Equal(9.18958, ame.GetIntensidad(1, 2, 1, centre), 0.0001)
        Assert.Equal(0, ame.GetIntensidad(1, 2, 1, bank))
        ame.Close()

        ' Stations from -10 m: the first point of each section lies before the cut line's start and
        ' is placed back along its first segment.
        Dim shifted = SampleProject()
        ' A separate copy is edited, so the first controller's files stay as they were.
        Dim geom = Path.ChangeExtension(shifted, "g01")
        File.WriteAllText(geom, File.ReadAllText(geom).Replace("       0     105      50", "     -10     105      50"))
        Dim moved As New CtrlHecRas()
        Assert.Empty(moved.Inicializa(shifted, 21, 31, "WGS84", "North", 14))
        moved.ArmaArchivoPerfiles(Perfiles())
        Dim file3 = Path.Combine(Path.GetDirectoryName(shifted), "moved.ame")
        Assert.Empty(moved.EjecutarSteadyFlow(0.3, Metadata("Flood depth"), file3))
        Assert.True(ame.OpenRead(file3))
        ' The sections are now 210 m wide: D = (100 / 210)^0.6 = 0.640717.
        Assert.Equal(0.640717, ame.GetIntensidad(1, 1, 1, centre), 0.00001)
        ame.Close()
    End Sub

    <Fact>
    Public Sub RunFailsWithoutPositiveFlows()
        Dim ctrl = Initialized()
        ' Sets the first profile's flow to 0 directly in the sample flow file, without calling
        ' ArmaArchivoPerfiles.
        File.WriteAllLines(ctrl.SteadyFlowFile, File.ReadAllLines(ctrl.SteadyFlowFile).Select(Function(l) If(l = "     100     500", "       0     500", l)))
        Dim errs = ctrl.EjecutarSteadyFlow(0.3, Metadata("Flood depth"))
        ' The generic analysis message comes first, followed by a detail that names the
        ' non-positive flow.
        Assert.Equal(New RecursosIdiomas().ErrorSteadyFlowAnalysis, errs(0))
        Assert.Contains("not positive", CStr(errs(1)))
    End Sub

    <Fact>
    Public Sub OpenAndCloseTheHost()
        Dim ctrl As New CtrlHecRas()
        ' AbrirHECRAS fills GeomFile without a call to Inicializa; CerrarHECRAS is then called to
        ' release the project.
        ctrl.AbrirHECRAS(SampleProject())
        Assert.EndsWith("sample.g01", ctrl.GeomFile)
        ctrl.CerrarHECRAS()
    End Sub

    <Fact>
    Public Sub LanguageOfTexts()
        ' RecursosIdiomas picks its texts from the thread's UI culture. Restoring the saved
        ' culture in Finally keeps later tests on this thread in their own culture.
        Dim previous = Thread.CurrentThread.CurrentUICulture
        Try
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("es-MX")
            Assert.Equal("Nx incorrecto", New RecursosIdiomas().ErrorNx)
            Assert.Equal("Sur", New RecursosIdiomas().South)
            ' A British English culture gets the English text for the same property.
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-GB")
            Assert.Equal("Incorrect Nx", New RecursosIdiomas().ErrorNx)
        Finally
            Thread.CurrentThread.CurrentUICulture = previous
        End Try
    End Sub
End Class

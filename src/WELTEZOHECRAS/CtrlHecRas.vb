' Runs a HEC-RAS project through its COM controller and turns the steady-flow results into hazard
' grids and a scenario file. Inicializa opens the project and checks the grid size, hemisphere and
' UTM zone. It then builds an in-memory geometry from the geometry text file (cut lines and
' station/elevation tables) and computes the bounding box of the cut lines. ArmaArchivoPerfiles
' rewrites the steady flow file with one profile per scenario and keeps the scenario data.
' EjecutarSteadyFlow then runs the current plan and, through ExtraeResultados and ArmaTirantes,
' attaches water elevation, depth and mean velocity to every section for each profile, rasterizes
' them between consecutive sections and writes one scenario per profile after moving the grid
' limits from UTM to geographic coordinates. The geometry, limits, grid size and scenario data are
' shared fields, so Inicializa must succeed first, and ArmaArchivoPerfiles must run before any
' call that names an output file.
Imports System.Math
Imports System.IO
Imports WELTEZO.RandomFunctions
Imports WELTEZO.HazardGrid
Imports WELTEZO.FileTypes
Imports WELTEZO.FileTypes.Enumeraciones
Imports WELTEZO.MetadatosCAPRA
Imports Crisis.Geometry

Public Class CtrlHecRas
   ''' <summary>
   ''' Replaced by a fresh controller whenever a first call on it throws (AbrirHECRAS, Inicializa,
   ''' Ejecutar), so every method reads it through this field instead of caching it.
   ''' </summary>
   Private hecras As New RAS41.HECRASController
   ''' <summary>
   ''' Filled by CreaGeometria during Inicializa; rivers, reaches and sections are indexed from 1,
   ''' matching the controller's indices, and profile results are added to it by ExtraeResultados.
   ''' </summary>
   Private mvarGeometria As New GeomData
   ''' <summary>
   ''' Count of flow-location entries in the steady flow file, set by CuentaPuntosEntrada during
   ''' Inicializa.
   ''' </summary>
   Private mvarPuntosEntrada As Integer = 0
   Private mvarNumRios As Integer        'Numero de Ríos
   ''' <summary>
   ''' Filled by reference from Geometry_GetRivers together with mvarNumRios.
   ''' </summary>
   Private mvarNombreRios As Array    'Nombre de los Ríos
   Private mvarNumeroTotalReaches As Integer        'Numero de Reaches
   Private mvarNumTotalSecciones As Integer        'Numero Total de Secciones
   Private mvarInicializada As Boolean = False
   ''' <summary>
   ''' Grid node counts for the rasterized results; Inicializa only overwrites them with positive
   ''' values.
   ''' </summary>
   Private mvarNxAME As Short  'Numero de Nodos en eje X
   Private mvarNyAME As Short
   ''' <summary>
   ''' Defaults used by TransformaUTM until Inicializa stores the caller's datum, hemisphere and
   ''' zone.
   ''' </summary>
   Private mvarNombreDatum As String = "WGS84"
   Private mvarHemisferio As String = "Norte"
   Private mvarZonaUTM As Integer = 10
   Private mvarTitle As String
   Private mvarProject As String
   Private mvarGeometry As String
   Private mvarPlan As String
   Private mvarFlow As String
   ''' <summary>
   ''' Indexed from 1 like the profiles: element p supplies the name, frequency and discharge of
   ''' profile p, and element 0 is never read.
   ''' </summary>
   Private mvarDatosAME() As DatosEscenario       'Datos que se ingresan en el form con la info. de las frecuencias y su gasto correspondiente
   ''' <summary>
   ''' Stays Null until CalculaLimites runs after a successful Inicializa; it holds cut-line
   ''' coordinates, which TransformaUTM treats as UTM metres.
   ''' </summary>
   Private mvarLimites As BoundingBox = BoundingBox.Null
   Private mvarRecursos As New RecursosIdiomas

   ''' <summary>
   ''' Buffers passed by reference to controller calls; ArmaTirantes reads CotaAgua, Tirante and
   ''' VelMedia right after Output_ReachOutput fills them.
   ''' </summary>
   Private reach As Array   'Aux
   Private nomSecc As Array  'Aux
   Private seccType As Array  'Aux
   Private mcomp As Array  'Aux
   Private Letreros As Array  'Aux
   Private Distancia As Array  'Aux
   Private Tirante As Array  'Aux
   Private CotaAgua As Array  'Aux
   Private VelMedia As Array  'Aux
   Private Frec() As String  'Aux
   Private NombrePerfil() As String 'Aux

   ''' <summary>
   ''' Raised with a percentage from 0 to 100 and a localized message while running and extracting.
   ''' </summary>
   Public Event Avance(porcentaje As Double, Mensaje As String)

   ''' <summary>
   ''' Builds the header from the node counts and the UTM limits, since Limites is read without
   ''' enGrados here.
   ''' </summary>
   Readonly Property ScenarioGridHeader As GridHeader
       Get
           Dim lim As BoundingBox = Me.Limites
           Return New GridHeader(mvarNxAME, mvarNyAME, lim)
       End Get
   End Property 'Pide los limites de la malla (sólo no rotada)
   Readonly Property Limites(Optional enGrados As Boolean = False) As BoundingBox
       Get
           ' Only the lower-left and upper-right corners are converted, so the geographic box is
           ' the one spanned by those two points alone.
           If enGrados Then
               Dim p1 As New PointType(mvarLimites.Xmin, mvarLimites.Ymin)
               Dim p2 As PointType = TransformaUTM(p1)
               Dim p3 As New PointType(mvarLimites.Xmax, mvarLimites.Ymax, 0.0R)
               Dim p4 As PointType = TransformaUTM(p3)
               Return New BoundingBox(p2.x, p4.x, p2.y, p4.y)
           Else
               Return mvarLimites
           End If
       End Get
   End Property 'Pide los limites de la malla (sólo no rotada)
   Readonly Property PuntosEntrada As Integer
       Get
           Return mvarPuntosEntrada
       End Get
   End Property
   Readonly Property SteadyFlowFile As String
       Get
           Return mvarFlow
       End Get
   End Property
   Readonly Property PlanFile As String
       Get
           Return mvarPlan
       End Get
   End Property
   Readonly Property EstaInicializada As Boolean
       Get
           Return mvarInicializada
       End Get
   End Property
   Readonly Property NumeroDeRios As Integer
       Get
           Return mvarNumRios
       End Get
   End Property
   Readonly Property ProjectTitle As String
       Get
           Return mvarTitle
       End Get
   End Property
   Readonly Property ProjectFile As String
       Get
           Return mvarProject
       End Get
   End Property
   ''' <summary>
   ''' Asks the controller each time, unlike the other file properties, which return the paths
   ''' cached by Inicializa.
   ''' </summary>
   Readonly Property GeomFile As String
       Get
           Return hecras.CurrentGeomFile
       End Get
   End Property
   ''' <summary>
   ''' If the first open throws, a new controller is created and the open is retried once; a second
   ''' failure reaches the caller.
   ''' </summary>
   Public Sub AbrirHECRAS(Archivo As String)
       Try
           hecras.Project_Open(Archivo)   'Abrir archivo RAS
           hecras.ShowRas()
       Catch ex As Exception
           hecras = New RAS41.HECRASController
           hecras.Project_Open(Archivo)   'Abrir archivo RAS
           hecras.ShowRas()
       End Try
   End Sub
   ''' <summary>
   ''' Looks up processes named "Ras", cancels any computation on the controller and kills the first
   ''' match. Every exception raised here is caught and dropped, so the method never throws.
   ''' </summary>
   Public Sub CerrarHECRAS()
       Try
           Dim proceso As Process()
           proceso = Process.GetProcessesByName("Ras")
           If proceso(0).HasExited = True Or proceso.Length = 0 Then
               Exit Sub
           Else
               hecras.Compute_Cancel()
               proceso(0).Kill()
               proceso(0).Close()
           End If
       Catch ex As Exception
       End Try
   End Sub
   ''' <summary>
   ''' Counts lines of the steady flow file whose first 15 characters are the "River Rch &amp; RM="
   ''' key, the same key under which ArmaArchivoPerfiles rewrites the discharges. It needs mvarFlow
   ''' set by Inicializa.
   ''' </summary>
   Public Function CuentaPuntosEntrada() As Integer
       Dim g As StreamReader = New StreamReader(SteadyFlowFile)
       Dim linea As String
       Dim i As Integer = 0
       Do While g.EndOfStream = False
           linea = g.ReadLine
           If Mid(linea, 1, 15) = "River Rch & RM=" Then
               i = i + 1
           End If
       Loop
       g.Close()
       Return i
   End Function
   ''' <summary>
   ''' Returns a list of localized error messages, and an empty list means success. Checks on file
   ''' availability and parameters return before any geometry is read, so a failed check leaves the
   ''' geometry, limits and counters as they were.
   ''' </summary>
   Public Function Inicializa(HecRasFileName As String, newNx As Short, newNy As Short, Datum As String, newHemisferio As String, newZonaUTM As Integer) As ArrayList
       ' Cleared first so that a re-initialization that fails leaves the object marked as not
       ' ready.
       mvarInicializada = False
       Try
           hecras.Project_Open(HecRasFileName)   'Abrir archivo RAS 
       Catch ex As Exception
           hecras = New RAS41.HECRASController
           hecras.Project_Open(HecRasFileName)   'Abrir archivo RAS 
       End Try

       Dim arrayerrores As New ArrayList

       'First, let´s see what information is avalilable on the project
       mvarTitle = hecras.CurrentProjectTitle
       ' Paths of the files the project currently uses; a blank one is reported as missing just
       ' below.
       mvarProject = hecras.CurrentProjectFile
       mvarGeometry = hecras.CurrentGeomFile
       mvarPlan = hecras.CurrentPlanFile
       mvarFlow = hecras.CurrentSteadyFile

       'Information Checks--------------------------
       If Trim(mvarGeometry) = "" Then arrayerrores.Add(mvarRecursos.InexistentGeometry)
       If Trim(mvarPlan) = "" Then arrayerrores.Add(mvarRecursos.InexistentPlan)
       If Trim(mvarFlow) = "" Then arrayerrores.Add(mvarRecursos.InexistentFlow)

       If newNx <= 0 Then arrayerrores.Add(mvarRecursos.ErrorNx) Else mvarNxAME = newNx
       If newNy <= 0 Then arrayerrores.Add(mvarRecursos.ErrorNy) Else mvarNyAME = newNy
       mvarNombreDatum = Datum
       ' The accepted value is stored trimmed. CalculaParamConversion later treats the stored
       ' value "Sur" or "South" as southern and any other value as northern.
       If Trim(newHemisferio) <> mvarRecursos.North And (newHemisferio <> mvarRecursos.South) Then arrayerrores.Add(mvarRecursos.InvalidHemis) Else mvarHemisferio = Trim(newHemisferio)
       If IsNumeric(newZonaUTM) Then
           ' Zones outside 1 to 60 add an error and keep the previous zone; for example, 61 is
           ' rejected and the default 10 stays.
           If (newZonaUTM > 60) Or (newZonaUTM < 1) Then arrayerrores.Add(mvarRecursos.InvalidZoneUTM) Else mvarZonaUTM = newZonaUTM
       Else
           arrayerrores.Add(mvarRecursos.InvalidZoneUTM)
       End If
       ' Stops before touching the geometry, so mvarInicializada stays False whenever a check
       ' failed.
       If arrayerrores.Count > 0 Then Return arrayerrores

       'Check complexity of bati--------------------------
       'Inicio el proceso de creación de la geometría del estado
       'Me tomo la molestía de determinar cuántos ríos y reaches hay, y nombre de sólo el RAW original, creando un archivo separado:
       hecras.Geometry_GetRivers(mvarNumRios, mvarNombreRios)

       mvarNumeroTotalReaches = 0
       mvarNumTotalSecciones = 0
       ' Totals the reaches and sections over all rivers with 1-based indices; for example, two
       ' rivers with one and two reaches give 3 reaches.
       For n = 1 To mvarNumRios
           Dim nreach As Integer = 0
           hecras.Geometry_GetReaches(n, nreach, reach)
           mvarNumeroTotalReaches = mvarNumeroTotalReaches + nreach
           For r = 1 To nreach
               Dim ns As Integer = 0
               hecras.Geometry_GetNodes(n, r, ns, nomSecc, seccType)
               mvarNumTotalSecciones = mvarNumTotalSecciones + ns
           Next
       Next
       ' Depends on mvarFlow, which is set earlier in this method.
       mvarPuntosEntrada = CuentaPuntosEntrada()
       'Empiezo a pasar la geometría con sus respectivos resultados en un objeto que pueda manejar.
       'La idea es jugar mucho más rápido con los minimundos que con el api de HECRAS
       Dim arrayErr As New ArrayList
       ' CreaGeometria reports every pair of consecutive sections whose joining polygon is
       ' self-intersecting; any such report leaves the project uninitialized and the limits
       ' uncomputed.
       mvarGeometria = CreaGeometria(arrayErr)
       If arrayErr.Count = 0 Then
           mvarInicializada = True
           'Me tomo la molestía de sacar los límites del problema
           CalculaLimites()
       Else
           arrayerrores.AddRange(arrayErr)
       End If

       Return arrayerrores
   End Function 'Initialize variables, raw data, etc
   ''' <summary>
   ''' Returns error messages, and an empty list means success. CoefVar scales each mean value into
   ''' a standard deviation grid, and md supplies the number of intensities and their descriptions;
   ''' with an empty AMEFileName only the geometry receives the results.
   ''' </summary>
   Public Function EjecutarSteadyFlow(CoefVar As Single,
                                      md As MetaDatosCAPRA,
                                        Optional AMEFileName As String = "") As ArrayList
       'Program to run a steady flow analysis. When the Hec-Ras analysis has finished, the program extract the geometry and the necesary included water levels and creates a .grd for each profile. Then the program creates the scenario
       'I took some variables as public because I don´t want to pass them as parameters

       Dim aerrores As New ArrayList

       'Update the form the initialization--------------------------
       If mvarInicializada = False Then
           aerrores.Add(mvarRecursos.ProjectNotInitiated)
           Return aerrores
       End If

       '1) Run the steady flow analysis and get the errors, if any---------------------------
       RaiseEvent Avance(0, mvarRecursos.LabelHECRASBegins)
       aerrores = Ejecutar()
       RaiseEvent Avance(100, mvarRecursos.LabelHECRASEnds)
       ' Extraction is skipped when the computation reported errors.
       If aerrores.Count > 0 Then Return aerrores

       '2) Extract the results and create the grids---------------------------
       aerrores = ExtraeResultados(AMEFileName, md, CoefVar)

       Return aerrores

   End Function 'Runs HECRas and extracts all results, creating grids and scenarios for AME 
   ''' <summary>
   ''' The profile-count read only probes whether the controller still responds; if it throws, a new
   ''' controller is created. The project is then reopened from the cached path, so the run always
   ''' uses the project that was initialized.
   ''' </summary>
   Private Function Ejecutar() As ArrayList
       Dim aerrores As New ArrayList
       Try
           Dim NumPerf As Integer = hecras.SteadyFlow_nProfile
       Catch ex As Exception
           hecras = New RAS41.HECRASController
       End Try
       hecras.Project_Open(ProjectFile)   'Abrir archivo RAS 
       hecras.Compute_HideComputationWindow()
       ' Returns False on failure, and mcomp receives the controller's messages, which are
       ' appended after the localized error.
       Dim blneterror As Boolean = hecras.Compute_CurrentPlan(1, mcomp)
       If blneterror = False Then
           hecras.ShowRas()
           aerrores.Add(mvarRecursos.ErrorSteadyFlowAnalysis)
           aerrores.AddRange(mcomp)
           CerrarHECRAS()
       End If

       Return aerrores
   End Function
   ''' <summary>
   ''' Rebuilds the section points and polygons like CreaGeometria, but shows polygon problems in
   ''' message boxes instead of returning them. It then loads every profile's results into the
   ''' geometry and, when a file name is given, writes one scenario per profile.
   ''' </summary>
   Private Function ExtraeResultados(AMEFileNAme As String, md As MetaDatosCAPRA, CoefVar As Single) As ArrayList
       Dim nvert As Integer
       Dim aerrores As New ArrayList
       Dim NPerf As Integer = hecras.SteadyFlow_nProfile  'Number of profiles

       'Extraigo la geometría
       RaiseEvent Avance(0, mvarRecursos.LabelExtractingResults)
       For r = 1 To hecras.Geometry.nRiver
           For re = 1 To hecras.Geometry.nReach(r)
               For sr = 1 To hecras.Geometry.nNode(r, re)
                   mvarGeometria.Rio(r).Reach(re).RS(sr).XS_xyz = ArmaXYZ(mvarGeometria.Rio(r).Reach(re).RS(sr).LinePoint, mvarGeometria.Rio(r).Reach(re).RS(sr).Stat_Elev)

                   mvarGeometria.Rio(r).Reach(re).RS(sr).XS_pt = ArmaXYZ_PT(mvarGeometria.Rio(r).Reach(re).RS(sr).XS_xyz)
                   ' The polygon between sections sr-1 and sr is stored on section sr-1, so the
                   ' last section of a reach never has one.
                   If sr > 1 Then
                       mvarGeometria.Rio(r).Reach(re).RS(sr - 1).RS_Polygono = ArmaPoligono(mvarGeometria.Rio(r).Reach(re).RS(sr - 1).XS_pt, mvarGeometria.Rio(r).Reach(re).RS(sr).XS_pt)
                       Dim msg1 As String = ""
                       If mvarGeometria.Rio(r).Reach(re).RS(sr - 1).RS_Polygono.IsComplex(msg1) = True Then
                           MsgBox(msg1, vbOKOnly, mvarRecursos(sr - 1))
                       End If
                   End If
                   ' Sizes the profile slots so that indices 1 to NPerf are usable; the ReDim
                   ' drops results from any earlier run.
                   ReDim mvarGeometria.Rio(r).Reach(re).RS(sr).Perfil(NPerf)
               Next

               'Extraigo los tiranantes
               For h = 1 To NPerf
                   ' A failure in these requests closes HEC-RAS and returns the error at once;
                   ' ArmaTirantes then requests the same three variables again and writes them
                   ' into the geometry.
                   Try
                       hecras.Output_ReachOutput(r, re, h, 2, nvert, Letreros, Distancia, CotaAgua) 'Perfil de tirantes por RS
                       hecras.Output_ReachOutput(r, re, h, 4, nvert, Letreros, Distancia, Tirante) 'Perfil de cotas por RS
                       hecras.Output_ReachOutput(r, re, h, 23, nvert, Letreros, Distancia, VelMedia) 'Velocidad media
                   Catch ex As Exception
                       aerrores.Add(mvarRecursos.ErrorExtractingResults)
                       CerrarHECRAS()
                       Return aerrores
                   End Try
                   'Ahora, armo la geometría con el agua:
                   mvarGeometria = ArmaTirantes(r, re, h, mvarGeometria)
               Next
           Next
       Next
       RaiseEvent Avance(100, mvarRecursos.LabelExtractingResultsEnds)

       'Creo el AME----------------
       If AMEFileNAme = "" Then
           Return aerrores
       End If

       Dim ame As New AMENormal(TipoAmenaza.InundacionCota, md.NumInt, 2, TipoDistribucion.Lognormal, TipoVariable.Float_4, md)
       ame.OpenWrite(AMEFileNAme)

       ' p indexes both the profiles and mvarDatosAME, so the scenario data must be in the same
       ' order as the profile names written by ArmaArchivoPerfiles.
       For p = 1 To NPerf
           ' With one intensity, the grid is chosen by the text of the first intensity
           ' description; any other text keeps the grid created just below. With two intensities,
           ' depth comes first and velocity second.
           Select Case md.NumInt
               Case 1
                   'Crea las mallas:---------
                   Dim malla As New ModGRN(TipoVariable.Float_4)
                   ' A zero or negative discharge skips rasterization and uses a 2x2 all-zero grid
                   ' over the same limits.
                   If mvarDatosAME(p).Gasto <= 0 Then
                       malla = CreaGRDCero(Me.Limites)
                   Else

                       If Trim(md.mvarIntensidades(0).Descripcion) = "Flood depth" Then
                           malla = CreaMalla(p, mvarGeometria)
                       ElseIf Trim(md.mvarIntensidades(0).Descripcion) = "Flow mean velocity" Then
                           malla = CreaMallaVelMedia(p, mvarGeometria)
                       End If

                   End If
                   ' Only the header limits change from UTM to geographic coordinates; node values
                   ' are untouched.
                   malla = GRN_UTMaGeo(malla)

                   Dim escenario As EscenarioNormal = ArmaEscenario1(mvarDatosAME(p).Nombre, mvarDatosAME(p).Frec, malla, CoefVar)
                   ame.AddScenario(escenario)

               Case 2
                   'Crea las mallas:---------
                   Dim mallaT As New ModGRN(TipoVariable.Float_4)
                   Dim mallaV As New ModGRN(TipoVariable.Float_4)
                   'Indirectally seting the scenifc Data from the form Captura 
                   If mvarDatosAME(p).Gasto <= 0 Then
                       mallaT = CreaGRDCero(Me.Limites)
                       mallaV = CreaGRDCero(Me.Limites)
                   Else
                       mallaT = CreaMalla(p, mvarGeometria)
                       mallaV = CreaMallaVelMedia(p, mvarGeometria)
                   End If
                   mallaT = GRN_UTMaGeo(mallaT)
                   mallaV = GRN_UTMaGeo(mallaV)
                   Dim escenario As EscenarioNormal = ArmaEscenario2(mvarDatosAME(p).Nombre, mvarDatosAME(p).Frec, mallaT, mallaV, CoefVar)
                   ame.AddScenario(escenario)

           End Select
           ' Progress is the share of profiles done; for example, profile 3 of 4 reports 75.
           RaiseEvent Avance((p / NPerf) * 100, mvarRecursos.LabelCreatingScenario & p)
       Next
       ame.Close()
       RaiseEvent Avance(100, mvarRecursos.LabelAMECreated)
       Return aerrores
   End Function

   ''' <summary>
   ''' Reads the whole steady flow file into memory and writes it back with the profile count, the
   ''' profile names and the discharges taken from Datos. Datos is used from index 1, so
   ''' UBound(Datos) is the profile count; for example, Datos(0..3) named A, B and C gives "Number
   ''' of Profiles= 3" and "Profile Names=A,B,C".
   ''' </summary>
   Public Sub ArmaArchivoPerfiles(Datos() As DatosEscenario)
       Dim lectorFlujo As New StreamReader(SteadyFlowFile)
       Dim previos As New ArrayList
       Dim BuscaProfiles As Boolean = False
       Do While lectorFlujo.EndOfStream = False
           previos.Add(lectorFlujo.ReadLine)
       Loop
       lectorFlujo.Close()
       Dim escritorFlujo As New StreamWriter(SteadyFlowFile, False)
       Dim linea2 As String
       Dim ind As Integer = 0
       For f = 0 To previos.Count - 1
           If Mid(previos(f), 1, 19) = "Number of Profiles=" Then
               linea2 = ""
               linea2 = "Number of Profiles= " & UBound(Datos)
               escritorFlujo.WriteLine(linea2)
           ElseIf Mid(previos(f), 1, 14) = "Profile Names=" Then
               linea2 = ""
               For i = 1 To UBound(Datos)
                   If i = 1 Then
                       linea2 = linea2 & "Profile Names=" & Datos(i).Nombre
                   Else
                       linea2 = linea2 & "," & Datos(i).Nombre
                   End If
               Next
               escritorFlujo.WriteLine(linea2)
           ElseIf Mid(previos(f), 1, 15) = "River Rch & RM=" Then
               BuscaProfiles = True
               escritorFlujo.WriteLine(previos(f))
               f = f + 1
               Dim Flujo() As String
               Flujo = GetVector(Datos)
               Dim formato() As String
               formato = FormatProfilesNames(Flujo)
               For r = 0 To UBound(formato)
                   escritorFlujo.WriteLine(formato(r))
               Next
               ind = ind + 1
           Else
               If BuscaProfiles = True Then
                   If Mid(previos(f), 1, 1) = " " Or IsNumeric(Mid(previos(f), 1, 1)) Then
                       Continue For
                   Else
                       BuscaProfiles = False
                   End If
               End If
               escritorFlujo.WriteLine(previos(f))
           End If
       Next
       escritorFlujo.Close()
       ' Keeps the scenarios for ExtraeResultados and reopens the project so the controller
       ' reloads the rewritten flow file.
       mvarDatosAME = Datos
       hecras.Project_Open(ProjectFile)
   End Sub
   ''' <summary>
   ''' Reads the geometry text file, then for each section turns the cut line and the
   ''' station/elevation table into 3D points and joins consecutive sections into polygons. The
   ''' caller's list is replaced by a new one, which collects the RS names and index of every
   ''' self-intersecting pair.
   ''' </summary>
   Private Function CreaGeometria(ByRef errores As ArrayList) As GeomData
       Dim G As GeomData = LeeGeometria(hecras.CurrentGeomFile)
       errores = New ArrayList
       'Extraigo la geometría
       For r = 1 To hecras.Geometry.nRiver
           For re = 1 To hecras.Geometry.nReach(r)
               For sr = 1 To hecras.Geometry.nNode(r, re)
                   G.Rio(r).Reach(re).RS(sr).XS_xyz = ArmaXYZ(G.Rio(r).Reach(re).RS(sr).LinePoint, G.Rio(r).Reach(re).RS(sr).Stat_Elev)
                   G.Rio(r).Reach(re).RS(sr).XS_pt = ArmaXYZ_PT(G.Rio(r).Reach(re).RS(sr).XS_xyz)
                   If sr > 1 Then
                       G.Rio(r).Reach(re).RS(sr - 1).RS_Polygono = ArmaPoligono(G.Rio(r).Reach(re).RS(sr - 1).XS_pt, G.Rio(r).Reach(re).RS(sr).XS_pt)
                       Dim msg1 As String = ""
                       If G.Rio(r).Reach(re).RS(sr - 1).RS_Polygono.IsComplex(msg1) = True Then
                           Dim nr1 As String = Trim(hecras.Geometry.NodeRS(r, re, sr - 1))
                           Dim nr2 As String = Trim(hecras.Geometry.NodeRS(r, re, sr))
                           errores.Add(mvarRecursos.ErrorSection(nr1, nr2, (sr - 1).ToString))
                       End If
                   End If

               Next
           Next
       Next
       Return G
   End Function


   Private Sub ArmaGeomSecc(Rio As Integer, Reach As Integer, Rs As Integer, G As GeomData)
       G.Rio(Rio).Reach(Reach).RS(Rs).XS_xyz = ArmaXYZ(G.Rio(Rio).Reach(Reach).RS(Rs).LinePoint, G.Rio(Rio).Reach(Reach).RS(Rs).Stat_Elev)
       G.Rio(Rio).Reach(Reach).RS(Rs).XS_pt = ArmaXYZ_PT(G.Rio(Rio).Reach(Reach).RS(Rs).XS_xyz)
   End Sub
   ''' <summary>
   ''' Copies rows 1 to n of an n-by-3 table into points indexed from 1; element 0 is not filled.
   ''' </summary>
   Private Function ArmaXYZ_PT(XYZ As Double(,)) As PointType()
       Dim mvarVertice(UBound(XYZ, 1)) As PointType
       For i = 1 To UBound(XYZ, 1)
           mvarVertice(i) = New PointType
           mvarVertice(i).x = XYZ(i, 0)
           mvarVertice(i).y = XYZ(i, 1)
           mvarVertice(i).z = XYZ(i, 2)
       Next
       Return mvarVertice
   End Function
   ''' <summary>
   ''' Walks the first section forward and then the second one backward, so the outline closes
   ''' across both. For example, with 3 and 4 points, vertices 1 to 3 come from Secc1 and vertices 4
   ''' to 7 are Secc2(4), Secc2(3), Secc2(2) and Secc2(1).
   ''' </summary>
   Private Function ArmaPoligono(Secc1() As PointType, Secc2() As PointType) As Poligono
       Dim np As Integer = UBound(Secc1) + UBound(Secc2)
       Dim rsPol As New Poligono(np)
       For k = 1 To np
           If k <= UBound(Secc1) Then rsPol.SetVertex(k, Secc1(k))
           If k > UBound(Secc1) Then rsPol.SetVertex(k, Secc2(np + 1 - k))
       Next
       Dim inicial As Integer = 0
       Dim final As Integer = 1
       ' Repeats QuitaDuplicados until the vertex count stops changing, because one pass may leave
       ' new neighbouring duplicates.
       Do While inicial <> final
           inicial = rsPol.Nver
           rsPol.QuitaDuplicados()
           final = rsPol.Nver
       Loop
       Return rsPol
   End Function
   Private Function ArmaPoligonos(Secc1() As PointType, Secc2() As PointType) As Poligono()
       Dim nv1 As Integer = UBound(Secc1)
       Dim nv2 As Integer = UBound(Secc2)

       Dim i As Integer
       Dim mx As Double = -10 ^ 20
       Dim im As Integer = 0
       For i = 1 To nv1
           If Secc1(i).z > mx Then
               mx = Secc1(i).z
               im = i
           End If
       Next
       If (im = 1) Or (im = nv1) Then im = nv1 \ 2
       im = nv1 \ 2
       Dim mx2 As Double = -10 ^ 20
       Dim im2 As Integer = 0
       For i = 1 To nv2
           If Secc2(i).z > mx2 Then
               mx2 = mx2
               im2 = i
           End If
       Next
       If (im2 = 1) Or (im2 = nv2) Then im2 = nv2 \ 2
       im2 = nv2 \ 2

       Dim sec1(im) As PointType
       For i = 1 To im
           sec1(i) = New PointType(Secc1(i))
       Next

       Dim sec2(nv1 - im + 1) As PointType
       For i = im To nv1
           sec2(i - im + 1) = New PointType(Secc1(i))
       Next

       Dim sec3(im2) As PointType
       For i = 1 To im2
           sec3(i) = New PointType(Secc2(i))
       Next

       Dim sec4(nv2 - im2 + 1) As PointType
       For i = im2 To nv2
           sec4(i - im2 + 1) = New PointType(Secc2(i))
       Next

       Dim Polos(2) As Poligono
       Polos(1) = ArmaPoligono(sec1, sec3)
       Polos(2) = ArmaPoligono(sec2, sec4)

       Return Polos
   End Function
   ''' <summary>
   ''' Sizes every river, reach and section from the controller's counts, then parses the text file
   ''' in one pass. The current river, reach and section indices carry over between lines, so each
   ''' section's key lines must come before its coordinate blocks. Text fields are assigned straight
   ''' to the Double arrays.
   ''' </summary>
   Private Function LeeGeometria(Nomarch As String) As GeomData
       Dim lector As New StreamReader(Nomarch)
       Dim linea, sublin, reach, rstype As String
       Dim G As GeomData
       Dim campos() As String
       Dim y As Integer
       Dim nsites, ns, nr, re, rs As Integer

       ReDim G.Rio(hecras.Geometry.nRiver)
       'I need to initialize the geometry data variable
       For r = 1 To hecras.Geometry.nRiver
           ReDim G.Rio(r).Reach(hecras.Geometry.nReach(r))
           For rc = 1 To hecras.Geometry.nReach(r)
               ReDim G.Rio(r).Reach(rc).RS(hecras.Geometry.nNode(r, rc))
               For s = 1 To hecras.Geometry.nNode(r, rc)
                   ReDim G.Rio(r).Reach(rc).RS(s).LinePoint(hecras.Geometry.NodeCutLine_nPoints(r, rc, s), 1)
               Next
           Next
       Next

       Do While lector.EndOfStream = False
           linea = lector.ReadLine()
           'Se arma el vector LinePoint:----------------------
           'Aca separo por rio, reach y rs
           If Mid(linea, 1, 12) = "River Reach=" Then 'identifica el RM de la sección
               ' The text after the key holds "river,reach" names, which the controller maps to
               ' indices.
               reach = Mid(linea, 13, linea.Length - 12)
               campos = Split(reach, ",")
               nr = hecras.Geometry.RiverIndex(campos(0))
               re = hecras.Geometry.ReachIndex(nr, campos(1))
           End If
           If Mid(linea, 1, 23) = "Type RM Length L Ch R =" Then 'identifica el RM de la sección
               rstype = Mid(linea, 24, linea.Length - 23)
               campos = Split(rstype, ",")
               ' The second field is the section's RS name, which the controller maps to a node
               ' index.
               rs = hecras.Geometry.NodeIndex(nr, re, campos(1))
           End If
           If Mid(linea, 1, 16) = "XS GIS Cut Line=" Then 'identifica el nombre de la sección
               sublin = Mid(linea, 17, linea.Length - 16)
               nsites = CInt(sublin)
               y = 1
               ' Coordinates come in 16-character columns with at most two XY pairs per line; for
               ' example, 5 points take Ceiling(5/2)=3 lines, and the last line holds one pair.
               For n = 1 To CInt(Math.Ceiling(nsites / 2))
                   linea = lector.ReadLine()
                   Dim strXatt As String = Mid(linea, 1, 16)
                   Dim strYatt As String = Mid(linea, 17, 16)
                   Dim strXatt_2 As String = Mid(linea, 33, 16)
                   Dim strYatt_2 As String = Mid(linea, 49, 16)
                   G.Rio(nr).Reach(re).RS(rs).LinePoint(y, 0) = strXatt
                   G.Rio(nr).Reach(re).RS(rs).LinePoint(y, 1) = strYatt
                   y = y + 1
                   If Trim(strXatt_2) <> "" And Trim(strYatt_2) <> "" Then
                       G.Rio(nr).Reach(re).RS(rs).LinePoint(y, 0) = strXatt_2
                       G.Rio(nr).Reach(re).RS(rs).LinePoint(y, 1) = strYatt_2
                       y = y + 1
                   End If
               Next
           End If
           If Mid(linea, 1, 10) = "#Sta/Elev=" Then 'identifica el número de puntos de estetación
               sublin = Mid(linea, 11, linea.Length - 10)
               ns = CInt(sublin)
               y = 1
               ReDim G.Rio(nr).Reach(re).RS(rs).Stat_Elev(ns, 1)
               ' Pairs come in 8-character columns with at most five station/elevation pairs per
               ' line; for example, 12 pairs take 3 lines, and the last line holds two. Trailing
               ' blank fields are not stored.
               For n = 1 To CInt(Math.Ceiling(ns / 5))
                   linea = lector.ReadLine()
                   Dim word1 As String = Mid(linea, 1, 8)
                   Dim word2 As String = Mid(linea, 9, 8)
                   Dim word3 As String = Mid(linea, 17, 8)
                   Dim word4 As String = Mid(linea, 25, 8)
                   Dim word5 As String = Mid(linea, 33, 8)
                   Dim word6 As String = Mid(linea, 41, 8)
                   Dim word7 As String = Mid(linea, 49, 8)
                   Dim word8 As String = Mid(linea, 57, 8)
                   Dim word9 As String = Mid(linea, 65, 8)
                   Dim word10 As String = Mid(linea, 73, 8)

                   G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 0) = word1
                   G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 1) = word2
                   y = y + 1
                   If Trim(word3) <> "" And Trim(word4) <> "" Then
                       G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 0) = word3
                       G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 1) = word4
                       y = y + 1
                       If Trim(word5) <> "" And Trim(word6) <> "" Then
                           G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 0) = word5
                           G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 1) = word6
                           y = y + 1
                       End If
                       If Trim(word7) <> "" And Trim(word8) <> "" Then
                           G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 0) = word7
                           G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 1) = word8
                           y = y + 1
                       End If
                       If Trim(word9) <> "" And Trim(word10) <> "" Then
                           G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 0) = word9
                           G.Rio(nr).Reach(re).RS(rs).Stat_Elev(y, 1) = word10
                           y = y + 1
                       End If
                   End If
               Next
           End If
       Loop
       lector.Close()
           Return G
   End Function 'Determina los distintos ríos que se tiene en el estado losRios

   ''' <summary>
   ''' Places every station along the cut line to give it plan coordinates. X holds the cumulative
   ''' length at each vertex, and phi, Dirx and Diry hold each segment's absolute angle and signs.
   ''' Each station is then moved from its segment's start vertex by the distance beyond that
   ''' vertex. For example, with a cut line (0,0),(3,4),(9,12), X is 0, 5, 15, and station 7 falls
   ''' on segment 2, 2 units past (3,4): cos 0.6 and sin 0.8 give (4.2, 5.6), and the elevation
   ''' becomes z.
   ''' </summary>
   Private Function ArmaXYZ(XY As Double(,), Z As Double(,)) As Double(,)

       Dim X(UBound(XY, 1)) As Double
       Dim phi(UBound(XY, 1)) As Double
       Dim Dirx(UBound(XY, 1)) As Integer
       Dim Diry(UBound(XY, 1)) As Integer
       Dim Tramo(UBound(Z, 1)) As Integer
       Dim Yactual As Double
       Dim X3(UBound(Z, 1), 2) As Double
       Dim ZZ(UBound(Z, 1)) As Double
       X(1) = 0
       For i = 2 To UBound(XY, 1)
           If i = 2 Then
               X(i) = Sqrt((XY(i, 0) - XY(i - 1, 0)) ^ 2 + (XY(i, 1) - XY(i - 1, 1)) ^ 2)
           Else
               X(i) = Sqrt((XY(i, 0) - XY(i - 1, 0)) ^ 2 + (XY(i, 1) - XY(i - 1, 1)) ^ 2) + X(i - 1)
           End If
           phi(i - 1) = Atan((XY(i, 1) - XY(i - 1, 1)) / (XY(i, 0) - XY(i - 1, 0)))
           phi(i - 1) = Abs(phi(i - 1))
           Dirx(i - 1) = Sign(XY(i, 0) - XY(i - 1, 0))
           Diry(i - 1) = Sign(XY(i, 1) - XY(i - 1, 1))
           ' The last vertex copies the direction of the last segment, so stations past the end of
           ' the line are extended along it.
           If i = UBound(XY, 1) Then
               phi(i) = phi(i - 1)
               Dirx(i) = Dirx(i - 1)
               Diry(i) = Diry(i - 1)
           End If
       Next
       For i = 1 To UBound(Z, 1)
           ZZ(i) = Z(i, 0)
       Next
       Yactual = 1
       For i = 1 To UBound(Z, 1)
           Tramo(i) = IndiceTramo(X, ZZ(i))
           X3(i, 0) = Cos(phi(Tramo(i))) * (Z(i, 0) * Yactual - X(Tramo(i))) * Dirx(Tramo(i)) + XY(Tramo(i), 0)
           X3(i, 1) = Sin(phi(Tramo(i))) * (Z(i, 0) * Yactual - X(Tramo(i))) * Diry(Tramo(i)) + XY(Tramo(i), 1)
           X3(i, 2) = Z(i, 1)
       Next
       Return X3
   End Function 'Dada una distancia sobre la línea (S2), busca el indice i que esta a la derecha de S2, en el que S2 se encuentra entre valores de una matriz
   ''' <summary>
   ''' Expects ascending cumulative distances. Returns i where Valores_X(i) ≤ X ≤ Valores_X(i+1),
   ''' returns n when X is at or past the last value and 1 when X is before the first, so such
   ''' stations are extrapolated along the last or the first segment.
   ''' </summary>
   Private Function IndiceTramo(Valores_X() As Double, X As Double) As Integer
       Dim n As Integer = UBound(Valores_X, 1)
       Dim MenorX, mayorX As Double
       If X >= Valores_X(n) Then
           Return n
       Else
           ' A value on a vertex goes to the earlier segment; for example, with 0, 5, 15 and X=5,
           ' the test at i=1 (0 ≤ 5 ≤ 5) returns 1.
           For i = 1 To n - 1
               If Valores_X(i) = X Then
                   Return i
               Else
                   MenorX = Valores_X(i)
                   mayorX = Valores_X(i + 1)
                   If MenorX <= X And mayorX >= X Then
                       Return i
                   End If
               End If
           Next
       End If
       Return 1
   End Function
   ''' <summary>
   ''' Returns the discharges of Datos(1..n) as strings in a 0-based array; Datos(0) is ignored.
   ''' </summary>
   Private Function GetVector(M() As DatosEscenario) As String()
       Dim valores(UBound(M) - 1) As String
       For i = 1 To UBound(M)
           valores(i - 1) = M(i).Gasto.ToString
       Next
       Return valores
   End Function
   ''' <summary>
   ''' Requests the three output variables for one reach and profile. If any request throws, HEC-RAS
   ''' is cancelled, a message is shown and closed, and G comes back unchanged. Otherwise each
   ''' section receives its water elevation, maximum depth and mean velocity, plus per-point depth
   ''' and velocity points.
   ''' </summary>
   Private Function ArmaTirantes(Rio As Integer, Reach As Integer, Prof As Integer, G As GeomData) As GeomData
       'Extract the wse and vmean
       Dim nvert As Integer
       Try
           hecras.Output_ReachOutput(Rio, Reach, Prof, 2, nvert, Letreros, Distancia, CotaAgua) 'Perfil de tirantes por RS
           hecras.Output_ReachOutput(Rio, Reach, Prof, 4, nvert, Letreros, Distancia, Tirante) 'Perfil de cotas por RS
           hecras.Output_ReachOutput(Rio, Reach, Prof, 23, nvert, Letreros, Distancia, VelMedia) 'Velocidad media
       Catch ex As Exception
           hecras.Compute_Cancel()
           MsgBox(mvarRecursos.ErrorExtractingResults, vbOK + vbCritical, "Error en el sistema")
           CerrarHECRAS()
           Return G
       End Try
       Dim Secc As New PointType
       Dim x As Single
       Dim ConMDA As GeomData = G
       Dim narray As Integer
       For i = 1 To nvert
           ' The controller's arrays run opposite to the geometry indices, so section i reads
           ' element nvert-i+1; for example, with nvert=4, section 1 reads element 4. The water
           ' elevation is narrowed to Single.
           x = CSng(CotaAgua.GetValue(nvert - i + 1))
           G.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).CotaAgua = x
           G.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).TiranteMax = CDbl(Tirante.GetValue(nvert - i + 1))
           G.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia = CDbl(VelMedia.GetValue(nvert - i + 1))
           narray = UBound(G.Rio(Rio).Reach(Reach).RS(i).XS_xyz, 1)
           ReDim ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz(narray, 2)
           Array.Copy(G.Rio(Rio).Reach(Reach).RS(i).XS_xyz, ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz, G.Rio(Rio).Reach(Reach).RS(i).XS_xyz.Length)
           ReDim ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(narray)
           ReDim ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia_Pointype(narray)
           ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).EspejoAguaMD = New PointType
           ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).EspejoAguaMI = New PointType
           For e As Integer = 1 To narray
               Dim cotaS As Single = G.Rio(Rio).Reach(Reach).RS(i).XS_xyz(e, 2)
               ' Depth at a ground point is water elevation minus ground, floored at zero; for
               ' example, water at 102.5 over ground at 101 gives 1.5, and ground at 103 gives 0.
               Dim z As Single = Max(x - cotaS, 0)
               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz(e, 2) = z
               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(e) = New PointType
               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(e).x = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz(e, 0)
               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(e).y = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz(e, 1)
               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(e).Z = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz(e, 2)

               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia_Pointype(e) = New PointType
               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia_Pointype(e).x = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz(e, 0)
               ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia_Pointype(e).y = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_xyz(e, 1)

               ' Wet points carry the section's mean velocity and dry points carry 0, so velocity
               ' grids vanish where depth does.
               If ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(e).Z > 0 Then
                   ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia_Pointype(e).Z = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia
               Else
                   ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).VelMedia_Pointype(e).Z = 0
               End If

               ' EspejoAguaMD takes the first wet point, since it only changes while still equal
               ' to a fresh point. EspejoAguaMI is overwritten at every wet point and ends at the
               ' last one.
               If ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).EspejoAguaMD = Secc And z > 0 Then
                   ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).EspejoAguaMD = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(e)
               End If
               If z > 0 Then
                   ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).EspejoAguaMI = ConMDA.Rio(Rio).Reach(Reach).RS(i).Perfil(Prof).Tirante_PointType(e)
               End If
           Next
       Next
       Return ConMDA
   End Function

   ''' <summary>
   ''' Builds an Nx by Ny grid of zeros over the UTM limits. For each polygon between consecutive
   ''' sections, it scans the nodes of the polygon's bounding box, reaching one row and column past
   ''' the upper index. Nodes inside the polygon get a value interpolated from the two sections'
   ''' depth points. Nodes outside every polygon stay 0, and where polygons overlap, the later one
   ''' wins.
   ''' </summary>
   Private Function CreaMalla(Prof As Integer, G As GeomData) As ModGRN
       Dim DL As BoundingBox = Me.Limites
       Dim Punto As New PointType
       Dim nr As Integer = hecras.Geometry.nRiver
       Dim Malla As New ModGRN(TipoVariable.Float_4, mvarNxAME, mvarNyAME, DL.Xmin, DL.Xmax, DL.Ymin, DL.Ymax, 0)

       For r = 1 To nr
           Dim nre As Integer = hecras.Geometry.nReach(r)
           For rr As Integer = 1 To nre
               Dim ns As Integer = hecras.Geometry.nNode(r, rr)
               For rs = 1 To ns - 1
                   If rs < ns Then
                       Dim pmin As System.Drawing.Point
                       Dim pmaxPol As New PointType
                       Dim pminPol As New PointType
                       ' GetBounds fills its maximum corner first and its minimum corner second.
                       G.Rio(r).Reach(rr).RS(rs).RS_Polygono.GetBounds(pmaxPol, pminPol)
                       Dim mDLpoly As New BoundingBox(pminPol.x, pmaxPol.x, pminPol.y, pmaxPol.y)
                       pmin = Malla.SacaIndices(New PointType(mDLpoly.Xmin, mDLpoly.Ymin), TipoInterpolacion.BiLineal)
                       Dim psup As System.Drawing.Point = Malla.SacaIndices(New PointType(mDLpoly.Xmax, mDLpoly.Ymax), TipoInterpolacion.BiLineal)
                       For j = pmin.Y To psup.Y + 1
                           For i = pmin.X To psup.X + 1
                               Punto = Malla.GetCoordinates(i, j)
                               If G.Rio(r).Reach(rr).RS(rs).RS_Polygono.InsidePol(Punto) = True Then
                                   Dim zinterp As Double = InterpolaSecciones(Punto, G.Rio(r).Reach(rr).RS(rs).Perfil(Prof).Tirante_PointType, G.Rio(r).Reach(rr).RS(rs + 1).Perfil(Prof).Tirante_PointType)
                                   Malla.SetZValue(i, j, zinterp)
                               End If
                           Next
                       Next
                   End If
               Next
           Next
       Next
       Return Malla
   End Function 'crea una malla de alturas de tirantes para cada RS
   ''' <summary>
   ''' Same scan as CreaMalla, but it interpolates the per-point mean velocities, which are zero on
   ''' dry points.
   ''' </summary>
   Private Function CreaMallaVelMedia(Prof As Integer, G As GeomData) As ModGRN
       Dim DL As BoundingBox = Me.Limites
       Dim Punto As New PointType
       Dim nr As Integer = hecras.Geometry.nRiver
       Dim Malla As New ModGRN(TipoVariable.Float_4, mvarNxAME, mvarNyAME, DL.Xmin, DL.Xmax, DL.Ymin, DL.Ymax, 0)

       For r = 1 To nr
           Dim nre As Integer = hecras.Geometry.nReach(r)
           For rr As Integer = 1 To nre
               Dim ns As Integer = hecras.Geometry.nNode(r, rr)
               For rs = 1 To ns - 1
                   If rs < ns Then
                       Dim pmin As System.Drawing.Point
                       Dim pmaxPol As New PointType
                       Dim pminPol As New PointType
                       G.Rio(r).Reach(rr).RS(rs).RS_Polygono.GetBounds(pmaxPol, pminPol)
                       Dim mDLpoly As New BoundingBox(pminPol.x, pmaxPol.x, pminPol.y, pmaxPol.y)
                       pmin = Malla.SacaIndices(New PointType(mDLpoly.Xmin, mDLpoly.Ymin), TipoInterpolacion.BiLineal)
                       Dim psup As System.Drawing.Point = Malla.SacaIndices(New PointType(mDLpoly.Xmax, mDLpoly.Ymax), TipoInterpolacion.BiLineal)
                       For j = pmin.Y To psup.Y + 1
                           For i = pmin.X To psup.X + 1
                               Punto = Malla.GetCoordinates(i, j)
                               If G.Rio(r).Reach(rr).RS(rs).RS_Polygono.InsidePol(Punto) = True Then
                                   Dim zinterp As Double = InterpolaSecciones(Punto, G.Rio(r).Reach(rr).RS(rs).Perfil(Prof).VelMedia_Pointype, G.Rio(r).Reach(rr).RS(rs + 1).Perfil(Prof).VelMedia_Pointype)
                                   Malla.SetZValue(i, j, zinterp)
                               End If
                           Next
                       Next
                   End If
               Next
           Next
       Next
       Return Malla
   End Function
   ''' <summary>
   ''' Takes the minimum and maximum XY over all cut-line points, not the station points, so the
   ''' grid covers the drawn cut lines. The ±10^20 starting values would stay in place, giving an
   ''' inverted box, if no cut-line point existed.
   ''' </summary>
   Private Sub CalculaLimites()
       If mvarInicializada = False Then Exit Sub
       Dim X, Y, xmx, ymx As Double
       X = 10 ^ 20
       Y = 10 ^ 20
       xmx = -10 ^ 20
       ymx = -10 ^ 20
       For r = 1 To hecras.Geometry.nRiver
           For re = 1 To hecras.Geometry.nReach(r)
               For rs = 1 To hecras.Geometry.nNode(r, re)
                   For k = 1 To hecras.SteadyFlow_nProfile
                       For n = 1 To hecras.Geometry.NodeCutLine_nPoints(r, re, rs)
                           X = Min(mvarGeometria.Rio(r).Reach(re).RS(rs).LinePoint(n, 0), X)
                           Y = Min(mvarGeometria.Rio(r).Reach(re).RS(rs).LinePoint(n, 1), Y)
                           xmx = Max(mvarGeometria.Rio(r).Reach(re).RS(rs).LinePoint(n, 0), xmx)
                           ymx = Max(mvarGeometria.Rio(r).Reach(re).RS(rs).LinePoint(n, 1), ymx)
                       Next
                   Next
               Next
           Next
       Next
       mvarLimites = New BoundingBox(X, xmx, Y, ymx)
   End Sub 'Calcula los límites de la geometría para armar la malla
   ''' <summary>
   ''' Takes the nearest point on each section and weights each section by the distance to the
   ''' other, so the nearer section dominates. For example, dis1=1 and dis2=3 give 0.75·z1 +
   ''' 0.25·z2. A point lying on both sections makes sdist zero and the weights NaN.
   ''' </summary>
   Private Function InterpolaSecciones(Punto As PointType, Secc1 As PointType(), Secc2 As PointType()) As Double
       'Busca el punto más cercano a cada secciópn
       Dim pt1 As PointType = PuntoMasCercano(Punto, Secc1)
       Dim pt2 As PointType = PuntoMasCercano(Punto, Secc2)
       Dim dis1 As Double = (pt1 - Punto).DistanceXY
       Dim dis2 As Double = (pt2 - Punto).DistanceXY
       Dim sdist As Double = dis1 + dis2
       Dim w2 As Double = dis2 / sdist
       Dim w1 As Double = dis1 / sdist
       Return w2 * pt1.z + w1 * pt2.z 'interpola la cota del tirante
   End Function
   ''' <summary>
   ''' Checks each segment of the section polyline and keeps the strictly nearest one, so on a tie
   ''' the first segment wins. The z value is interpolated linearly along that segment; for example,
   ''' a foot point 1 from vertex 1 and 3 from vertex 2 gets 0.75·z1 + 0.25·z2. With fewer than two
   ''' vertices, a default point is returned.
   ''' </summary>
   Private Function PuntoMasCercano(Sitio As PointType, Seccion As PointType()) As PointType
       'Busca el punto más cercano a una sección
       Dim distmin As Double = 10 ^ 20
       Dim nv As Integer
       Dim puntomin As PointType = New PointType
       nv = UBound(Seccion)
       For v = 1 To nv - 1
           Dim Seg As New Segmento(Seccion(v), Seccion(v + 1))
           Dim pmin As New PointType
           Dim d As Double = Seg.MinDistToSite(Sitio, pmin)
           If d < distmin Then
               distmin = d
               Dim disA As Double = (Seg.Vertice(1) - pmin).DistanceXY
               Dim disb As Double = (Seg.Vertice(2) - pmin).DistanceXY
               Dim distotal As Double = disA + disb
               Dim wb As Double = disb / distotal
               Dim wa As Double = disA / distotal
               puntomin.z = wb * Seg.Vertice(1).z + wa * Seg.Vertice(2).z
               puntomin.x = pmin.x
               puntomin.y = pmin.y
           End If
       Next
       Return puntomin
   End Function
   ''' <summary>
   ''' The first grid index is the intensity (1 depth, 2 velocity), and the second holds the mean
   ''' and standard deviation grids named in the comments. The deviation is |CoefVar × mean|; for
   ''' example, CoefVar 0.3 and 2 m of depth give 0.6. The loop uses the depth grid's size for both
   ''' intensities.
   ''' </summary>
   Private Function ArmaEscenario2(NameScen As String, Frecuencia As Double, GridTirante As ModGRN, GridVelMedia As ModGRN, CoefVar As Single) As EscenarioNormal
       Dim Escenario As EscenarioNormal
       Dim HGTirante As GridHeader = GridTirante.MyGridHeader
       Dim HGVelMedia As GridHeader = GridVelMedia.MyGridHeader
       Escenario = New EscenarioNormal(2, 2, Frecuencia, NameScen)

       Escenario.mvarGrids(1, 1) = New ModGRN(TipoVariable.Float_4, HGTirante)                     'Alturas medias
       Escenario.mvarGrids(1, 2) = New ModGRN(TipoVariable.Float_4, HGTirante)                     'Desviación estándar
       Escenario.mvarGrids(2, 1) = New ModGRN(TipoVariable.Float_4, HGVelMedia)                     'Alturas medias
       Escenario.mvarGrids(2, 2) = New ModGRN(TipoVariable.Float_4, HGVelMedia)                     'Desviación estándar

       For Y = 1 To GridTirante.Ny
           For X = 1 To GridTirante.Nx
               Dim tirante As Double = GridTirante.GetZ(X, Y)
               Escenario.mvarGrids(1, 1).SetZValue(X, Y, CSng(tirante))
               Escenario.mvarGrids(1, 2).SetZValue(X, Y, CSng(Abs(CoefVar * tirante)))
               Dim velmedia As Double = GridVelMedia.GetZ(X, Y)
               Escenario.mvarGrids(2, 1).SetZValue(X, Y, CSng(velmedia))
               Escenario.mvarGrids(2, 2).SetZValue(X, Y, CSng(Abs(CoefVar * velmedia)))
           Next
       Next
       Return Escenario
   End Function
   ''' <summary>
   ''' Single-intensity form of ArmaEscenario2: slot (1,1) holds the grid value and slot (1,2) holds
   ''' |CoefVar × value|, stored as Single.
   ''' </summary>
   Private Function ArmaEscenario1(NameScen As String, Frecuencia As Double, Grid As ModGRN, CoefVar As Single) As EscenarioNormal
       Dim Escenario As EscenarioNormal
       Dim HGTirante As GridHeader = Grid.MyGridHeader
       Escenario = New EscenarioNormal(1, 2, Frecuencia, NameScen)

       Escenario.mvarGrids(1, 1) = New ModGRN(TipoVariable.Float_4, HGTirante)                     'Alturas medias
       Escenario.mvarGrids(1, 2) = New ModGRN(TipoVariable.Float_4, HGTirante)                     'Desviación estándar

       For Y = 1 To Grid.Ny
           For X = 1 To Grid.Nx
               Dim tirante As Double = Grid.GetZ(X, Y)
               Escenario.mvarGrids(1, 1).SetZValue(X, Y, CSng(tirante))
               Escenario.mvarGrids(1, 2).SetZValue(X, Y, CSng(Abs(CoefVar * tirante)))
           Next
       Next
       Return Escenario
   End Function
   ''' <summary>
   ''' Converts the lower and upper corners separately and replaces G's header with them, keeping
   ''' Nx, Ny, Zlo and Zhi. G itself is changed and returned.
   ''' </summary>
   Private Function GRN_UTMaGeo(G As ModGRN) As ModGRN
       Dim UTMxy, UTMxy2 As New PointType
       Dim base As New PointType
       base.x = G.Xlo
       base.y = G.Ylo
       UTMxy = TransformaUTM(base) 'base
       base.x = G.Xhi
       base.y = G.Yhi
       UTMxy2 = TransformaUTM(base) 'H1
       G.SetGridHeader(New GridHeader(G.Nx, G.Ny, UTMxy.x, UTMxy2.x, UTMxy.y, UTMxy2.y, G.Zlo, G.Zhi))
       Return G
   End Function
   ''' <summary>
   ''' Returns longitude in x, already in degrees, and latitude in y, converted here from radians; z
   ''' is passed through.
   ''' </summary>
   Private Function TransformaUTM(XY As PointType) As PointType
       Dim Data As DatosElipsoide = DatumData(mvarNombreDatum)
       Dim vec As Double() = CalculaParamConversion(XY, Data)
       Dim mypoint As New PointType
       mypoint.x = vec(0)
       mypoint.y = vec(1) * (180 / PI)
       mypoint.z = XY.z
       Return mypoint
   End Function
   ''' <summary>
   ''' Sets the semi-axes a and b by ellipsoid name and derives the first eccentricity (over a), the
   ''' second eccentricity (over b) and c = a²/b. A name that matches no case leaves a and b at
   ''' zero, so the derived terms come out as NaN.
   ''' </summary>
   Private Function DatumData(Datum As String) As DatosElipsoide
       Dim x As DatosElipsoide
       Select Case Trim(Datum)
           Case "Airy,1830"
               x.a = 6377563.396
               x.b = 6356256.91
           Case "Airy Modificado,1965", "Airy Modified,1965"
               x.a = 6377340.189
               x.b = 6356034.4479
           Case "Bessel,1841"
               x.a = 6377397.155
               x.b = 6356078.96284
           Case "Clarke,1866"
               x.a = 6378206.4
               x.b = 6356583.8
           Case "Clarke,1880"
               x.a = 6378249.145
               x.b = 6356514.86955
           Case "Fischer,1960"
               x.a = 6378166.0
               x.b = 6356784.28
           Case "Fischer,1968"
               x.a = 6378150.0
               x.b = 6356768.33
           Case "GRS80"
               x.a = 6378137.0
               x.b = 6356752.31414
           Case "Hayford,1909"
               x.a = 6378388.0
               x.b = 6356911.94613
           Case "Helmert,1906"
               x.a = 6378200.0
               x.b = 6356818.17
           Case "Hough,1960"
               x.a = 6378270.0
               x.b = 6356794.343479
           Case "Internacional,1909", "International,1909"
               x.a = 6378388
               x.b = 6356911.94613
           Case "Internacional,1924", "International,1924"
               x.a = 6378388
               x.b = 6356911.94613
           Case "Krasovsky,1940"
               x.a = 6378245.0
               x.b = 6356863.0188
           Case "Mercury,1960"
               x.a = 6378166.0
               x.b = 6356784.283666
           Case "Mercury Modificado,1968", "Mercury Modified,1968"
               x.a = 6378150.0
               x.b = 6356768.337303
           Case "Nuevo Internacional,1967", "New International,1967"
               x.a = 6378157.5
               x.b = 6356772.2
           Case "Sudamericano,1969", "Southamerican,1969"
               x.a = 6378160
               x.b = 6356774.72
           Case "Walbeck,1817"
               x.a = 6376896.0
               x.b = 6355834.8467
           Case "WGS66"
               x.a = 6378145.0
               x.b = 6356759.769356
           Case "WGS72"
               x.a = 6378135.0
               x.b = 6356750.519915
           Case "WGS84"
               x.a = 6378137.0
               x.b = 6356752.314245
       End Select
       x.e1 = Sqrt(x.a ^ 2 - x.b ^ 2) / x.a
       x.e2 = Sqrt(x.a ^ 2 - x.b ^ 2) / x.b
       x.c = x.a ^ 2 / x.b
       Return x
   End Function
   ''' <summary>
   ''' Inverse UTM by series expansion, with 0.9996 as the UTM scale factor. The 500000 m false
   ''' easting is removed, and so is the 10000000 m false northing in the south. The central
   ''' meridian is 6·zone − 183; for example, zone 14 gives −99°. A point at easting 500000 gives a
   ''' = 0, so xi and deltalambda are 0 and the longitude is exactly the central meridian. Latitude
   ''' is returned in radians.
   ''' </summary>
   Private Function CalculaParamConversion(XY As PointType, Datum As DatosElipsoide) As Double()
       Dim y As Double = XY.y
       If mvarHemisferio = "Sur" Or mvarHemisferio = "South" Then y = y - 10000000
       Dim x As Double = XY.x - 500000
       Dim Lambda0 As Double = 6 * mvarZonaUTM - 183
       Dim bb As Parametros
       bb.fi = y / 6363651.2449104
       bb.nu = 0.9996 * Datum.c / ((1 + (Datum.e2 ^ 2) * ((Cos(bb.fi)) ^ 2)) ^ 0.5)
       bb.a = x / bb.nu
       bb.A1 = Sin(2 * bb.fi)
       bb.A2 = bb.A1 * (Cos(bb.fi)) ^ 2
       bb.J2 = bb.fi + bb.A1 / 2
       bb.J4 = (3 * bb.J2 + bb.A2) / 4
       bb.J6 = (5 * bb.J4 + bb.A2 * (Cos(bb.fi)) ^ 2) / 3
       bb.alfa = 3 / 4 * (Datum.e2 ^ 2)
       bb.beta = 5 / 3 * (bb.alfa ^ 2)
       bb.gama = 35 / 27 * (bb.alfa ^ 3)
       bb.Bfi = 0.9996 * Datum.c * (bb.fi - bb.alfa * bb.J2 + bb.beta * bb.J4 - bb.gama * bb.J6)
       bb.b = (y - bb.Bfi) / bb.nu
       bb.zeta = ((Datum.e2 ^ 2) * bb.a ^ 2) / 2 * (Cos(bb.fi)) ^ 2
       bb.xi = bb.a * (1 - bb.zeta / 3)
       bb.eta = bb.b * (1 - bb.zeta) + bb.fi
       bb.SenHxi = (E ^ bb.xi - E ^ (-bb.xi)) / 2
       bb.deltalambda = Atan(bb.SenHxi / Cos(bb.eta))
       bb.tau = Atan(Cos(bb.deltalambda) * Tan(bb.eta))
       bb.lambda = bb.deltalambda * (180 / PI) + Lambda0
       bb.fi_final = bb.fi + (1 + (Datum.e2 ^ 2) * Cos(bb.fi) ^ 2 - 3 / 2 * (Datum.e2 ^ 2) * Sin(bb.fi) _
       * Cos(bb.fi) * (bb.tau - bb.fi)) * (bb.tau - bb.fi)
       Dim resultado(1) As Double
       resultado(0) = bb.lambda
       resultado(1) = bb.fi_final
       Return resultado
   End Function 'obtiene la Logitud y la Latitud a partir de las coordendas UTM
   ''' <summary>
   ''' Packs the values into lines of up to ten right-aligned 8-character fields; for example, 12
   ''' values give 2 lines, and the second line has 2 fields. Entries are changed in place in the
   ''' caller's array: over-long ones are cut to 8 characters, and "0" or non-numeric ones become
   ''' "0.000001".
   ''' </summary>
   Private Function FormatProfilesNames(D() As String) As String()
       Dim NumPerfiles As Integer = Math.Ceiling(D.Count / 10)
       Dim Formats(NumPerfiles - 1) As String
       Dim n As Integer = 0
       For f = 0 To NumPerfiles - 1
           Formats(f) = ""
           For i = 1 To 10
               If n > UBound(D) Then Exit For
               If D(n).Length > 8 Then D(n) = Left(Trim(D(n)), 8)
               If Trim(D(n)) = "0" Or IsNumeric(Trim(D(n))) = False Then D(n) = "0.000001"
               Formats(f) = (Formats(f) & D(n).PadLeft(8))
               n = n + 1
           Next
       Next
       Return Formats
   End Function
   ''' <summary>
   ''' Returns a 2x2 grid of zeros spanning lim, with Zlo and Zhi at 0, for profiles whose discharge
   ''' is not positive.
   ''' </summary>
   Private Function CreaGRDCero(lim As BoundingBox) As ModGRN
       Dim H As New GridHeader(2, 2, lim.Xmin, lim.Xmax, lim.Ymin, lim.Ymax, 0, 0)
       Dim g As New ModGRN(TipoVariable.Float_4, H)
       For y = 1 To 2
           For x = 1 To 2
               g.SetZValue(x, y, 0)
           Next
       Next
       Return g
   End Function
   Private Sub ImprimeSeccionesUTM(NomArch As String)
       Dim Escritor As New StreamWriter(NomArch, False)

       For Rios = 1 To UBound(mvarGeometria.Rio)
           For ReaC = 1 To UBound(mvarGeometria.Rio(Rios).Reach)
               Escritor.WriteLine(UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS).ToString)
               For Secc = 1 To UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS)
                   Escritor.WriteLine(UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt))
                   For Pun = 1 To UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt)
                       Escritor.WriteLine(mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt(Pun).x.ToString & "," & mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt(Pun).y.ToString & "," & mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt(Pun).Z.ToString)
                   Next
               Next
           Next
       Next
       Escritor.Close()
   End Sub
   Private Sub ImprimeSecciones(NomArch As String)
       Dim Escritor As New StreamWriter(NomArch, False)
       Dim Punto As New PointType
       For Rios = 1 To UBound(mvarGeometria.Rio)
           For ReaC = 1 To UBound(mvarGeometria.Rio(Rios).Reach)
               Escritor.WriteLine(UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS).ToString)
               For Secc = 1 To UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS)
                   Escritor.WriteLine(UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt))
                   For Pun = 1 To UBound(mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt)
                       Punto = TransformaUTM(mvarGeometria.Rio(Rios).Reach(ReaC).RS(Secc).XS_pt(Pun))
                       Escritor.WriteLine(Punto.x.ToString & "," & Punto.y.ToString & "," & Punto.z.ToString)
                   Next
               Next
           Next
       Next
       Escritor.Close()
   End Sub
End Class

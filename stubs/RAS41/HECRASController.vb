' Stand-in for RAS41.HECRASController, the controller of the HEC-RAS host program, which is not
' rebuilt here. It has only the members WELTEZO.HECRAS.CtrlHecRas calls. It works from the
' project's own text files: the .prj (title, current plan), the plan (its geometry and flow
' files), the geometry (rivers, reaches, cross sections with cut lines and station/elevation
' points) and the steady flow (profiles and their flows at each location). In place of the
' hydraulic run, Compute_CurrentPlan applies a plain rule to each cross section (see there).
Namespace RAS41

    Public Class HECRASController
        Private mvarTitle As String = ""
        Private mvarProject As String = ""
        Private mvarGeom As String = ""
        Private mvarPlan As String = ""
        Private mvarFlow As String = ""
        Private mvarGeometry As New HECRASGeometry
        ''' <summary>
        ''' Number of profiles of the flow file, read when the project is opened.
        ''' </summary>
        Private mvarNumProfiles As Integer
        ''' <summary>
        ''' Results of the last run by (river, reach, profile): for each node, water surface
        ''' elevation, maximum depth and mean velocity.
        ''' </summary>
        Private mvarResults As New Dictionary(Of String, Double(,))

        Public Sub Project_Open(ByVal projectFile As String)
            Dim baseName As String = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(projectFile)), Path.GetFileNameWithoutExtension(projectFile))
            Dim prj = Campos(projectFile)
            mvarProject = Path.GetFullPath(projectFile)
            mvarTitle = Campo(prj, "Proj Title")
            mvarPlan = Archivo(baseName, Campo(prj, "Current Plan"))
            Dim plan = If(mvarPlan = "", New Dictionary(Of String, String), Campos(mvarPlan))
            mvarGeom = Archivo(baseName, Campo(plan, "Geom File"))
            mvarFlow = Archivo(baseName, Campo(plan, "Flow File"))
            mvarGeometry = If(mvarGeom = "", New HECRASGeometry, New HECRASGeometry(mvarGeom))
            mvarNumProfiles = If(mvarFlow = "", 0, CInt(Val(Campo(Campos(mvarFlow), "Number of Profiles"))))
            mvarResults.Clear()
        End Sub

        Private Shared Function Campos(ByVal fileName As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)
            For Each linea In File.ReadAllLines(fileName)
                Dim k As Integer = linea.IndexOf("="c)
                If k > 0 AndAlso Not d.ContainsKey(linea.Substring(0, k).Trim()) Then d.Add(linea.Substring(0, k).Trim(), linea.Substring(k + 1).Trim())
            Next
            Return d
        End Function

        Private Shared Function Campo(ByVal d As Dictionary(Of String, String), ByVal key As String) As String
            Return If(d.ContainsKey(key), d(key), "")
        End Function

        ''' <summary>
        ''' The project file with extension ext, "" when ext is empty or the file is missing.
        ''' </summary>
        Private Shared Function Archivo(ByVal baseName As String, ByVal ext As String) As String
            If ext = "" OrElse Not File.Exists(baseName & "." & ext) Then Return ""
            Return baseName & "." & ext
        End Function

        Public Sub ShowRas()
        End Sub
        Public Sub Compute_Cancel()
        End Sub
        Public Sub Compute_HideComputationWindow()
        End Sub

        Public ReadOnly Property CurrentProjectTitle() As String
            Get
                Return mvarTitle
            End Get
        End Property
        Public ReadOnly Property CurrentProjectFile() As String
            Get
                Return mvarProject
            End Get
        End Property
        Public ReadOnly Property CurrentGeomFile() As String
            Get
                Return mvarGeom
            End Get
        End Property
        Public ReadOnly Property CurrentPlanFile() As String
            Get
                Return mvarPlan
            End Get
        End Property
        Public ReadOnly Property CurrentSteadyFile() As String
            Get
                Return mvarFlow
            End Get
        End Property
        Public ReadOnly Property Geometry() As HECRASGeometry
            Get
                Return mvarGeometry
            End Get
        End Property

        Public ReadOnly Property SteadyFlow_nProfile() As Integer
            Get
                Return mvarNumProfiles
            End Get
        End Property

        Public Sub Geometry_GetRivers(ByRef nRiver As Integer, ByRef riverNames As Array)
            nRiver = mvarGeometry.nRiver
            riverNames = (New String() {""}).Concat(mvarGeometry.Rivers.Select(Function(r) r.Name)).ToArray()
        End Sub

        Public Sub Geometry_GetReaches(ByVal riv As Integer, ByRef nReach As Integer, ByRef reachNames As Array)
            nReach = mvarGeometry.nReach(riv)
            reachNames = (New String() {""}).Concat(mvarGeometry.Rivers(riv - 1).Reaches.Select(Function(r) r.Name)).ToArray()
        End Sub

        Public Sub Geometry_GetNodes(ByVal riv As Integer, ByVal rch As Integer, ByRef nRS As Integer, ByRef rsNames As Array, ByRef nodeTypes As Array)
            Dim nodos = mvarGeometry.Rivers(riv - 1).Reaches(rch - 1).Nodes
            nRS = nodos.Count
            rsNames = (New String() {""}).Concat(nodos.Select(Function(n) n.RS)).ToArray()
            nodeTypes = (New String() {""}).Concat(nodos.Select(Function(n) "")).ToArray()
        End Sub

        ''' <summary>
        ''' Stands in for the hydraulic run of the current plan. For each cross section and
        ''' profile, with Q the profile's flow at the section (the flow given at the last flow
        ''' location at or upstream of it), W the section's width (last station minus first) and
        ''' the lowest bed point zmin: maximum depth D = (Q / W)^0.6, water surface zmin + D, and
        ''' mean velocity Q / A, A the wet area under that surface. Returns False with messages
        ''' when the flow file gives no profiles or a flow that is not positive.
        ''' </summary>
        Public Function Compute_CurrentPlan(ByRef nmsg As Integer, ByRef msg As Array) As Boolean
            Dim errores As New List(Of String)
            Dim flujos As Dictionary(Of String, Double()) = LeeFlujos()
            Dim np As Integer = SteadyFlow_nProfile
            If np <= 0 Or flujos.Count = 0 Then errores.Add("The steady flow file gives no profiles")
            For Each q In flujos.Values
                If q.Length < np OrElse q.Take(np).Any(Function(v) Not v > 0) Then errores.Add("The steady flow file gives a flow that is not positive")
            Next
            mvarResults.Clear()
            If errores.Count = 0 Then
                For r = 1 To mvarGeometry.nRiver
                    Dim rio = mvarGeometry.Rivers(r - 1)
                    For re = 1 To rio.Reaches.Count
                        Dim tramo = rio.Reaches(re - 1)
                        ' Flows of each node: those of the last location at or upstream of it.
                        Dim q() As Double = flujos.Where(Function(f) f.Key.StartsWith(rio.Name & "," & tramo.Name & ",")).Select(Function(f) f.Value).DefaultIfEmpty(flujos.Values.First()).First()
                        Dim qNodo(tramo.Nodes.Count - 1)() As Double
                        For i = 0 To tramo.Nodes.Count - 1
                            Dim lugar = rio.Name & "," & tramo.Name & "," & tramo.Nodes(i).RS
                            If flujos.ContainsKey(lugar) Then q = flujos(lugar)
                            qNodo(i) = q
                        Next
                        For p = 1 To np
                            Dim res(tramo.Nodes.Count, 2) As Double
                            For i = 1 To tramo.Nodes.Count
                                Dim nodo = tramo.Nodes(i - 1)
                                q = qNodo(i - 1)
                                Dim est = nodo.Stations, z = nodo.Elevations
                                Dim zmin As Double = z.Min()
                                Dim d As Double = (q(p - 1) / (est.Last() - est.First())) ^ 0.6
                                Dim area As Double = 0
                                For k = 1 To est.Length - 1
                                    Dim h0 As Double = zmin + d - z(k - 1), h1 As Double = zmin + d - z(k)
                                    ' A segment with one end dry adds only its wet triangle.
                                    If h0 >= 0 And h1 >= 0 Then
                                        area += (est(k) - est(k - 1)) * (h0 + h1) / 2
                                    ElseIf h0 > 0 Or h1 > 0 Then
                                        area += (est(k) - est(k - 1)) * Math.Max(h0, h1) ^ 2 / (2 * Math.Abs(h0 - h1))
                                    End If
                                Next
                                res(i, 0) = zmin + d
                                res(i, 1) = d
                                res(i, 2) = q(p - 1) / area
                            Next
                            mvarResults(r & "," & re & "," & p) = res
                        Next
                    Next
                Next
            End If
            nmsg = errores.Count
            msg = errores.ToArray()
            Return errores.Count = 0
        End Function

        ''' <summary>
        ''' Flows by "river,reach,RS" location: the rows of 8-character values after each
        ''' "River Rch &amp; RM=" line.
        ''' </summary>
        Private Function LeeFlujos() As Dictionary(Of String, Double())
            Dim flujos As New Dictionary(Of String, Double())
            If mvarFlow = "" Then Return flujos
            Dim lineas = File.ReadAllLines(mvarFlow)
            For k = 0 To lineas.Length - 1
                If Not lineas(k).StartsWith("River Rch & RM=") Then Continue For
                Dim lugar = lineas(k).Substring(15).Split(","c).Select(Function(s) s.Trim()).ToArray()
                Dim valores As New List(Of Double)
                Dim m As Integer = k + 1
                While m < lineas.Length AndAlso (lineas(m).StartsWith(" ") Or (lineas(m) <> "" AndAlso Char.IsDigit(lineas(m)(0))))
                    valores.AddRange(HECRASGeometry.Columnas(lineas(m), 8))
                    m += 1
                End While
                flujos(String.Join(",", lugar)) = valores.ToArray()
            Next
            Return flujos
        End Function

        ''' <summary>
        ''' Variable 2 (water surface elevation), 4 (maximum depth) or 23 (mean velocity) of the
        ''' last run for the nodes of a reach, as arrays from index 1 where element n - i + 1
        ''' belongs to node i.
        ''' </summary>
        Public Sub Output_ReachOutput(ByVal riv As Integer, ByVal rch As Integer, ByVal prof As Integer, ByVal nVar As Integer,
                                      ByRef nRS As Integer, ByRef rsNames As Array, ByRef channelDist As Array, ByRef value As Array)
            Dim res As Double(,) = Nothing
            If Not mvarResults.TryGetValue(riv & "," & rch & "," & prof, res) Then Throw New InvalidOperationException("No results for this reach and profile")
            Dim columna As Integer = Array.IndexOf({2, 4, 23}, nVar)
            If columna < 0 Then Throw New ArgumentException("Variable not available: " & nVar)
            Dim nodos = mvarGeometry.Rivers(riv - 1).Reaches(rch - 1).Nodes
            nRS = nodos.Count
            Dim nombres(nRS) As String, distancias(nRS) As Double, valores(nRS) As Double
            For i = 1 To nRS
                nombres(nRS - i + 1) = nodos(i - 1).RS
                valores(nRS - i + 1) = res(i, columna)
            Next
            rsNames = nombres
            channelDist = distancias
            value = valores
        End Sub
    End Class
End Namespace

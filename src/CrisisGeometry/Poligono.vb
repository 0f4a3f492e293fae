Option Strict On
Option Explicit On

Imports System.Drawing

<Serializable(), CLSCompliant(True)> Partial Public Class Poligono
    Private mvarNombrePol As String
    Private mvarAtributo As Integer
    ''' <summary>
    ''' Vertices are 1-based and slot 0 is never read as a vertex, so Nver equals UBound. The first
    ''' vertex is not repeated at the end; every loop closes the outline by wrapping from Nver back
    ''' to 1.
    ''' </summary>
    Private mvarVertice() As PointType

    ''' <summary>
    ''' Clipper works on integers. Each axis of the shared bounding box is stretched to span
    ''' ClipperScale units, so one unit equals Ancho/1e8 in X and Alto/1e8 in Y.
    ''' </summary>
    Private Shared ClipperScale As Long = 100000000

    ''' <summary>
    '''creates a polygon with given number of vertices
    ''' </summary>
    Public Sub New(ByVal NumVertices As Integer)
        mvarNombrePol = ""
        mvarAtributo = 0
        ' This allocates slots 0..NumVertices, so New Poligono(0) is an empty polygon with Nver 0.
        ReDim mvarVertice(NumVertices)
        For k = 0 To NumVertices
            mvarVertice(k) = New PointType
        Next
    End Sub
    Public Sub New(ByVal originalPol As Poligono)
        Me.IgualaCon(originalPol)
    End Sub
    Public Sub Clear()
        mvarNombrePol = ""
        mvarAtributo = 0
        ' After Clear, Nver is 0 and slot 0 holds Nothing.
        ReDim mvarVertice(0)
    End Sub

    ''' <summary>
    ''' Returns the polygon vertex in given index
    ''' </summary>
    ''' <param name="index">Vertex number</param>
    Default Public ReadOnly Property Vertice(
            ByVal index As Integer) As PointType
        Get
            ' Indices outside 1..Nver return Nothing instead of throwing.
            If index > 0 And index <= Me.Nver Then
                Return mvarVertice(index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of vertices in this polygons.
    ''' It does not include the repetition of the initial point
    ''' at the end of the set of vertices
    ''' </summary>
    Public ReadOnly Property Nver() As Integer
        Get
            If mvarVertice Is Nothing Then Return 0
            Return UBound(mvarVertice)
        End Get
    End Property

    ''' <summary>
    ''' Returns the name of the polygon
    ''' </summary>
    Public ReadOnly Property NombrePol() As String
        Get
            NombrePol = mvarNombrePol
        End Get
    End Property

    ''' <summary>
    ''' Returns the attribute of the polygon
    ''' </summary>
    Public ReadOnly Property Atributo() As Integer
        Get
            Atributo = mvarAtributo
        End Get
    End Property

    ''' <summary>
    ''' Returns the centroid (center of gravity, barycenter) of the polygon
    ''' </summary>
    Public ReadOnly Property Centroide() As PointType
        Get
            Dim k, Nver, b As Integer
            Dim cruz, a, cx, cy, c0, d0, Sum1, Sum2 As Double
            Dim infe(), supe() As Double
            Nver = Me.Nver
            ReDim infe(Nver)
            ReDim supe(Nver)
            For k = 1 To Nver
                ' Coordinates are taken relative to vertex 1 to limit rounding error when the
                ' coordinates are large. Vertex 1 is added back at the end.
                infe(k) = mvarVertice(k).x - mvarVertice(1).x
                supe(k) = mvarVertice(k).y - mvarVertice(1).y
            Next k
            a = 0
            Sum1 = 0
            Sum2 = 0
            For k = 1 To Nver
                b = k + 1
                If (b > Nver) Then b = 1
                c0 = infe(k)
                d0 = supe(k)
                cx = infe(b)
                cy = supe(b)
                cruz = c0 * cy - cx * d0   '(infe(K) * supe(b) - infe(b) * supe(K))
                ' This trapezoid sum equals twice the signed area and has the same sign as the
                ' cruz sum. Reversing the vertex order flips both, so the centroid does not depend
                ' on orientation.
                a += (cy - d0) * (cx + c0) / 2
                Sum1 += (c0 + cx) * cruz
                Sum2 += (d0 + cy) * cruz
            Next
            ' A zero-area outline, or one with no vertices, has no centroid, so Nothing is
            ' returned and callers must test for it.
            If a = 0 Then Return Nothing

            Centroide = New PointType()
            ' Example: for the square (0,0),(2,0),(2,2),(0,2), a = 4 and Sum1 = Sum2 = 24, so
            ' 24/4/6 = 1 and the centroid is (1,1).
            Centroide.x = (Sum1 / a / 6) + mvarVertice(1).x
            Centroide.y = (Sum2 / a / 6) + mvarVertice(1).y
            ' Only X and Y enter the formula, so the result always lies in the XY plane.
            Centroide.z = 0
        End Get
    End Property

    ''' <summary>
    ''' Returns the area of the bounding box of the polygon seen in XY-plane
    ''' </summary>
    Public Function AreaXYOfBounds() As Double
        Dim Pmin As New PointType
        Dim Pmax As New PointType
        GetBounds(Pmax, Pmin, True)
        Return System.Math.Abs((Pmin.x - Pmax.x) * (Pmin.y - Pmax.y))
    End Function
    ''' <summary>
    ''' Assigns a name to the polygon
    ''' </summary>
    ''' <param name="Name">Name to be assigned</param>
    Public Sub Nombra(ByVal Name As String)
        mvarNombrePol = Name
    End Sub
    ''' <summary>
    ''' Adds a vertex to the outline of the polygon
    ''' </summary>
    ''' <param name="index">The position of the new vertex</param>
    ''' <param name="P">The vertex to be added</param>
    <[Obsolete]("Please replace this obsolete method with method SetVertex")>
    Public Sub AddVertice(ByVal index As Integer, ByVal P As PointType)
        Dim K As Integer

        K = Me.Nver
        If index > K Then
            ' Growing past Nver leaves the slots between the old Nver and index as Nothing. Nver
            ' becomes index.
            ReDim Preserve mvarVertice(index)
        End If
        mvarVertice(index) = New PointType(P)
    End Sub
    ''' <summary>
    ''' Adds a Vertex at the index value one higher than the current number of vertices.
    ''' </summary>
    ''' <param name="P">the vertix to be added</param>
    Public Sub AddVertex(ByVal P As PointType)
        Dim K As Integer
        K = Me.Nver
        ReDim Preserve mvarVertice(K + 1)
        mvarVertice(K + 1) = New PointType(P)
    End Sub
    ''' <summary>
    ''' Modifies the polygon outline by setting the value of the vertex indexed by the "index" parameter.
    ''' This method is equivalent to the method AddVertice
    ''' </summary>
    ''' <param name="index">Location where the vertex is to be set or added.</param>
    ''' <param name="P">the vertix to be added</param>
    Public Sub SetVertex(ByVal index As Integer, ByVal P As PointType)
        Dim K As Integer

        K = Me.Nver
        If index > K Then
            ReDim Preserve mvarVertice(index)
        End If
        mvarVertice(index) = New PointType(P)
    End Sub

    ''' <summary>
    ''' Removes a vertex from the polygon outline
    ''' </summary>
    ''' <param name="Index">The index of the point to remove</param>
    Public Sub RemoveVertice(ByVal Index As Integer)
        Dim m, K As Integer

        K = Nver
        For m = Index To K - 1
            ' Values are copied into the existing objects, so the PointType instance held at each
            ' slot keeps its identity while its contents move down.
            mvarVertice(m).IgualaCon(mvarVertice(m + 1))
        Next m
        ReDim Preserve mvarVertice(K - 1)

    End Sub
    ''' <summary>
    ''' Inserts a vertex in the polygon outline
    ''' </summary>
    ''' <param name="index">The index of the insertion position</param>
    ''' <param name="newPoint">The new point to insert</param>
    Public Sub InsertVertice(ByVal index As Integer, ByVal newPoint As PointType)
        Dim m, K As Integer
        K = Me.Nver
        ReDim Preserve mvarVertice(K + 1)
        mvarVertice(K + 1) = New PointType
        ' The shift runs from the top downward so no value is overwritten before it has been
        ' moved.
        For m = K To index Step -1
            mvarVertice(m + 1).IgualaCon(mvarVertice(m))
        Next
        mvarVertice(index) = New PointType(newPoint)
    End Sub

    ''' <summary>
    ''' Assigns a value to the member Atributo.
    ''' </summary>
    ''' <param name="K">The value to be assigned to Atributo</param>
    Public Sub PonAtributo(ByVal K As Integer)
        mvarAtributo = K
    End Sub

    ''' <summary>
    ''' Return True of False if the argument (Sitio) belongs to the domain of this polygon
    ''' considering that if the point stays on teh boundary of the domain then False is returned.
    ''' Returns False if the number of vertex of teh polygon is less than three.
    ''' </summary>
    ''' <param name="Sitio">The point to be tested</param>
    Public Function InsidePol(ByVal Sitio As PointType) As Boolean
        Dim j, k, ns, Nver As Integer
        Dim infe(), supe() As Double
        Dim cruce As Double
        Nver = Me.Nver
        If Nver < 3 Then Return False
        ReDim infe(Nver - 1)
        ReDim supe(Nver - 1)
        'referenciado al punto sitio
        ns = 0
        For j = 0 To Nver - 1
            k = j + 1
            ' Translating so that Sitio is the origin turns the crossing test into checking where
            ' each edge meets y = 0.
            infe(j) = mvarVertice(k).x - Sitio.x
            supe(j) = mvarVertice(k).y - Sitio.y
        Next j
        'Ahora más fácil:
        For j = 0 To Nver - 1
            ' With j = 0 this gives k = Nver - 1, which pairs the last vertex with the first and
            ' closes the outline.
            k = (j + Nver - 1) Mod Nver
            ' The half-open rule (one end > 0, the other <= 0) counts a vertex lying exactly on
            ' the ray once, not twice, and skips horizontal edges.
            If (supe(j) > 0 And supe(k) <= 0) Or (supe(k) > 0 And supe(j) <= 0) Then
                ' This is the x-intercept of edge k-j with y = 0. The denominator cannot be zero
                ' because the two y values have opposite sides here.
                cruce = (infe(j) * supe(k) - infe(k) * supe(j)) / (supe(k) - supe(j))
                ' Only crossings strictly to the right of Sitio count, so the ray runs toward +x.
                If cruce > 0 Then ns = ns + 1
            End If
        Next j
        ' An odd number of crossings means the point is inside.
        If ns Mod 2 = 1 Then Return True Else Return False

    End Function
    ''' <summary>
    ''' Returns either zero, the polygon number in Polis[], or the value in the Atributo member
    ''' of the Polis[] element wich contains Sitio
    ''' </summary>
    ''' <param name="Sitio">The point to be tested</param>
    ''' <param name="Polis">An array of elements of type Poligono.</param>
    ''' <param name="DevuelveAtributo">When true the function returns the value at the Atributo member of the polygon containing the point.
    ''' When false the function returns the polygon's number in Polys[], zero if no polygon contains the point.</param>
    ''' <returns></returns>
    Public Shared Function InsideArrayOfPolygons(ByVal Sitio As PointType,
                                                 ByVal Polis() As Poligono,
                                                 Optional DevuelveAtributo As Boolean = False) As Integer
        Dim k, Npols As Integer
        ' Polis must not be Nothing. Slot 0 is skipped.
        Npols = UBound(Polis)
        ' An array holding only slot 0 returns -1, which is distinct from 0 for "no polygon
        ' contains the point".
        If Npols <= 0 Then Return -1
        For k = 1 To Npols
            If Polis(k).InsidePol(Sitio) Then
                ' The first containing polygon in array order wins. When attributes are returned,
                ' an attribute of 0 cannot be told apart from "none".
                Return CInt(IIf(DevuelveAtributo, Polis(k).Atributo, k))
            End If
        Next k
        Return 0
    End Function

    ''' <summary>
    ''' Returns either zero, the polygon number in the record Kpol of the Archivo archive, 
    ''' or the value in the Atributo member of the poligon element wich contains Sitio.
    ''' </summary>
    ''' <param name="Archivo">Name of the file containing the polygon. Each polygon in the file has 2 coordinates</param>
    ''' <param name="Sitio">The point to be tested</param>
    ''' <param name="DevuelveAtributo">When true the function returns the value at the Atributo member of the polygon containing the point.
    ''' When false the function returns the polygon's number in Polys[], zero if no polygon contains the point.</param>
    ''' <returns></returns>
    Public Function InsideArchivoPoligonos(ByVal Archivo As String, ByVal Sitio As PointType,
                                           Optional DevuelveAtributo As Boolean = False) As Integer
        Dim Polys() As Poligono
        ' The whole file is read again on every call.
        Polys = LeeVariosPoligonos2D(Archivo)
        Return InsideArrayOfPolygons(Sitio, Polys, DevuelveAtributo)
    End Function

    ''' <summary>
    ''' Reads from a formatted file a polygon number Kpol 
    ''' </summary>
    ''' <param name="Archivo">Name of the file to be read</param>
    ''' <param name="Kpol">Number of the polygon to be read</param>
    ''' <returns>Returns the number of vertices in the polygon for success, 0 in other case.</returns>
    Public Function LeeUnPoligono2D(ByVal Archivo As String, ByVal Kpol As Integer) As Integer
        Dim k, Nver, NoPols As Integer
        Dim Links() As Integer
        Dim p As Single, q As Single, r As Single, t As Single
        Dim pot As System.IO.FileStream
        Dim cadena(19) As Char
        Dim rr As System.IO.BinaryReader
        ' FileShare.None blocks any other open of the same file, even from this process, until the
        ' stream is closed.
        pot = New System.IO.FileStream(Archivo, System.IO.FileMode.Open,
                                         System.IO.FileAccess.Read, System.IO.FileShare.None)
        rr = New System.IO.BinaryReader(pot)
        Try
            ' File layout: an Int32 polygon count, then one Int32 offset per polygon. Each record
            ' holds an Int32 vertex count, 20 chars of name, an Int32 attribute, four singles, and
            ' then x,y single pairs.
            NoPols = rr.ReadInt32
            ReDim Links(NoPols)
            ' An out-of-range Kpol returns 0 before Clear, so the polygon is left unchanged.
            If (Kpol <= 0) Or (Kpol > NoPols) Then
                'el archivo no contiene el polígono Kpol
                pot.Close() : pot.Dispose() : rr.Close()
                Return 0
            End If
            Clear()

            For k = 1 To NoPols
                Links(k) = rr.ReadInt32
            Next k
            ' Stored offsets are 1-based byte positions. An offset of 5 means byte 4 of the stream.
            pot.Position = Links(Kpol) - 1
            Nver = rr.ReadInt32
            mvarNombrePol = ""
            ' All 20 chars are appended, so any padding in the stored name is kept.
            cadena = rr.ReadChars(20)
            For k = 0 To 19
                mvarNombrePol += cadena(k)
            Next
            mvarAtributo = rr.ReadInt32
            p = rr.ReadSingle : q = rr.ReadSingle : r = rr.ReadSingle : t = rr.ReadSingle

            ReDim mvarVertice(Nver)
            For k = 1 To Nver
                ' Coordinates are stored in single precision and the file carries no Z, so z is 0.
                mvarVertice(k) = New PointType(rr.ReadSingle, rr.ReadSingle, 0.0)
            Next k
        Finally
            pot.Close()
            rr.Close()
            pot.Dispose()
        End Try
        Return Nver
    End Function

    ''' <summary>
    '''  Returns an array of polygons.
    ''' </summary>
    ''' <param name="Archivo">Name of the binary file containing the polygons.</param>
    ''' <returns>An array of polygons.</returns>
    Public Shared Function LeeVariosPoligonos2D(
            ByVal Archivo As String) As Poligono()
        '  Lee los polígonos en el archivo Archivo y los entrega en Polis
        Dim pot As System.IO.FileStream
        Dim rr As System.IO.BinaryReader
        Dim k, NoPols As Integer
        pot = New System.IO.FileStream(Archivo, System.IO.FileMode.Open,
                                         System.IO.FileAccess.Read, System.IO.FileShare.None)
        rr = New System.IO.BinaryReader(pot)
        Try
            NoPols = rr.ReadInt32
        Finally
            ' The stream must be closed here, because every LeeUnPoligono2D call below reopens the
            ' file with FileShare.None.
            pot.Close() : rr.Close()
        End Try
        ' The returned array is 1-based. Slot 0 stays Nothing.
        Dim Polis(NoPols) As Poligono
        For k = 1 To NoPols
            Polis(k) = New Poligono(0)
            Polis(k).LeeUnPoligono2D(Archivo, k)
        Next k
        Return Polis
    End Function
    ''' <summary>
    ''' Returns the number of polygons read.
    ''' </summary>
    ''' <param name="Archivo">Name of the BNA file containing the polygon</param>
    ''' <param name="Polis">The array of polygons to read</param>
    Private Function LeeBNA(
            ByVal Archivo As String, ByRef Polis() As Poligono) As Integer
        Dim k, Nver, m, Nfile As Integer
        Dim Attrib As String
        Dim Nam As String
        Dim p, r As Single

        Nfile = FreeFile()
        m = 0
        Nam = ""
        Attrib = ""
        ' The returned array is 1-based. Slot 0 stays Nothing, and m counts the polygons read.
        ReDim Polis(0)
        FileOpen(Nfile, Archivo, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)
        While Not EOF(Nfile)
            m += 1
            ' The first field becomes the name and the second field becomes the integer attribute.
            Input(Nfile, Attrib)
            Input(Nfile, Nam)
            Input(Nfile, Nver)
            ReDim Preserve Polis(m)
            Polis(m) = New Poligono(0)
            ReDim Polis(m).mvarVertice(Nver)
            Polis(m).mvarNombrePol = Attrib
            ' CInt throws if the second field is not numeric.
            Polis(m).PonAtributo(CInt(Nam))
            For k = 1 To Nver
                Input(Nfile, p)
                Input(Nfile, r)
                Polis(m).mvarVertice(k) = New PointType(p, r, 0)
            Next k
        End While
        Dim links(0) As Integer
        links(0) = Nfile
        FileClose(links)
        Return m
    End Function

    ''' <summary>
    ''' Computes the cosine of the interior angle at a polygon's vertex
    ''' </summary>
    ''' <param name="index">Index number of the vertex</param>
    Public Function InternalCosineAtVertex(ByVal index As Integer) As Double
        If index <= 0 Or index > Me.Nver Then
            Throw New InvalidCastException(
                "At attempt has been made to compute cosine at an unexistant vertex")
        End If
        Dim um As PointType, mas As PointType, a As Integer, b As Integer
        a = index - 1
        ' Neighbours wrap around, so vertex 1 uses Nver as its predecessor and vertex Nver uses 1
        ' as its successor.
        If a = 0 Then a = Me.Nver
        b = index + 1
        If b > Me.Nver Then b = 1
        um = New PointType(mvarVertice(a) - mvarVertice(index))
        mas = New PointType(mvarVertice(b) - mvarVertice(index))
        ' A zero-length neighbouring edge leaves this division without a meaningful cosine.
        ' Removing duplicate vertices first avoids that.
        Return um.Dot(mas) / um.Magnitud / mas.Magnitud
    End Function

    ''' <summary>
    ''' Calculates the normal vector at a polygon's vertex. The vector
    ''' is normalized
    ''' </summary>
    ''' <param name="index">index number of the vertex</param>
    Public Function NormalVectorAtVertex(ByVal index As Integer) As PointType
        Dim um As PointType, mas As PointType, a As Integer, b As Integer
        If index <= 0 Or index > Me.Nver Then
            Throw New InvalidCastException(
                "At attempt has been made to compute normal vector at an unexistant vertex")
        End If
        a = index - 1
        If a = 0 Then a = Me.Nver
        b = index + 1
        If b > Me.Nver Then b = 1
        um = New PointType(Me(a) - Me(index))
        mas = New PointType(Me(b) - Me(index))
        Return (um & mas).Normaliza
    End Function

    ''' <summary>
    ''' Changes the sign of the points so the signed area of the polygon has the given sign.
    ''' </summary>
    ''' <param name="Sentido">A value where it's sign contains the desired sign to be given to the area
    ''' </param>
    Public Sub PonSentido(ByVal Sentido As TipoSentido)
        Dim k, Nver, j, m As Integer
        Dim Area As Double, area0 As Double
        Nver = Me.Nver
        Area = 0.0
        For k = 1 To Nver
            m = k + 1
            If (m > Nver) Then m = 1
            ' The sum is positive for counterclockwise order with Y up. Example:
            ' (0,0),(1,0),(1,1),(0,1) gives +1.
            area0 = (mvarVertice(m).y - mvarVertice(k).y) * (mvarVertice(m).x + mvarVertice(k).x) / 2
            Area += area0
        Next k
        ' A zero-area polygon or a zero Sentido never triggers a reversal.
        If Area * Sentido < 0 Then
            ' The reversal reads from a snapshot, because copying in place would overwrite
            ' vertices that are still needed.
            Dim newVert As New Poligono(Nver)
            newVert.IgualaCon(Me)
            For k = 1 To Nver
                j = Nver - k + 1
                mvarVertice(k).IgualaCon(newVert.mvarVertice(j))
            Next k
        End If
    End Sub

    ''' <summary>
    ''' Eliminates consecutively repeated vertex.
    ''' </summary>
    ''' <param name="incluyeZ">
    ''' When true, it includes Z in judging wether two vertex are the same.
    ''' </param>
    Public Sub QuitaDuplicados(Optional ByVal incluyeZ As Boolean = True)
        Dim k As Integer
        If Nver <= 1 Then Exit Sub
        k = 1
        Do
            If incluyeZ Then
                If mvarVertice(k) = mvarVertice(k + 1) Then RemoveVertice(k) : k -= 1
            Else
                ' Only neighbours within 1..Nver are compared. The last vertex is never compared
                ' with the first.
                If mvarVertice(k).x = mvarVertice(k + 1).x And mvarVertice(k).y = mvarVertice(k + 1).y Then _
                    RemoveVertice(k) : k -= 1
            End If
            k += 1
        Loop While k <= Nver - 1
    End Sub
    ''' <summary>
    ''' Computes the bounding box of a polygon.
    ''' </summary>
    ''' <param name="Pmax">Returns the upper right corner of the bounding box</param>
    ''' <param name="Pmin">Returns the lower left corner of the bounding box</param>
    ''' <param name="LimpiaPrimero">Initialize the Pmax and Pmin variables with values 
    ''' <para>(-1e+20,-1e+20,-1e+20) and (1e+20,1e+20,1e+20)</para> before computing 
    ''' the bounds.</param>
    Public Sub GetBounds(ByRef Pmax As PointType, ByRef Pmin As PointType,
                         Optional ByVal LimpiaPrimero As Boolean = False)
        Dim Nver, m As Integer
        Nver = Me.Nver
        ' With LimpiaPrimero False the incoming Pmax and Pmin are extended, not reset, so the
        ' bounds of several polygons can be accumulated by passing the same pair.
        If LimpiaPrimero Then
            Pmax.IgualaCon(New PointType(-1.0E+20, -1.0E+20, -1.0E+20))
            Pmin.IgualaCon(New PointType(1.0E+20, 1.0E+20, 1.0E+20))
        End If
        ' With no vertices the sentinels are left as they are. AreaXYOfBounds then returns
        ' (2e20)^2 = 4e40, and Bounds returns the inverted sentinel box.
        If Nver <= 0 Then Return
        For m = 1 To Nver
            Pmax.x = System.Math.Max(Pmax.x, mvarVertice(m).x)
            Pmax.y = System.Math.Max(Pmax.y, mvarVertice(m).y)
            Pmax.z = System.Math.Max(Pmax.z, mvarVertice(m).z)
            Pmin.x = System.Math.Min(Pmin.x, mvarVertice(m).x)
            Pmin.y = System.Math.Min(Pmin.y, mvarVertice(m).y)
            Pmin.z = System.Math.Min(Pmin.z, mvarVertice(m).z)
        Next m
    End Sub
    ''' <summary>
    ''' Returns the bounding box of the polygon
    ''' </summary>
    Public Function Bounds() As BoundingBox
        Dim min As PointType, max As PointType
        max = New PointType
        min = New PointType
        GetBounds(max, min, True)
        Return New BoundingBox(min.x, max.x, min.y, max.y)
    End Function

    ''' <summary>
    ''' Orders the members in the Polis array according to the value stored in the field Atributo
    ''' </summary>
    ''' <param name="Polis">An array of polygons to be processed</param>
    Public Shared Sub OrdenaPorAtributo(ByRef Polis() As Poligono)
        Dim k, NoPols As Integer
        Dim Atribu() As Integer
        If Polis Is Nothing Then Exit Sub
        NoPols = UBound(Polis)
        If NoPols <= 1 Then Exit Sub
        ReDim Atribu(NoPols)
        For k = 1 To NoPols
            Atribu(k) = Polis(k).Atributo
        Next k
        ' The low key keeps the unused slot 0 at the front as long as every attribute is above
        ' -100000.
        Atribu(0) = -100000
        ' Polis is reordered in step with the keys. Array.Sort is not stable, so polygons with
        ' equal attributes may change order.
        Array.Sort(Atribu, Polis)

    End Sub

#Region "Clipping"


    ''' <summary>
    ''' Computes the INTERSECTION of two polygons using Clipper
    ''' </summary>
    ''' <param name="Polygon1">The first polygon</param>
    ''' <param name="Polygon2">The second polygon</param>
    ''' <param name="msg">An error message in case the Execute function of Clipper returns false.</param>
    ''' <returns>Returns the list of polygons in the INTERSECTION of the two given polygons.</returns>
    Public Shared Function Intersection(
            ByVal Polygon1 As Poligono, ByVal Polygon2 As Poligono, ByRef msg As String) As List(Of Poligono)
        ' Both polygons must be scaled with the same box so that their integer coordinates share
        ' one frame. This is why the two bounds are joined.
        Dim scaleBox = Polygon1.Bounds 'uses this bounding box to compute scaling factors.
        scaleBox.JoinWith(Polygon2.Bounds) 'the bounding box of the Polygons to clip
        msg = ""
        ' A zero width or height would make the scale factor in MapToCrisisPolygon a division by
        ' zero, so degenerate inputs are rejected here.
        If scaleBox.Ancho = 0 Then msg += "All points colinear in X; "
        If scaleBox.Alto = 0 Then msg += "All points colinear in Y; "
        ' An empty list is returned both on failure and for a genuinely empty result. Callers must
        ' check msg to tell the two apart.
        If msg <> "" Then
            Return New List(Of Poligono)
        End If
        Dim p1 = Polygon1.ToCLipperPolygon(scaleBox)
        Dim p2 = Polygon2.ToCLipperPolygon(scaleBox)

        Dim clipper As New ClipperLib.Clipper()

        clipper.AddPolygon(p1, ClipperLib.PolyType.ptSubject)
        clipper.AddPolygon(p2, ClipperLib.PolyType.ptClip)

        Dim solution As New List(Of List(Of ClipperLib.IntPoint))
        Dim res As Boolean = clipper.Execute(ClipperLib.ClipType.ctIntersection, solution,
                                             ClipperLib.PolyFillType.pftEvenOdd,
                                             ClipperLib.PolyFillType.pftEvenOdd)
        If Not res Then
            msg += "Function Execute of Clipper returned false"
            Return New List(Of Poligono)
        End If
        Dim result As New List(Of Poligono)
        For Each clipperPol In solution
            Dim crisisPol = Poligono.MapToCrisisPolygon(scaleBox, clipperPol)
            result.Add(crisisPol)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Computes the UNION of two polygons using Clipper
    ''' </summary>
    ''' <param name="Polygon1">The first polygon</param>
    ''' <param name="Polygon2">The second polygon</param>
    ''' <param name="msg">An error message in case the Execute function of Clipper returns false.</param>
    ''' <returns>Returns the list of polygons in the UNION of the two given polygons.</returns>
    Public Shared Function Union(Polygon1 As Poligono, Polygon2 As Poligono, ByRef msg As String) As List(Of Poligono)
        Dim scaleBox = Polygon1.Bounds 'uses this bounding box to compute scaling factors.
        scaleBox.JoinWith(Polygon2.Bounds) 'the bounding box of the Polygons to clip
        msg = ""
        If scaleBox.Ancho = 0 Then msg += "All points colinear in X; "
        If scaleBox.Alto = 0 Then msg += "All points colinear in Y; "
        If msg <> "" Then
            Return New List(Of Poligono)
        End If
        Dim p1 = Polygon1.ToCLipperPolygon(scaleBox)
        Dim p2 = Polygon2.ToCLipperPolygon(scaleBox)

        Dim clipper As New ClipperLib.Clipper()

        clipper.AddPolygon(p1, ClipperLib.PolyType.ptSubject)
        clipper.AddPolygon(p2, ClipperLib.PolyType.ptClip)

        Dim solution As New List(Of List(Of ClipperLib.IntPoint))
        Dim res As Boolean = clipper.Execute(ClipperLib.ClipType.ctUnion, solution,
                                             ClipperLib.PolyFillType.pftEvenOdd,
                                             ClipperLib.PolyFillType.pftEvenOdd)
        If Not res Then
            msg += "Function Execute of Clipper returned false"
            Return New List(Of Poligono)
        End If
        Dim result As New List(Of Poligono)
        For Each clipperPol In solution
            Dim crisisPol = Poligono.MapToCrisisPolygon(scaleBox, clipperPol)
            result.Add(crisisPol)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps a polygon from Clipper to a Poligono
    ''' </summary>
    ''' <param name="escala">A bounding box revealing the scale Clipper must use to return its polygons.</param>
    ''' <param name="clipperPolygon">A polygon from Clipper</param>
    ''' <returns>Returns a Poligono equivalent to the given Clipper polygon</returns>
    Public Shared Function MapToCrisisPolygon(escala As BoundingBox,
                                              clipperPolygon As List(Of ClipperLib.IntPoint)) As Poligono
        ' This is the inverse of the forward scaling. Example: Xmin = 10 and Ancho = 5 give cx =
        ' 2e7, so an integer X of 50,000,000 maps back to 50e6/2e7 + 10 = 12.5.
        Dim cx = Poligono.ClipperScale / escala.Ancho   'general scale factors
        Dim cy = Poligono.ClipperScale / escala.Alto
        Dim crisisPolygon As New Poligono(0)
        For Each clipperVertex As ClipperLib.IntPoint In clipperPolygon
            Dim xx = clipperVertex.X / cx + escala.Xmin
            Dim yy = clipperVertex.Y / cy + escala.Ymin
            crisisPolygon.AddVertex(New PointType(xx, yy, 0))
        Next
        Return crisisPolygon
    End Function

    ''' <summary>
    ''' Maps a list of polygons from Clipper to Poligono objects
    ''' </summary>
    ''' <param name="escala">A bounding box revealing the scale Clipper must use to return its polygons.</param>
    ''' <param name="clipperPolygons">A list of polygons from Clipper</param>
    ''' <returns>Returns a list of Poligono objects equivalent to the given list of Clipper polygons</returns>
    <CLSCompliant(True)>
    Public Shared Function MapToCrisisPolygons(escala As BoundingBox,
                                                clipperPolygons As List(Of List(Of ClipperLib.IntPoint))) _
                                                As List(Of Poligono)
        Dim result As New List(Of Poligono)
        For Each clipperPolygon As List(Of ClipperLib.IntPoint) In clipperPolygons
            ' escala must be the same box that was used to build the Clipper polygons, or the
            ' coordinates come back shifted and stretched.
            Dim crisisPolygon = MapToCrisisPolygon(escala, clipperPolygon)
            result.Add(crisisPolygon)
        Next
        Return result
    End Function

#End Region

#Region "Triangulation"
    Private Function AcomodaTriangulos(ByVal Plan As Short,
                                       ByVal xy(,) As Double,
                                       ByVal ixy3(,) As Short) As Triangulo()
        Dim k, Nver As Integer
        Dim A, B, C As PointType
        ' A simple polygon with n vertices splits into n - 2 triangles. These fill slots 1..n-2.
        Nver = Me.Nver - 2
        Dim tri(Nver) As Triangulo
        A = New PointType
        B = New PointType
        C = New PointType
        For k = 1 To Nver
            ' Plan states which rows of xy hold which axis: 1 = (x,y,z), 2 = (x,z,y), 3 = (y,z,x).
            Select Case Plan
                Case 1
                    A.x = xy(1, ixy3(1, k))
                    A.y = xy(2, ixy3(1, k))
                    A.z = xy(3, ixy3(1, k))
                    B.x = xy(1, ixy3(2, k))
                    B.y = xy(2, ixy3(2, k))
                    B.z = xy(3, ixy3(2, k))
                    C.x = xy(1, ixy3(3, k))
                    C.y = xy(2, ixy3(3, k))
                    C.z = xy(3, ixy3(3, k))
                Case 2
                    A.x = xy(1, ixy3(1, k))
                    A.z = xy(2, ixy3(1, k))
                    A.y = xy(3, ixy3(1, k))
                    B.x = xy(1, ixy3(2, k))
                    B.z = xy(2, ixy3(2, k))
                    B.y = xy(3, ixy3(2, k))
                    C.x = xy(1, ixy3(3, k))
                    C.z = xy(2, ixy3(3, k))
                    C.y = xy(3, ixy3(3, k))
                Case 3
                    A.y = xy(1, ixy3(1, k))
                    A.z = xy(2, ixy3(1, k))
                    A.x = xy(3, ixy3(1, k))
                    B.y = xy(1, ixy3(2, k))
                    B.z = xy(2, ixy3(2, k))
                    B.x = xy(3, ixy3(2, k))
                    C.y = xy(1, ixy3(3, k))
                    C.z = xy(2, ixy3(3, k))
                    C.x = xy(3, ixy3(3, k))
            End Select
            tri(k) = Triangulo.LlenaConVertices(A, B, C)
        Next k
        Return tri
    End Function
    ''' <summary>
    ''' Triangulates a polygon. This function is for 3D polygons.
    ''' </summary>
    ''' <param name="errMsg">An ArrayList with the reason why the triangulation fails.</param>
    ''' <returns>Returns an array of triangles which approximate the polygon</returns>
    Public Function Triangulate(ByRef errMsg As ArrayList) As Triangulo()
        Dim Nver As Short
        Dim Triangs() As Triangulo
        Dim msg As String
        errMsg.Clear()
        ' CShort throws OverflowException above 32767 vertices.
        Nver = CShort(Me.Nver)
        If Nver < 3 Then
            errMsg.Add("Polygon has too few vertex")
            Return Nothing
        End If
        'Se triangula en diferentes planos: x-y, x-z, y-z
        msg = ""
        ' The planes are tried in order XY, XZ, YZ. A polygon standing in a vertical plane
        ' projects to a line in XY, so the later planes are needed for it.
        Triangs = TriangulateInPlane(1, msg)  'Plan XY
        If Not IsNothing(Triangs) Then
            ' On success errMsg is left empty. It holds one entry per plane only when every plane
            ' fails.
            errMsg.Clear() : Return Triangs
        Else
            errMsg.Add("In plane XY: " + msg)
        End If
        Triangs = TriangulateInPlane(2, msg)  'Plan XZ
        If Not IsNothing(Triangs) Then
            errMsg.Clear() : Return Triangs
        Else
            errMsg.Add("In plane XZ: " + msg)
        End If
        'Se prueba en plano YZ
        Triangs = TriangulateInPlane(3, msg)
        If Not IsNothing(Triangs) Then
            errMsg.Clear() : Return Triangs
        Else
            errMsg.Add("In plane YZ: " + msg)
        End If
        Return Nothing
    End Function
#End Region

End Class

' Part of the RAS41 stand-in: the geometry of a project as read from its geometry file.
Namespace RAS41

    Public Class HECRASGeometry
        Friend Class Nodo
            Public RS As String
            Public CutLinePoints As Integer
            Public Stations() As Double = {}
            Public Elevations() As Double = {}
        End Class
        Friend Class Tramo
            Public Name As String
            Public Nodes As New List(Of Nodo)
        End Class
        Friend Class Rio
            Public Name As String
            Public Reaches As New List(Of Tramo)
        End Class

        Friend Rivers As New List(Of Rio)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads "River Reach=river,reach", "Type RM Length L Ch R = type,RS,...", "XS GIS Cut
        ''' Line=n" (n points, two per line) and "#Sta/Elev=n" (n pairs, five per line, in
        ''' 8-character columns).
        ''' </summary>
        Public Sub New(ByVal geomFile As String)
            Dim lineas = File.ReadAllLines(geomFile)
            Dim tramo As Tramo = Nothing, nodo As Nodo = Nothing
            For k = 0 To lineas.Length - 1
                Dim l = lineas(k)
                If l.StartsWith("River Reach=") Then
                    Dim n = l.Substring(12).Split(","c)
                    Dim rio = Rivers.Find(Function(r) r.Name = n(0).Trim())
                    If rio Is Nothing Then
                        rio = New Rio With {.Name = n(0).Trim()}
                        Rivers.Add(rio)
                    End If
                    tramo = New Tramo With {.Name = n(1).Trim()}
                    rio.Reaches.Add(tramo)
                ElseIf l.StartsWith("Type RM Length L Ch R =") Then
                    nodo = New Nodo With {.RS = l.Substring(23).Split(","c)(1).Trim()}
                    tramo.Nodes.Add(nodo)
                ElseIf l.StartsWith("XS GIS Cut Line=") Then
                    nodo.CutLinePoints = CInt(l.Substring(16))
                ElseIf l.StartsWith("#Sta/Elev=") Then
                    Dim n As Integer = CInt(l.Substring(10))
                    Dim v As New List(Of Double)
                    For m = 1 To CInt(Math.Ceiling(n / 5))
                        v.AddRange(Columnas(lineas(k + m), 8))
                    Next
                    nodo.Stations = Enumerable.Range(0, n).Select(Function(i) v(2 * i)).ToArray()
                    nodo.Elevations = Enumerable.Range(0, n).Select(Function(i) v(2 * i + 1)).ToArray()
                End If
            Next
        End Sub

        ''' <summary>
        ''' The numbers of a line written in columns of the given width.
        ''' </summary>
        Friend Shared Function Columnas(ByVal linea As String, ByVal ancho As Integer) As List(Of Double)
            Dim v As New List(Of Double)
            For c = 0 To linea.Length - 1 Step ancho
                Dim s = linea.Substring(c, Math.Min(ancho, linea.Length - c)).Trim()
                If s <> "" Then v.Add(Double.Parse(s, Globalization.CultureInfo.InvariantCulture))
            Next
            Return v
        End Function

        Public Function nRiver() As Integer
            Return Rivers.Count
        End Function
        Public Function nReach(ByVal riv As Integer) As Integer
            Return Rivers(riv - 1).Reaches.Count
        End Function
        Public Function nNode(ByVal riv As Integer, ByVal rch As Integer) As Integer
            Return Rivers(riv - 1).Reaches(rch - 1).Nodes.Count
        End Function
        Public Function NodeRS(ByVal riv As Integer, ByVal rch As Integer, ByVal n As Integer) As String
            Return Rivers(riv - 1).Reaches(rch - 1).Nodes(n - 1).RS
        End Function
        Public Function NodeCutLine_nPoints(ByVal riv As Integer, ByVal rch As Integer, ByVal n As Integer) As Integer
            Return Rivers(riv - 1).Reaches(rch - 1).Nodes(n - 1).CutLinePoints
        End Function
        Public Function RiverIndex(ByVal name As String) As Integer
            Return Rivers.FindIndex(Function(r) r.Name = name.Trim()) + 1
        End Function
        Public Function ReachIndex(ByVal riv As Integer, ByVal name As String) As Integer
            Return Rivers(riv - 1).Reaches.FindIndex(Function(r) r.Name = name.Trim()) + 1
        End Function
        Public Function NodeIndex(ByVal riv As Integer, ByVal rch As Integer, ByVal rs As String) As Integer
            Return Rivers(riv - 1).Reaches(rch - 1).Nodes.FindIndex(Function(n) n.RS = rs.Trim()) + 1
        End Function
    End Class
End Namespace

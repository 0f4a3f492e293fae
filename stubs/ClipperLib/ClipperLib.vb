' Stand-in for the old ClipperLib API that Crisis.Geometry.Poligono calls (Clipper, IntPoint,
' PolyType, ClipType, PolyFillType). Only those members; the clipping itself is handed to
' Clipper2's Clipper64.
Imports Clipper2Lib

Namespace ClipperLib

    Public Structure IntPoint
        Public X As Long
        Public Y As Long
        Public Sub New(ByVal x As Long, ByVal y As Long)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Enum PolyType
        ptSubject
        ptClip
    End Enum

    Public Enum ClipType
        ctIntersection
        ctUnion
    End Enum

    Public Enum PolyFillType
        pftEvenOdd
    End Enum

    Public Class Clipper
        Private ReadOnly mvarClipper As New Clipper64

        Public Function AddPolygon(ByVal pg As List(Of IntPoint), ByVal polyType As PolyType) As Boolean
            Dim path As New Path64
            For Each p In pg
                path.Add(New Point64(p.X, p.Y))
            Next
            Dim paths As New Paths64 From {path}
            If polyType = PolyType.ptSubject Then mvarClipper.AddSubject(paths) Else mvarClipper.AddClip(paths)
            Return True
        End Function

        Public Function Execute(ByVal clipType As ClipType, ByVal solution As List(Of List(Of IntPoint)),
                                ByVal subjFillType As PolyFillType, ByVal clipFillType As PolyFillType) As Boolean
            Dim result As New Paths64
            Dim ct As Clipper2Lib.ClipType = If(clipType = ClipType.ctIntersection, Clipper2Lib.ClipType.Intersection, Clipper2Lib.ClipType.Union)
            ' Both fill-type arguments are ignored here and EvenOdd is always used, unlike
            ' ClipperLib, which applies subjFillType and clipFillType.
            If Not mvarClipper.Execute(ct, FillRule.EvenOdd, result) Then Return False
            solution.Clear()
            For Each path In result
                solution.Add(path.ConvertAll(Function(p) New IntPoint(p.X, p.Y)))
            Next
            Return True
        End Function
    End Class
End Namespace
